' Hosts a sheet that displays a stored view for a context element type, with two rows of buttons
' for editing the view's structure while view edit mode is on. The constructor records the view as
' pending and shows a placeholder picture. Each Update_try first runs ApplyReadyItems_try, which
' creates the sheet on first use, pushes any pending view and pending context root into it, and
' swaps out the placeholder once both succeed. The view-edit-mode and unsaved-changes flags feed
' ReviewButtonDimnes, which sets button state, visibility and margins. Saving copies the sheet's
' buffer into m_View and writes it through the store's display manager inside a write session.
Imports Microsoft.VisualBasic.ControlChars
Imports IXTETO.general
Imports System.Drawing.Printing
Imports IXTETO.UI_Page
Imports IXTETO.UI_General
Imports IXTETO.UI_Clause
Imports IXTETO.Element
Imports IXTETO.Reports
Imports IXTETO.Store
Imports IXTETO.UI_User
Imports IXTETO.UI_Help
Imports IXTETO.calc
Imports IXTETO.GenericUI


Namespace UI_Tabbed
Partial Friend Class WTabUp_Page_View
	Inherits WTabUp_Page
	''' <summary>
	''' The first four buttons form the top, view-level row and the last four the bottom, item-level
	''' row; all are built in the constructor and shown only in view edit mode.
	''' </summary>
	Friend WithEvents m_btnViewProperties As CTriButton
	Friend WithEvents m_btnDeleteView As CTriButton
	Friend WithEvents m_btnSaveView As CTriButton
	Friend WithEvents m_btnAbortEdit As CTriButton
	Friend WithEvents m_btnAddParagraph As CTriButton
	Friend WithEvents m_btnManageBinding As CTriButton
	Friend WithEvents m_btnViewItemProperties As CTriButton
	Friend WithEvents m_btnDeleteViewItem As CTriButton
	''' <summary>
	''' Created lazily by SetupSheet on the first ApplyReadyItems_try, so most members check it for
	''' Nothing before use.
	''' </summary>
	Private WithEvents m_sheet As WSheet_Instance
	
	''' <summary>
	''' Set by SetView_ready and cleared only after the sheet accepts m_View, so a failed
	''' SetView_try is retried on the next update.
	''' </summary>
	Private m_bViewReady As Boolean = False
	Private m_ViewEditMode As EViewEditMode = EViewEditMode.No
	''' <summary>
	''' SetUnsavedChanges forces this to No outside view edit mode, so Yes implies the page is in
	''' view edit mode.
	''' </summary>
	Private m_UnsavedChanges As EUnsavedChanges = EUnsavedChanges.No
	''' <summary>
	''' Handed to SetView_try, after which ApplyReadyItems_try compares it with its earlier value
	''' and reformats the parent tabs if it differs.
	''' </summary>
	Private m_bAutoRecalc As Boolean = True
	''' <summary>
	''' Changed only through SetRecalcMissed, and read by p_Image to choose the tab icon.
	''' </summary>
	Private m_bRecalcMissed As Boolean = False
	
	Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
		MyBase.OnLeave(e)
		If (Not m_sheet Is Nothing) Then
			m_sheet.ClearSelections()
		End If
	End Sub
	
	''' <summary>
	''' Returns Nothing until the sheet exists; otherwise the sheet builds the state through its
	''' WSheet base type.
	''' </summary>
	Friend Overrides Function GetCheckState() As TestScript.CCheckState
		If (Not m_sheet Is Nothing) Then
			Return CType(m_sheet, WSheet).MakeCheckState()
		End If
		Return Nothing
	End Function
	
	''' <summary>
	''' Called from both SetWinName and SetupSheet, so the sheet is named whichever of the two runs
	''' first; an empty page name leaves it unnamed.
	''' </summary>
	Sub SetWinName_sheet()
		If p_sWinName <> "" Then
			If (Not m_sheet Is Nothing) Then
				m_sheet.SetWinName(p_sWinName & ".Sheet")
			End If
		End If
	End Sub

	Public Overrides Sub SetWinName(ByVal sWinName As String)
		MyBase.SetWinName(sWinName)
		m_btnViewProperties.SetWinName(sWinName & ".btnViewProperties")
		m_btnDeleteView.SetWinName(sWinName & ".btnDeleteView")
		m_btnSaveView.SetWinName(sWinName & ".btnSaveView")
		m_btnAbortEdit.SetWinName(sWinName & ".btnAbortEdit")
		m_btnAddParagraph.SetWinName(sWinName & ".btnAddParagraph")
		m_btnManageBinding.SetWinName(sWinName & ".btnManageBinding")
		m_btnViewItemProperties.SetWinName(sWinName & ".btnViewItemProperties")
		m_btnDeleteViewItem.SetWinName(sWinName & ".btnDeleteViewItem")
		SetWinName_sheet()
	End Sub
	
	Public Overrides Sub ClearWinName()
		MyBase.ClearWinName()
		m_btnViewProperties.ClearWinName()
		m_btnDeleteView.ClearWinName()
		m_btnSaveView.ClearWinName()
		m_btnAbortEdit.ClearWinName()
		m_btnAddParagraph.ClearWinName()
		m_btnManageBinding.ClearWinName()
		m_btnViewItemProperties.ClearWinName()
		m_btnDeleteViewItem.ClearWinName()
		If (Not m_sheet Is Nothing) Then
			m_sheet.ClearWinName()
		End If
	End Sub
	
	''' <summary>
	''' Forgets both the bound context id and any pending context, so a later ApplyReadyItems_try
	''' will not apply a stale root.
	''' </summary>
	Public Overrides Sub ClearHost()
		m_eiidBoundTo = Nothing
		m_eiidContextReady = Nothing
		If (Not m_sheet Is Nothing) Then
			m_sheet.ClearHost()
		End If
	End Sub
	
	
	''' <summary>
	''' No icon under automatic recalculation. Otherwise, index 2 when the tab is not selected, 1
	''' when selected with a missed recalc, and 0 when selected and current.
	''' </summary>
	Friend Overrides ReadOnly Property p_Image() As System.Drawing.Image
		Get
			If m_bAutoRecalc Then
				Return Nothing
			ElseIf (Not p_bSelected) Then 
				Return g_bmlManualRecalc(2)
			ElseIf m_bRecalcMissed Then 
				Return g_bmlManualRecalc(1)
			Else 
				Return g_bmlManualRecalc(0)
			End If
		End Get
	End Property
	
	Friend Overrides Function MakeDocumentForPrinting(ByVal pd As PrintDocument, ByVal iWidth As Integer) As Object
		If Not m_sheet Is Nothing Then
			Return m_sheet.MakeDocumentForPrinting(pd, iWidth)
		End If
		Return Nothing
	End Function
	
	Friend Overrides ReadOnly Property p_sName() As String
		Get
			If Not m_View Is Nothing Then
				Return m_View.m_sName
			End If
			Return ""
		End Get
	End Property
	
	''' <summary>
	''' EditMode is tested as a flag set: any value containing the View bit turns view edit mode on,
	''' and any other value turns it off.
	''' </summary>
	Friend Overrides Sub SetEditMode(ByVal EditMode As EEditMode, ByVal ReformatNow As EReformatNow)
		MyBase.SetEditMode(EditMode, ReformatNow)
		'set the appropriate 'edit mode'
		If 0 <> ((EditMode) And (EEditMode.View)) Then
			SetViewEditMode(EViewEditMode.Yes)
		Else
			SetViewEditMode(EViewEditMode.No)
		End If
		
		If ReformatNow = EReformatNow.Yes Then
			Reformat
		End If
	End Sub
	
	''' <summary>
	''' Collapses m_ViewEditMode to exactly Yes or No before it is passed to the sheet.
	''' </summary>
	ReadOnly Property p_SubViewEditMode() As EViewEditMode
		Get
			If m_ViewEditMode = EViewEditMode.Yes Then
				Return EViewEditMode.Yes
			Else
				Return EViewEditMode.No
			End If
		End Get
	End Property
	
	''' <summary>
	''' Returning early on an unchanged mode avoids touching the sheet and buttons needlessly.
	''' </summary>
	Sub SetViewEditMode(ByVal vem As EViewEditMode)
		If m_ViewEditMode = vem Then Return
		m_ViewEditMode = vem
		
		If Not m_sheet Is Nothing Then m_sheet.SetViewEditMode(p_SubViewEditMode)
		
		ReviewButtonDimnes()
	End Sub
	
	Private Sub m_sheet_Event_SavableViewChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_sheet.Event_SavableViewChange
		'user has made a change in the view
		SetUnsavedChanges(EUnsavedChanges.Yes)
	End Sub
	
	''' <summary>
	''' Does nothing while there is no sheet. For example, a Yes request with no sheet leaves the
	''' flag and buttons as they were.
	''' </summary>
	Sub SetUnsavedChanges(ByVal UnsavedChanges As EUnsavedChanges)
		If m_ViewEditMode = EViewEditMode.No Then UnsavedChanges = EUnsavedChanges.No
		If m_UnsavedChanges = UnsavedChanges Or m_sheet Is Nothing Then Return
		m_UnsavedChanges = UnsavedChanges
		ReviewButtonDimnes()
	End Sub
	
	Friend ReadOnly Property p_bParagraphsSelected() As Boolean
		Get
			Return Not m_sheet Is Nothing AndAlso m_sheet.p_bParagraphsSelected
		End Get
	End Property
	
	Friend ReadOnly Property p_SelectedClause() As CPara_Clause
		Get
			If Not m_sheet Is Nothing Then
				Return m_sheet.p_SelectedClause
			Else
				Return Nothing
			End If
		End Get
	End Property
	''' <summary>
	''' Save and Abandon need unsaved changes. Delete Item and Item Properties need a selected
	''' clause that is not hard. Both margins reserve one button height plus 4, so a 20-pixel button
	''' gives margins of 24.
	''' </summary>
	Sub ReviewButtonDimnes()
		If m_ViewEditMode = EViewEditMode.Yes Then
			Dim bUnsavedChanges As Boolean = (m_UnsavedChanges = EUnsavedChanges.Yes)
			Dim bParaSelected As Boolean
			
			m_btnViewProperties.Enabled = True
			m_btnSaveView.Enabled = bUnsavedChanges
			m_btnAbortEdit.Enabled = bUnsavedChanges
			m_btnAddParagraph.Enabled = True
			m_btnManageBinding.Enabled = True
			
			bParaSelected = False
			Dim cl_para As CPara_Clause = p_SelectedClause
			If Not cl_para Is Nothing Then
				bParaSelected = (Not cl_para.p_bIsHard)
			End If
			
			m_btnDeleteViewItem.Enabled = bParaSelected
			m_btnViewItemProperties.Enabled = bParaSelected
			
			SetButtonVisibility(True)
			
			p_iBottomMargin = m_btnAbortEdit.Height + 4
			p_iTopMargin = m_btnAbortEdit.Height + 4
			
		Else
			SetButtonVisibility(False)
			p_iBottomMargin = 0
			p_iTopMargin = 0
		End If
	End Sub
	
	''' <summary>
	''' Also covers both help buttons, so each button row appears or disappears as a whole.
	''' </summary>
	Sub SetButtonVisibility(ByVal bVisible As Boolean)
		m_btnViewProperties.Visible = bVisible
		m_btnDeleteView.Visible = bVisible
		m_hbViewButtons.Visible = bVisible
		m_hbViewItemButtons.Visible = bVisible
		m_btnSaveView.Visible = bVisible
		m_btnAbortEdit.Visible = bVisible
		m_btnAddParagraph.Visible = bVisible
		m_btnManageBinding.Visible = bVisible
		m_btnDeleteViewItem.Visible = bVisible
		m_btnViewItemProperties.Visible = bVisible
	End Sub
	
	''' <summary>
	''' No view or ambiguous globality returns OK without writing. A global view needs the user's
	''' write permission; if refused, the initial OK is returned and nothing is written.
	''' </summary>
	Private Function SaveView_val(ByVal WithConformation As EWithConformation) As EOpenResult
		Dim iSession As Integer
		Dim eor As EOpenResult = EOpenResult.OK
		
		If (m_View Is Nothing) OrElse (m_View.m_Globality = EGlobality.Ambiguous) Then Return eor
		
		'Ensure that the user is authorised to write this view:
		Dim bOK As Boolean = True
		If m_View.m_Globality = EGlobality.Global Then
			bOK = m_store.AffirmWritePermissions(EUserPermissions.GlobalViews, CStore.EReviewWithUser.Yes)
		End If
		If Not bOK Then Return eor
		

		' The session id is converted to a result, and the view is written only when that result
		' is OK. The session is then always ended, and a failed end overrides the result with
		' Disconnected.
		iSession = m_store.m_dbs.StartWriteSession(True)
		eor = idSessionToEor(iSession)
		If eor = EOpenResult.OK Then
			' An invalid context type means no display manager can be found, so this is reported
			' as GeneralFailure.
			If p_etContext.p_bIsVallid() Then
				Dim dm As CDisplayManager = m_store.GetDisplayManager(p_etContext, m_View.m_Globality)
				gAssert(dm Is Nothing = False, "")
				If Not dm Is Nothing Then
					eor = dm.UpdateView_AW(m_View)
				End If
			Else
				eor = EOpenResult.GeneralFailure
			End If
			
			If Not m_store.m_dbs.EndWriteSession(-1) Then eor = EOpenResult.Disconnected
		End If
		
		' Only a confirmed save clears the unsaved flag here; unconfirmed callers handle the flag
		' themselves.
		If eor = EOpenResult.OK And WithConformation = EWithConformation.Yes Then
			MyMsgBox("View '" & m_View.m_sName & "' has been saved to the database.", MsgBoxStyle.OkOnly, "Saved", Nothing)
			SetUnsavedChanges(EUnsavedChanges.No)
		End If
		
		Return eor
	End Function
	
	''' <summary>
	''' Takes the current layout from the sheet using the page's auto-recalc setting, replaces
	''' m_View's buffer and saves without a message box. Returns OK with no save when there is no
	''' sheet or the sheet yields no view.
	''' </summary>
	Private Function SaveViewFromSheet_val() As EOpenResult
		Dim eor As EOpenResult = EOpenResult.OK
		If m_sheet Is Nothing Then Return eor
		
		Dim vc As CViewCarrier = m_sheet.GetView(m_bAutoRecalc)
		If vc Is Nothing Then Return eor
		
		'put the new view into our carrier:
		m_View.m_buffer = vc.m_buffer
		
		eor = SaveView_val(EWithConformation.No)
		If eor <> EOpenResult.OK Then Return eor
		
		'seeing as we just saved, set unsaved changes to false:
		m_UnsavedChanges = EUnsavedChanges.No
		
		Return eor
	End Function
	
	''' <summary>
	''' m_View's buffer is replaced only on the save paths, so reloading the sheet from it restores
	''' the last saved layout.
	''' </summary>
	Private Function AbortViewEdit_val() As EOpenResult
		Dim eor As EOpenResult = EOpenResult.OK
		If m_View Is Nothing Or m_sheet Is Nothing Then Return eor
		'Reset the items to their saved states
		m_sheet.SetViewAndUpdate_Val(m_View)
		SetUnsavedChanges(EUnsavedChanges.No)
		Return eor
	End Function
	
	''' <summary>
	''' Asks before deleting; global views also need write permission, and ambiguous ones are never
	''' deleted. The view is removed from the store by context type, name and globality, and the
	''' result is OK when nothing was attempted.
	''' </summary>
	Private Function DeleteView_val() As EOpenResult
		Dim bWriteWithUser As Boolean
		Dim eor As EOpenResult = EOpenResult.OK
		
		bWriteWithUser = False
		
		With m_View
			If Not m_View Is Nothing AndAlso MyMsgBox("Do you want to delete '" & m_View.m_sName & "'?", MsgBoxStyle.YesNo, "Are you sure?", Nothing) = MsgBoxResult.Yes Then
				Dim bOK As Boolean = True
				If .m_Globality = EGlobality.Global Then
					bOK = m_store.AffirmWritePermissions(EUserPermissions.GlobalViews, CStore.EReviewWithUser.Yes)
				End If
				
				If bOK Then
					If Not .m_Globality = EGlobality.Ambiguous Then
						eor = m_store.DeleteView_val(p_etContext, .m_sName, EViewSource.InstanceField, .m_Globality)
					End If
				End If
			End If
		End With
		
		Return eor
	End Function
	
	Friend Overrides Sub Depopulate()
		MyBase.Depopulate()
		If Not m_sheet Is Nothing Then m_sheet.Depopulate()
	End Sub
	
	''' <summary>
	''' No commands are handled here; every id goes to the base class.
	''' </summary>
	Friend Overloads Overrides Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object)
		Select Case sID
		Case Else
			MyBase.DoCommand_Val(sID, CmdId, context)
		End Select
	End Sub
	
	''' <summary>
	''' Sheets created after this point receive the repository in SetupSheet instead.
	''' </summary>
	Overrides Sub Event_CmrSet()
		MyBase.Event_CmrSet()
		
		If Not m_sheet Is Nothing Then m_sheet.SetCmdManamgerReposotory(m_cmr)
	End Sub
	
	
	ReadOnly Property p_eiidView() As CEIID
		Get
			Return m_eiidView
		End Get
	End Property
	
	ReadOnly Property p_sViewName() As String
		Get
			If m_View Is Nothing Then
				Return ""
			Else
				Return m_View.m_sName
			End If
		End Get
	End Property
	
	
	''' <summary>
	''' The sheet starts hidden and the placeholder is brought to the front. Store garbage
	''' collection is suspended while the context root is set, then resumed with the same token.
	''' Pending items are cleared only on success. The returned result keeps the view outcome and
	''' takes the context outcome only if the view step succeeded.
	''' </summary>
	Friend Function ApplyReadyItems_try(ByVal ua As CUpdateArgs) As ETryOpenResult
		Dim toResult As ETryOpenResult = ETryOpenResult.OK
		
		If m_sheet Is Nothing Then
			SetupSheet(False)
			
			If Not m_pic Is Nothing Then
				m_pic.BringToFront()
			End If
		End If
		
		If Not m_sheet Is Nothing Then
			If m_bViewReady Then
				Dim bOldRecalc As Boolean = m_bAutoRecalc
				
				toResult = m_sheet.SetView_try(m_View, m_bAutoRecalc)
				If toResult = ETryOpenResult.OK Then
					m_sheet.SetViewEditMode(p_SubViewEditMode)
					
					m_bViewReady = False
				End If
				
				If bOldRecalc <> m_bAutoRecalc Then
					If Not m_tabsParent Is Nothing Then
						m_tabsParent.Reformat()
					End If
				End If
			End If
			
			If Not m_eiidContextReady Is Nothing Then
				Dim iSuspend As Integer
				iSuspend = m_store.SuspendGarbageCollection
				
				Dim toContext As ETryOpenResult = ETryOpenResult.OK
				If (Not m_sheet Is Nothing) Then
					toContext = m_sheet.SetRoot__try(m_eiidContextReady, ua)
				End If
				
				m_store.ResumeGarbageCollection(iSuspend)
				
				If (toContext = ETryOpenResult.OK) Then
					m_eiidContextReady = Nothing
				End If
				If toResult = ETryOpenResult.OK Then toResult = toContext
			End If
			
		End If
		
		' Runs once: after the placeholder is removed m_pic is Nothing, so later successful
		' updates skip this block.
		If Not m_pic Is Nothing And toResult = ETryOpenResult.OK And Not m_sheet Is Nothing Then
			m_sheet.Visible = True
			
			Controls.Remove(m_pic)
			m_pic = Nothing
			Reformat()
		End If
		
		Return toResult
	End Function
	
	''' <summary>
	''' Releases the sheet's contents while hidden; Event_Removed reuses this path.
	''' </summary>
	Friend Overrides Sub Event_Hidden()
		MyBase.Event_Hidden()
		
		If Not m_sheet Is Nothing Then m_sheet.Depopulate()
	End Sub
	
	
	''' <summary>
	''' The wait cursor is set before the base reveal and the store refresh request.
	''' </summary>
	Friend Overrides Sub Event_Revealed()
		Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor
		MyBase.Event_Revealed()
		
		m_store.OnUpdate_Val(ERecalculateInstruction.Refresh, Nothing)
	End Sub
	
	Friend Overrides Sub Event_Removed()
		MyBase.Event_Removed()
		Event_Hidden()
	End Sub
	
	
	''' <summary>
	''' The context is only recorded here; the sheet's root is set on the next ApplyReadyItems_try.
	''' </summary>
	Friend Overrides Function SetRoot_try(ByVal eiid As CEIID) As ETryOpenResult
		Me.SetContext(eiid)
		Return MyBase.SetRoot_try(eiid)
	End Function

	Sub SetContext(ByVal eiidContext As CEIID)
		'Issue:  Context should be an element type not and ID
		m_eiidContextReady = eiidContext
	End Sub
	
	''' <summary>
	''' Replaces the view and marks it pending, so the sheet loads it on the next update rather than
	''' immediately.
	''' </summary>
	Sub SetView_ready(ByVal vc As CViewCarrier_eiid)
		m_View = vc
		m_bViewReady = True
	End Sub
	
	
	''' <summary>
	''' Stops on a base failure; otherwise it gives the user the chance to save unsaved view
	''' changes.
	''' </summary>
	Public Overrides Function DoPreSaveTemplateActions_val() As EOpenResult
		Dim eor As EOpenResult
		eor = MyBase.DoPreSaveTemplateActions_val
		If eor <> EOpenResult.OK Then Return eor
		
		eor = ReviewViewSaveStateWithUser_val(New CChangeArgs(EChangeType.UserReview))
		
		Return eor
	End Function
	
	''' <summary>
	''' Prompts only when there are unsaved changes and the user already has edit rights without
	''' being asked. Yes saves from the sheet. No abandons the edit only when leaving view edit
	''' mode; for example, a UserReview change answered No keeps the edits in the sheet.
	''' </summary>
	Function ReviewViewSaveStateWithUser_val(ByVal ca As CChangeArgs) As EOpenResult
		Dim eor As EOpenResult = EOpenResult.OK
		
		If m_UnsavedChanges = EUnsavedChanges.Yes And EnsureAnyGlobalViewEditRights(CStore.EReviewWithUser.No) Then
			If MyMsgBox("Do you want to save them?", MsgBoxStyle.YesNo, "There are unsaved changes in view '" & p_sViewName & "'", Nothing) = MsgBoxResult.Yes Then
				eor = SaveViewFromSheet_val()
			ElseIf ca.m_ChangeType = EChangeType.LeavingViewEditMode Then 
				eor = AbortViewEdit_val()
			End If
		End If
		
		Return eor
	End Function
	
	Friend Overrides Function AboutToChange_val(ByVal ca As CChangeArgs) As EOpenResult
		Dim eor As EOpenResult = EOpenResult.OK
		
		Dim bPromt As Boolean = (m_ViewEditMode = EViewEditMode.Yes And m_UnsavedChanges = EUnsavedChanges.Yes)
		
		eor = ReviewViewSaveStateWithUser_val(ca)
		
		Return eor
	End Function
	
	''' <summary>
	''' Invalidating the parent tabs redraws the tab icon chosen by p_Image.
	''' </summary>
	Sub SetRecalcMissed(ByVal bMissed As Boolean)
		If m_bRecalcMissed <> bMissed Then
			m_bRecalcMissed = bMissed
			If Not m_tabsParent Is Nothing Then m_tabsParent.Invalidate
		End If
	End Sub
	''' <summary>
	''' With auto recalc off, a recalc that is not a refresh and not forced is sent on a copy of ua
	''' with ForcedRecalc cleared, and is recorded as missed. A forced recalc, or auto recalc, or a
	''' refresh clears the missed mark. Without a recalc the mark is left as it is.
	''' </summary>
	Public Overrides Function Update_try(ByVal ua As CUpdateArgs) As ETryOpenResult
		Dim toResult As ETryOpenResult = ETryOpenResult.OK
		Dim iMissedRecalc As EMissedRecalc = EMissedRecalc.Irrelivent
		
		If ua.p_bRecalc Then
			If (Not m_bAutoRecalc) And Not ua.p_bRefresh Then
				If Not ua.p_bForcedRecalc Then
					'Mask-off the force:
					ua = New CUpdateArgs(ua)
					ua.m_UpdateFlags = (ua.m_UpdateFlags And (Not EUpdateFlags.ForcedRecalc))
					
					'Then recalc manually
					iMissedRecalc = EMissedRecalc.Yes
				Else
					iMissedRecalc = EMissedRecalc.No
				End If
			Else
				iMissedRecalc = EMissedRecalc.No
			End If
		End If
		
		' Each step runs only while every earlier step returned OK, and the missed-recalc mark
		' changes only if all of them did.
		If toResult = ETryOpenResult.OK Then toResult = ApplyReadyItems_try(ua)
		
		If toResult = ETryOpenResult.OK Then
			If (Not m_sheet Is Nothing) Then toResult = m_sheet.Update_try(ua)
		End If
		
		If toResult = ETryOpenResult.OK Then toResult = MyBase.Update_try(ua)
		
		If toResult = ETryOpenResult.OK Then
			Select Case iMissedRecalc
				Case EMissedRecalc.No
					SetRecalcMissed(False)
				Case EMissedRecalc.Yes
					SetRecalcMissed(True)
			End Select
		End If
		
		Return toResult
	End Function
	
	''' <summary>
	''' Only the sheet is marked; with no sheet nothing is kept.
	''' </summary>
	Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As CUpdateArgs)
		If (Not m_sheet Is Nothing) Then m_sheet.MarkNonGarbage(idGarbageCollectionCycle)
	End Sub
	
	''' <summary>
	''' The sheet is named before it is added and is given the command repository if one is already
	''' set; ApplyReadyItems_try passes False so it stays hidden behind the placeholder.
	''' </summary>
	Sub SetupSheet(ByVal bVisisble As Boolean)
		m_sheet = New WSheet_Instance(m_store, -1&, m_etContext, EDisplayStyle.Screen)
		SetWinName_sheet()
		m_sheet.p_IsNameVisible = False
		m_sheet.p_IsHintVisible = False
		m_sheet.BackColor = Color.Empty
		m_sheet.Visible = bVisisble
		Controls.Add(m_sheet)
		If Not m_cmr Is Nothing Then m_sheet.SetCmdManamgerReposotory(m_cmr)
	End Sub
	
	''' <summary>
	''' The placeholder picture fills the page until ApplyReadyItems_try replaces it with the sheet.
	''' The top row is anchored to Top and the bottom row to BottomMargin, with x reset to the left
	''' edge for the second row.
	''' </summary>
	Sub New(ByVal store As CStore, ByVal env As IEnv, ByVal etContext As CElementType, ByVal vceView As CViewCarrier_eiid, ByVal ViewEditMode As EViewEditMode)
		MyBase.New(store, env)
		
		m_ViewEditMode = ViewEditMode
		m_etContext = etContext
		Me.SetView_ready(vceView)
		' Kept separately from m_View so p_eiidView is available even after m_View is replaced.
		m_eiidView = vceView.m_eiidView
		SetAllMargins(0)
		
		m_pic = New CPic
		m_pic.p_SizeMode = CPic.ESizeMode.Center
		m_pic.p_image = My.Resources.EmptyViewTab
		m_pic.BackColor = System.Drawing.Color.Empty
		m_pic.SetAllMargins(6)
		Controls.Add(m_pic)
		
		Dim clr As Color
		Dim x As Integer
		Dim iLeftEdge As Integer = p_LeftEdge
		
		x = iLeftEdge
		'Note that these buttons appear in (x) order, not (y) order
		clr = Color.FromArgb(255, 170, 170, 255)
		Dim c_iBtnSpacing As Integer = 2
		m_btnDeleteView = New CTriButton("Delete View", g_fontButtons, g_colorViewButtons, 120, "Delete the current view.", g_ivgButtons)
		AddFlatButton(m_btnDeleteView, x, 0, EYOrigin.Top, Color.Black)
		
		m_btnViewProperties = New CTriButton("View Properties", g_fontButtons, g_colorViewButtons, 120, "Edit the current view's properties.", g_ivgButtons)
		AddFlatButton(m_btnViewProperties, x, 0, EYOrigin.Top, Color.Black)
		
		m_btnSaveView = New CTriButton("Save View", g_fontButtons, g_colorViewButtons, 120, "Save the current view.", g_ivgButtons)
		AddFlatButton(m_btnSaveView, x, 0, EYOrigin.Top, Color.Black)
		
		m_btnAbortEdit = New CTriButton("Abandon Edit", g_fontButtons, g_colorViewButtons, 120, "Abandon changes made to the view.", g_ivgButtons)
		AddFlatButton(m_btnAbortEdit, x, 0, EYOrigin.Top, Color.Black)
		
		m_hbViewButtons = New CHelpBtn(m_store, k_linkdescViewButtons)
		AddButton(m_hbViewButtons, x, 1, EYOrigin.Top)
		
		
		x = iLeftEdge
		m_btnManageBinding = New CTriButton("Manage Binding", g_fontButtons, g_colorViewItemButtons, 110, "Select columns from the underlying row do show in the view.", g_ivgButtons)
		AddFlatButton(m_btnManageBinding, x, 4, EYOrigin.BottomMargin, g_colorViewItemButtons_fore)
		
		m_btnAddParagraph = New CTriButton("Add View Item", g_fontButtons, g_colorViewItemButtons, 110, "Add a 'calculation' or 'input' view item to the view.", g_ivgButtons)
		AddFlatButton(m_btnAddParagraph, x, 4, EYOrigin.BottomMargin, g_colorViewItemButtons_fore)
		
		m_btnDeleteViewItem = New CTriButton("Delete Item", g_fontButtons, g_colorViewItemButtons, 110, "Delete a 'calculation' or 'input' view item from the view.", g_ivgButtons)
		AddFlatButton(m_btnDeleteViewItem, x, 4, EYOrigin.BottomMargin, g_colorViewItemButtons_fore)
		
		m_btnViewItemProperties = New CTriButton("Item Properties", g_fontButtons, g_colorViewItemButtons, 110, "Edit the properties of a 'calculation' or 'input' view item.", g_ivgButtons)
		AddFlatButton(m_btnViewItemProperties, x, 4, EYOrigin.BottomMargin, g_colorViewItemButtons_fore)
		
		m_hbViewItemButtons = New CHelpBtn(m_store, k_linkdescViewItemButtons)
		AddButton(m_hbViewItemButtons, x, 5, EYOrigin.BottomMargin)
		
		
		' This first Reformat runs ReviewButtonDimnes, so the buttons match the initial view edit
		' mode.
		Me.Reformat()
	End Sub
	
	''' <summary>
	''' Button state and margins are settled before the sheet and placeholder are fitted inside
	''' those margins.
	''' </summary>
	Friend Overrides Sub Reformat()
		ReviewButtonDimnes()
		If Not m_sheet Is Nothing Then
			PositionInsideMargins(m_sheet)
		End If
		If Not m_pic Is Nothing Then
			PositionInsideMargins(m_pic)
		End If
		MyBase.Reformat()
	End Sub
	
	Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
		Me.Reformat()
		MyBase.OnSizeChanged(e)
	End Sub
	
	
	''' <summary>
	''' Returns the bound context, not the pending one set by SetContext.
	''' </summary>
	Public Overrides ReadOnly Property p_eiidContext() As CEIID
		Get
			Return m_eiidBoundTo
		End Get
	End Property
	
	Public Overrides ReadOnly Property p_etContext() As CElementType
		Get
			Return m_etContext
		End Get
	End Property
	
	
	''' <summary>
	''' Checks rights before asking to overwrite, and refreshes buttons afterwards because
	''' SaveViewFromSheet_val does not.
	''' </summary>
	Private Sub m_btnSaveView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnSaveView.Click
		
		If Not EnsureAnyGlobalViewEditRights() Then Return
		
		If MyMsgBox("This action will over write the existing view. Do youw wish to continue?", MsgBoxStyle.YesNo, "The old version of this view will be lost.", Nothing) = MsgBoxResult.Yes Then
			Call SaveViewFromSheet_val()
			ReviewButtonDimnes()
		End If
	End Sub
	
	Private Sub m_btnDeleteView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnDeleteView.Click
		If Not EnsureAnyGlobalViewEditRights() Then Return
		
		Call DeleteView_val()
	End Sub
	
	''' <summary>
	''' Abandons only after a Yes, reloading the sheet from the saved view.
	''' </summary>
	Private Sub m_btnAbortEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnAbortEdit.Click
		If MyMsgBox("Are you sure?", MsgBoxStyle.YesNo, "Unsaved changes will be lost.", Nothing) = MsgBoxResult.Yes Then
			Call AbortViewEdit_val()
		End If
	End Sub
	
	''' <summary>
	''' Structure can be edited from a tab double-click only in view edit mode.
	''' </summary>
	Protected Overrides Sub Event_TabDoubleClicked()
		MyBase.Event_TabDoubleClicked()
		
		If m_ViewEditMode = EViewEditMode.Yes Then
			EditViewProperties_val()
		Else 
			Call MyMsgBox("Change view mode before editing the structure.", MsgBoxStyle.OkOnly, "The structure can not be edited in 'normal' view mode", Nothing)
		End If
	End Sub
	
	''' <summary>
	''' The dialog is prefilled with the current name and auto-recalc setting, and globality is
	''' locked. On OK the sheet's layout is captured with the new setting, the view is renamed and
	''' saved without confirmation, and the parent tabs are reformatted to show the new name and
	''' icon.
	''' </summary>
	Sub EditViewProperties_val()
		If Not EnsureAnyGlobalViewEditRights() Then Return
		
		Dim gd As New WGenericDlg_NewView(m_store, New Collection, "")
		
		gd.p_sViewName = p_sViewName
		gd.p_Globality = m_View.m_Globality
		gd.DisableGlobalitySelection()
		gd.Text = "Edit View Properties"

		gd.p_bAutoRecalc = m_bAutoRecalc
		If gd.GetResult(FindForm) <> EGenericDlgResult.OK Or m_sheet Is Nothing Then Return
		m_bAutoRecalc = gd.p_bAutoRecalc

		Dim vc As CViewCarrier = m_sheet.GetView(m_bAutoRecalc)
		If vc Is Nothing Then Return
		'put the new view into our carrier:
		m_View.m_buffer = vc.m_buffer

		'Store the new name
		m_View.m_sName = gd.p_sViewName

		Call SaveView_val(EWithConformation.No)

		If Not m_tabsParent Is Nothing Then
			m_tabsParent.Reformat()
		End If
	End Sub
	
	Private Sub m_btnViewProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnViewProperties.Click
		Call EditViewProperties_val()
	End Sub
	
	Private Sub m_btnAddParagraph_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnAddParagraph.Click
		If m_sheet Is Nothing Then Return
		If Not EnsureAnyGlobalViewEditRights() Then Return
		
		m_sheet.Event_AddParagraphRequested()
	End Sub
	
	''' <summary>
	''' Uses the same test as ReviewButtonDimnes: a selected clause that is not hard, plus edit
	''' rights.
	''' </summary>
	Private Sub m_btnDeleteViewItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnDeleteViewItem.Click
		If Not m_sheet Is Nothing Then
			Dim cl_para As CPara_Clause = m_sheet.p_SelectedClause
			If Not cl_para Is Nothing AndAlso EnsureAnyGlobalViewEditRights() AndAlso Not cl_para.p_bIsHard Then
				m_sheet.DeleteClause_val(cl_para)
				ReviewButtonDimnes()
			End If
		End If
	End Sub
	
	''' <summary>
	''' Non-global views always pass; global ones ask the store, optionally reviewing with the user.
	''' m_View is read without a Nothing check.
	''' </summary>
	Function EnsureAnyGlobalViewEditRights(Optional ByVal ReviewWithUser As CStore.EReviewWithUser = CStore.EReviewWithUser.Yes) As Boolean
		Dim bOK As Boolean = True
		If m_View.m_Globality = EGlobality.Global Then
			bOK = m_store.AffirmWritePermissions(EUserPermissions.GlobalViews, ReviewWithUser)
		End If
		Return bOK
	End Function
	
	''' <summary>
	''' Opens the selected clause's properties only after the edit-rights check.
	''' </summary>
	Private Sub m_btnViewItemProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnViewItemProperties.Click
		If m_sheet Is Nothing Then Return
		Dim cl_para As CPara_Clause = m_sheet.p_SelectedClause
		If cl_para IsNot Nothing AndAlso EnsureAnyGlobalViewEditRights() Then
			m_sheet.EditClauseProperties_val(cl_para)
		End If
	End Sub
	
	Private Sub m_btnManageBinding_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnManageBinding.Click
		If m_sheet Is Nothing Then Return
		If Not EnsureAnyGlobalViewEditRights() Then Return

		m_sheet.Event_ManageBindingRequested()
	End Sub

	''' <summary>
	''' Clause selection decides whether the item buttons are enabled.
	''' </summary>
	Private Sub m_sheet_Event_ClauseSelectionChaged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_sheet.Event_ClauseSelectionChaged
		ReviewButtonDimnes()
	End Sub
End Class
End Namespace
