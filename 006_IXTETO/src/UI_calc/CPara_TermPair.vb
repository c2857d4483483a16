' A paragraph for editing one named term written as "name = left op right", with a close button
' and a red error label. CPara_termbase supplies the shared Format step: it re-lays the paragraph
' at its width and asks the page to reformat only when the height changed. Edits in the left
' value, the operator combo or the right value are passed to the term event representative through
' OnTermChanged. ReviewTerm then rebuilds the cached m_term from the three parts and stores any
' error message. ReformatToPosition later uses that message to show or hide the error label.
' m_bReviewing stops ReviewTerm from re-entering itself while the child values are reviewed.
Imports System.Drawing
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.Parser

Namespace UI_calc
Partial Friend MustInherit Class CPara_termbase : Inherits CPara
	Friend Overridable Sub ClearSelection()
	End Sub
	
	
	Public Sub New(ByVal store As Store.CStore, ByVal env As IEnv, Optional ByVal FontStyle As FontStyle = FontStyle.Bold)
		MyBase.New(store, 1, FontStyle)
		
		m_env = env
        p_bShowSelection = False
	End Sub
	
	
	Friend Sub SetTermEventRepresentative(ByVal ter As CTermEventRepresentative)
		
		m_TermEventRepresentative = ter
	End Sub
	
	
	''' <summary>
	''' The height is recorded before the re-layout and compared afterwards, so the page-wide
	''' reformat runs only when this paragraph actually grew or shrank.
	''' </summary>
	Protected Sub Format()
		Dim iHeight As Integer
		
		iHeight = Height
		ReformatToPosition(Width)
		If iHeight <> Height Then
			If Not m_pageParent Is Nothing Then
				m_pageParent.OnReformatRequestedByContents(New System.EventArgs)
			End If
		End If
	End Sub
End Class 

Partial Friend Class CPara_TermPair : Inherits CPara_termbase
	Private WithEvents c_btnClose As New CBtn_SmallClose
	Friend WithEvents c_valueLeft As WValue
	Friend WithEvents c_cop As CCombo_Op
	Friend WithEvents c_valueRight As WValue
	Private m_uidThis As Long = 0
	Private c_wlblError As New WLabel
	''' <summary>
	''' Holds the message produced by the last ReviewTerm; an empty string means no error.
	''' </summary>
	Private m_sErrorShowing As String = ""
	''' <summary>
	''' Re-entrancy guard; it is set for the duration of ReviewTerm.
	''' </summary>
	Private m_bReviewing As Boolean = False
	
	
	ReadOnly Property p_bShowingPair() As Boolean
		Get
			Return c_calculationParent.p_bShowPairs
		End Get
	End Property
	
	
	''' <summary>
	''' True when an operator other than None is chosen or the right value is not Empty; otherwise
	''' the property falls through and returns the default False.
	''' </summary>
	ReadOnly Property p_bRightHalfOccupied() As Boolean
		Get
			If Not c_cop.p_Op Is Nothing AndAlso c_cop.p_Op.m_op <> EMathsOp.None Then _
			Return True
			
			If c_valueRight.p_status <> EValuStatus.Empty Then _
			Return True
		End Get
	End Property
	
	
	Public Sub ClearTermCache()
		m_Term = Nothing
	End Sub
	
	''' <summary>
	''' True when this paragraph has its own message or either child value is showing an error.
	''' </summary>
	ReadOnly Property p_bShowingError() As Boolean
		Get
			If m_sErrorShowing <> "" Then Return True
			Return p_bShowingSubError
		End Get
	End Property
	
	ReadOnly Property p_bShowingSubError() As Boolean
		Get
			If c_valueLeft.p_bShowingError Then Return True
			Return c_valueRight.p_bShowingError
		End Get
	End Property
	
	''' <summary>
	''' The check state is the base state plus the left value, the operator's text only, the right
	''' value, and the error text when the label is visible.
	''' </summary>
	Friend Overrides Function MakeCheckState(ByVal PageStateBit As EPageStateBit) As TestScript.CCheckState
		Dim check As TestScript.CCheckState
		
		check = MyBase.MakeCheckState(PageStateBit)
		check.AddSubState(c_valueLeft.MakeCheckState, 0)
		check.AddSubState(c_cop.MakeCheckState(CComboBox.EComboCheckStatePart.TextOnly), 0)
		check.AddSubState(c_valueRight.MakeCheckState, 0)
		If c_wlblError.Visible Then check.AddSubState(c_wlblError.Text, 0)
		Return check
	End Function
	
	Overrides Sub SetWinName(ByVal sWinName As String)
		MyBase.SetWinName(sWinName)
		c_valueLeft.SetWinName(sWinName & ".Left")
        c_cop.SetWinName(sWinName & ".Op")
        c_valueRight.SetWinName(sWinName & ".Right")
        c_btnClose.SetWinName(sWinName & ".Close")
        c_wlblError.SetWinName(p_sWinName & ".Error")
	End Sub
	
	Overrides Sub ClearWinName()
		MyBase.ClearWinName()
		c_valueLeft.ClearWinName()
		c_cop.ClearWinName()
        c_valueRight.ClearWinName()
        c_btnClose.ClearWinName()
        c_wlblError.ClearWinName()
	End Sub
	
	Overrides Sub Test_Validate(ByVal ua As CUpdateArgs)
	End Sub
	
	Friend Overrides Sub ClearSelection()
		
		c_valueLeft.ClearSelection()
		c_cop.ClearTextSelection()
		c_valueRight.ClearSelection()
		
	End Sub
	Public Sub New(ByVal store As Store.CStore, ByVal env As IEnv, ByVal calculationParent As WTerm_Calculation, ByVal odContext As IObjDef, ByVal sName As String, ByVal SyntaxType As ESyntaxType, ByVal TermEventRepresentative As CTermEventRepresentative, ByVal uidThis As Long)
		MyBase.new(store, env, FontStyle.Bold)
		
		m_uidThis = uidThis
		
		m_TermEventRepresentative = TermEventRepresentative
		' The context type is the object type of odContext; both GetReturnType and IsOkToExecute
		' are evaluated against it.
		m_dtContext = New CDataType(EDataType.Obj, odContext.p_id)
		
		m_SymbolSuplier = calculationParent
		c_calculationParent = calculationParent
		SetAllMargins(4)
		p_ToolTip.SetToolTip(c_btnClose, "Delete sub expression")
		Controls.Add(c_btnClose)
		
		c_wlblError.Visible = False
		c_wlblError.ForeColor = Color.Red
		c_wlblError.Font = New System.Drawing.Font(Font, FontStyle.Bold)
		Controls.Add(c_wlblError)
		
		c_valueLeft = New WValue(m_store, env, calculationParent, odContext, SyntaxType, New CDataType(EDataType.none), Nothing, uidThis, EIsolatedExp.No)
		Controls.Add(c_valueLeft)
		
		' The operator and right value are added to the controls only for Mathematical syntax.
		c_cop = New CCombo_Op(FOpClass.All)
		' The right value is created for every syntax type, so ReviewTerm and p_bRightHalfOccupied
		' can read it even when it is never added to Controls.
		c_valueRight = New WValue(m_store, env, calculationParent, odContext, ESyntaxType.Mathematical, New CDataType(EDataType.none), Nothing, uidThis, EIsolatedExp.No)
		If SyntaxType = ESyntaxType.Mathematical Then
			Controls.Add(c_cop)
			Controls.Add(c_valueRight)
		End If
		
		SetTermName(sName)
		p_bResizable = False
		p_IsHintVisible = False
		c_lblHint.BackColor = Color.Red
	End Sub
	''' <summary>
	''' Sets the label to "name =" and passes the name to both values as p_sSymbolIgnored, keeping
	''' them in step whenever the name changes.
	''' </summary>
	Public Sub SetTermName(ByVal sTermName As String)
		m_sTermName = sTermName
		SetNameAndHint(sTermName & " =", "")
		p_IsHintVisible = False
		c_valueLeft.p_sSymbolIgnored = sTermName
		c_valueRight.p_sSymbolIgnored = sTermName
	End Sub
	Friend ReadOnly Property p_sTermName() As String
		Get
			Return m_sTermName
		End Get
	End Property
	
	''' <summary>
	''' Builds the paragraph from an existing term: GetTermOpTerm splits it into left term, operator
	''' and right term, and ReviewTerm then rebuilds m_term and the error state from the loaded
	''' parts.
	''' </summary>
	Public Sub New(ByVal store As Store.CStore, ByVal env As IEnv, ByVal calculationParent As WTerm_Calculation, ByVal term As CTerm, ByVal odContext As IObjDef, ByVal SyntaxType As ESyntaxType, ByVal TermEventRepresentative As CTermEventRepresentative, ByVal uidThis As Long)
		Me.New(store, env, calculationParent, odContext, "", SyntaxType, TermEventRepresentative, uidThis)
		SetTermName(term.m_sSymbol)
		
		With term.GetTermOpTerm
			
			c_valueLeft.SetTerm(.m_termLeft)
			c_cop.SetOp(.m_op)
			c_valueRight.SetTerm(.m_termRight)
			
		End With 
		
		ReviewTerm()
	End Sub
	
	Friend Sub ClearRightHalf()
		c_cop.SetOp(EMathsOp.None)
		c_valueRight.SetTerm(Nothing)
	End Sub
	Friend Overrides Sub ReformatToPosition(ByVal iWidth As Integer)
		Dim bShowPair As Boolean
		Dim iWidthLeft, iTop, iWidthRight As Integer
		Dim iSpaceRightOfClose As Integer
		Dim iNameAndHintWidth, iOpWidth As Integer
		Dim iGap As Integer
		Dim iBtnCloseWidth As Integer
		
		' While formatting is disabled on the symbol supplier, nothing is moved and Width is left
		' unchanged.
		If Not m_SymbolSuplier.p_bFormatEnabled Then Exit Sub
		bShowPair = c_calculationParent.p_bShowPairs
		Width = iWidth
		
		iBtnCloseWidth = c_btnClose.Width + 2
		iNameAndHintWidth = 30
		iOpWidth = 75
		iGap = 4
		
		c_btnClose.Top = p_TopEdge
		c_btnClose.Left = p_RightEdge - c_btnClose.Width
		
		p_IsHintVisible = False
		' The close button sits at the top right; the value fields share the space that remains
		' after the name column, less the button width plus 2.
		iSpaceRightOfClose = ReformatHorizontalNameAndHint(iNameAndHintWidth, p_RightEdge) - iBtnCloseWidth
		
		If bShowPair Then
			' For example, with 299 px of space the calculation is (299 − (75 + 2×4)) / 2 = 108,
			' so each value gets 108 px on either side of the 75 px operator. Assigning the
			' division to an Integer rounds half values to even.
			iWidthLeft = (iSpaceRightOfClose - (iOpWidth + (2 * iGap))) / 2
		Else
			iWidthLeft = iSpaceRightOfClose
		End If
		iTop = p_TopEdge
		
		c_valueLeft.Location = New Point(iNameAndHintWidth, iTop)
		c_valueLeft.Width = iWidthLeft
		c_valueLeft.Format()
		' The height is set after Format because Format computes m_iPrefredHeight.
		c_valueLeft.Height = c_valueLeft.m_iPrefredHeight
		
		If bShowPair Then
			c_cop.Visible = True
			c_cop.Location = New Point(iNameAndHintWidth + c_valueLeft.Width + iGap, _
			c_valueLeft.Top + c_cop.Height - c_cop.Height)
			c_cop.Width = iOpWidth
			' The operator is made as tall as the left value's non-errored height, so the combo
			' does not stretch when the left value shows an error.
			c_cop.Height = c_valueLeft.p_iNonErroredHeight
			
			c_valueRight.Visible = True
			c_valueRight.Location = New Point(c_cop.Left + c_cop.Width + iGap, iTop)
			c_valueRight.Width = iWidthLeft
			c_valueRight.Format()
			c_valueRight.Height = c_valueRight.m_iPrefredHeight
		Else
			c_cop.Visible = False
			c_valueRight.Visible = False
		End If
		
		iTop = btm(c_valueLeft)
		' The error label goes below whichever visible value is taller.
		If bShowPair AndAlso iTop < btm(c_valueRight) Then iTop = btm(c_valueRight)
		c_wlblError.Location = New Point(p_LeftEdge, iTop + iGap)
		c_wlblError.Width = iWidth
		c_wlblError.Height = c_wlblError.p_iPreferredHeight
		
		' The paragraph's own message is hidden while a child shows an error, so only one error is
		' displayed at a time.
		If m_sErrorShowing <> "" And Not p_bShowingSubError Then
			iTop = btm(c_wlblError) + 3
			c_wlblError.Visible = True
			c_wlblError.Text = m_sErrorShowing
		Else
			c_wlblError.Visible = False
		End If
		
		' The final height ends at the last visible element plus the bottom gap.
		Height = iTop + p_BottomGap
	End Sub
	
	''' <summary>
	''' An Empty status means m_term is Nothing, so a fresh CTermNull carrying the term name is
	''' returned instead. Otherwise the cached term is returned, and that term may be a CTermError.
	''' </summary>
	Friend Function GetTerm() As CTerm
		If p_status = EValuStatus.Empty Then
			Dim term As CTermNull
			
			term = New CTermNull(m_store)
			term.m_sSymbol = m_sTermName
			Return term
		Else
			Return m_Term
		End If
	End Function
	''' <summary>
	''' Returns True when no error was found. A nested call made while a review is already running
	''' returns True immediately and changes nothing.
	''' </summary>
	Friend Function ReviewTerm(Optional ByVal RefreshDepth As ERefreshDepth = ERefreshDepth.LocalOnly) As Boolean
		Dim sErrorShowing As String = ""
		Dim Op As EMathsOp
		Dim term As CTerm
		Dim termRight As CTerm
		Dim dtLeft, dtRightSugested As CDataType
		Dim objdefLeft As IObjDef
		Dim bLoaded As Boolean
		
		If m_bReviewing Then Return True
		m_bReviewing = True
		
		If RefreshDepth = ERefreshDepth.AllTheWay Then
			
			' With AllTheWay the left value is refreshed first, because the required type of the
			' right value is derived from the left value's return type.
			c_valueLeft.ReviewTerm(ERefreshDepth.AllTheWay)
		End If
		
		term = c_valueLeft.GetTerm
		Op = c_cop.GetOp
		
		' A required type is derived only when the left value is Loaded and an operator is chosen.
		' A suggested type of none is then treated as no requirement.
		If c_valueLeft.p_status = EValuStatus.Loaded And c_cop.GetOp <> EMathsOp.None Then
			dtLeft = term.GetReturnType(m_dtContext, sErrorShowing)
			If sErrorShowing = "" Then
				dtRightSugested = modCalc.g_CalcSngtn.GetReqDtForOp(m_env, dtLeft, c_cop.GetOp)
				
				If Not dtRightSugested Is Nothing Then
					If dtRightSugested.m_dt = EDataType.none Then dtRightSugested = Nothing
				End If
			End If
		End If
		
		If Not dtRightSugested Is Nothing Then
			c_valueRight.SetRequiredType(dtRightSugested)
		Else
			' Without a suggestion the right value gets type none, which replaces any requirement
			' set by an earlier review.
			c_valueRight.SetRequiredType(New CDataType(EDataType.none))
		End If
		
		
		If RefreshDepth = ERefreshDepth.AllTheWay Then
			c_valueRight.ReviewTerm(ERefreshDepth.AllTheWay)
		End If
		
		termRight = c_valueRight.GetTerm
		
		
		'Lets see if we can show the right hand value as a popup list box
		'if the data type is an enumerated type
		If Not dtLeft Is Nothing AndAlso dtLeft.m_dt = EDataType.Obj Then
			' Only Equal and NotEqual qualify, and the Enumeration flag is tested on the object
			' definition of the left value's element type.
			If c_cop.GetOp = EMathsOp.Equal Or c_cop.GetOp = EMathsOp.NotEqual Then
				objdefLeft = m_env.GetObjDef(dtLeft.p_uidElementType, EGhost.No)
				If (objdefLeft.p_Flags And EObjDefFlags.Enumeration) Then
					c_valueRight.SetTopObjEnumType(objdefLeft)
				End If
			End If
		End If
		
		
		
		' The message that GetReturnType may have set above is discarded and m_term is cleared, so
		' a failed review leaves no stale term. If both values are empty and no operator is
		' chosen, no branch sets anything and p_status reads Empty.
		sErrorShowing = ""
		m_term = Nothing
		
		If c_valueLeft.p_status = EValuStatus.Loaded And c_cop.GetOp <> EMathsOp.None And c_valueLeft.p_status = EValuStatus.Empty Then
			sErrorShowing = "No value supplied to the right of the operator"
			
		ElseIf c_valueLeft.p_status = EValuStatus.LoadedWithError Or c_valueRight.p_status = EValuStatus.LoadedWithError Then 
			
			sErrorShowing = "Syntax Error"
			
		ElseIf c_valueLeft.p_status = EValuStatus.Empty And c_valueRight.p_status = EValuStatus.Empty And Op = EMathsOp.None Then 
		ElseIf c_valueLeft.p_status = EValuStatus.Empty And p_bRightHalfOccupied Then 
			
			' The left value is empty but the right half is occupied: a loaded right value gets
			' one message, and an operator with nothing on either side gets the other.
			If c_valueRight.p_status <> EValuStatus.Empty Then
				sErrorShowing = "Left hand value must be loaded before right hand value"
			Else
				sErrorShowing = "An operator needs terms on both sides"
			End If
		Else
			
			' The calculation starts with the left term under operator None. A loaded right value
			' with an operator adds a second entry, so "a" alone gives one entry and "a op b"
			' gives two.
			Dim cterm As New CTermCalc(m_env)
			
			cterm.AddOpTerm(EMathsOp.none, term)
			
			If c_valueRight.p_status = EValuStatus.Loaded Then
				If Op = EMathsOp.None Then
					sErrorShowing = "No operator selected."
					cterm = Nothing
				Else
					
					cterm.AddOpTerm(c_cop.GetOp, termRight)
				End If
			ElseIf Op <> EMathsOp.None Then 
				sErrorShowing = "There is no value on the right of the operator."
				cterm = Nothing
			End If
			
			If Not cterm Is Nothing Then
				If Not cterm.IsOkToExecute(m_dtContext, sErrorShowing) Then
					' IsOkToExecute may fill in its own message; if it leaves the message empty,
					' the generic one is used.
					If sErrorShowing = "" Then sErrorShowing = "Syntax error."
				End If
			End If
			
			If sErrorShowing = "" Then
				m_term = cterm
			End If
			
		End If
		
		
		' Any error replaces m_term with a CTermError of type Any carrying the message, so GetTerm
		' returns an error term rather than a null CTermNull.
		If sErrorShowing <> "" Then m_term = New CTermError(m_env, New CDataType(EDataType.Any), sErrorShowing, """" & sErrorShowing & """")
		If Not m_term Is Nothing Then
			m_term.m_sSymbol = m_sTermName
		End If
		
		bLoaded = c_wlblError.Visible
		
		' The label text is not changed here; ReformatToPosition applies the stored message on the
		' next layout.
		m_sErrorShowing = sErrorShowing
		m_bReviewing = False
		ReviewTerm = (sErrorShowing = "")
	End Function
	
	''' <summary>
	''' The status is recomputed on every read by calling IsOkToExecute on the cached term.
	''' </summary>
	ReadOnly Property p_status() As EValuStatus
		Get
			
			If m_term Is Nothing Then
				Return EValuStatus.Empty
			ElseIf m_term.IsOkToExecute(m_dtContext, "") Then 
				Return EValuStatus.Loaded
			Else
				Return EValuStatus.LoadedWithError
			End If
		End Get
	End Property
	
	''' <summary>
	''' Keys that leave the pair are forwarded to the paragraph's navigation, while Tab and Right
	''' move into the operator combo.
	''' </summary>
	Private Sub c_valueLeft_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles c_valueLeft.Event_Navigate
		With e
			Select Case .m_NavType
				Case ENavType.Ret, ENavType.Esc, ENavType.Up, ENavType.Down
					OnNavigate(e)
				Case ENavType.Tab, ENavType.Right
					FocusOn(c_cop)
			End Select
		End With 
	End Sub
	Private Sub c_cop_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles c_cop.Event_Navigate
		With e
			Select Case .m_NavType
				Case ENavType.Esc
					OnNavigate(e)
				Case ENavType.Tab, ENavType.Right : FocusOn(c_valueRight)
				Case ENavType.Left : c_valueLeft.Focus()
			End Select
		End With 
	End Sub
	''' <summary>
	''' From the right value, Tab, Esc and Right leave the pair, while Left goes back to the
	''' operator.
	''' </summary>
	Private Sub c_valueRight_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles c_valueRight.Event_Navigate
		With e
			Select Case .m_NavType
				Case ENavType.Tab, ENavType.Esc, ENavType.Right
					OnNavigate(e)
				Case ENavType.Left
					FocusOn(c_cop)
			End Select
		End With 
	End Sub
	Friend Overrides ReadOnly Property p_controlFocusTarget() As Control
		Get
			Return c_valueLeft
		End Get
	End Property
	Friend Overrides ReadOnly Property p_controlPanel() As System.Windows.Forms.Control
		Get
			Return Me
		End Get
	End Property
	
	''' <summary>
	''' A child's height change only asks the page to reformat; the page is then expected to call
	''' back into the layout.
	''' </summary>
	Private Sub c_valueLeft_Event_PreferedHeightChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_valueLeft.Event_PreferedHeightChanged
		
		If Not m_pageParent Is Nothing Then _
		m_pageParent.OnReformatRequestedByContents(New System.EventArgs)
	End Sub
	
	Private Sub c_valueRight_Event_PreferedHeightChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_valueRight.Event_PreferedHeightChanged
		
		If Not m_pageParent Is Nothing Then _
		m_pageParent.OnReformatRequestedByContents(New System.EventArgs)
	End Sub
	''' <summary>
	''' Only forwards the notification; it does not call ReviewTerm, so m_term stays as it was until
	''' a review is run.
	''' </summary>
	Sub OnTermChanged()
		If Not m_TermEventRepresentative Is Nothing Then _
		m_TermEventRepresentative.OnTermChanged(New System.EventArgs)
		
	End Sub
	Private Sub c_valueLeft_Event_TermChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_valueLeft.Event_TermChanged
		
		OnTermChanged()
	End Sub
	Private Sub c_valueRight_Event_TermChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_valueRight.Event_TermChanged
		
		OnTermChanged()
	End Sub
	
	Private Sub c_cop_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cop.SelectedValueChanged
		OnTermChanged()
	End Sub
	
	''' <summary>
	''' Removes this paragraph from its parent with teardown, then tells the calculation that a pair
	''' was deleted.
	''' </summary>
	Private Sub c_btnClose_Evant_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles c_btnClose.Evant_Clicked
		p_parasParent.DeletePara(Me, UI_Clause.ETearDown.Yes)
		c_calculationParent.Event_TermPairDeleted()
	End Sub
End Class
End Namespace
