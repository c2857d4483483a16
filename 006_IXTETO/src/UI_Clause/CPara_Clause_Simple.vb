' Holds three page paragraph classes. The abstract simple clause wraps one editable control and
' passes naming, font, teardown, validation and events to it. The calculation clause owns a term
' display and presents that term's result as a property definition local to the view. The
' hard-bound child clause binds to one field of its host element. Values go from the host or term
' into the embedded control, and navigation, invalidation and height changes come back through
' WithEvents handlers to the parent page or paragraph list.
Namespace UI_Clause
''' <summary>
''' Abstract paragraph around one IEditable supplied by SetUpSimpleControl. Members that read the
''' control without a null check expect that call to have happened.
''' </summary>
Friend MustInherit Class CPara_Clause_Simple
	Inherits CPara_Clause

	''' <summary>
	''' Declared WithEvents so the handlers at the end of the class receive its events. It is
	''' Nothing until SetUpSimpleControl runs and Nothing again after TearDownAndClearMyControlData.
	''' </summary>
	Private WithEvents c_mycontrolData As UI_General.IEditable
	Public Overrides Sub DoTearDown()
		MyBase.DoTearDown()
		' The base is torn down first, then the wrapped control tree is disposed and the reference
		' is dropped.
		If c_mycontrolData IsNot Nothing Then TearDownAndClearMyControlData()
	End Sub

	Friend Overrides Sub OnCmdManagementChanged()
		' Reads the control without a null check, so it expects a control to be set already.
		c_mycontrolData.SetCmdManamgerReposotory(p_CmdMngr_Reposatory)
	End Sub

	Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
		MyBase.OnFontChanged(e)
		If c_mycontrolData IsNot Nothing Then
			' Keeps the wrapped control's font the same as the paragraph's font.
			c_mycontrolData.p_font = MyBase.Font
		End If
	End Sub

	Public Overrides Sub SetWinName(sWinName As String)
		MyBase.SetWinName(sWinName)
		' The control's name comes from the paragraph's name, for example "para1" becomes
		' "para1.data".
		If c_mycontrolData IsNot Nothing Then SetMycontrolDataWinName()
	End Sub

	Public Sub TearDownAndClearMyControlData()
		' Disposes the whole control tree, then clears its name while the reference is still set,
		' and only then sets it to Nothing so later null checks skip it.
		If c_mycontrolData IsNot Nothing Then general.TearDownAndDispose_ControlTree(c_mycontrolData.p_control)
		ClearWinName_mycontrolData()
        c_mycontrolData = Nothing
	End Sub

	Public Sub ClearWinName_mycontrolData()
        If c_mycontrolData IsNot Nothing Then c_mycontrolData.ClearWinName()
	End Sub

	Public Overrides Sub ClearWinName()
		MyBase.ClearWinName()
		ClearWinName_mycontrolData()
	End Sub

	Friend Overrides ReadOnly Property p_controlPanel As System.Windows.Forms.Control
		Get
			' Returns the wrapped control's own control, so layout and focus act on the editor,
			' not on this paragraph.
			Return c_mycontrolData.p_control
		End Get
	End Property

	Friend Overrides ReadOnly Property p_controlFocusTarget As System.Windows.Forms.Control
		Get
			Return c_mycontrolData.p_controlFocusTarget
		End Get
	End Property


	Friend Overrides Sub Event_HostHasBeenSet_base()
		MyBase.Event_HostHasBeenSet_base()
		' Once the host is set, the current value is saved so that Escape can restore it in the
		' navigate handler below.
		c_mycontrolData.ProtectCurrentValue()
	End Sub

	Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)
        ' The wrapped control is validated before the base paragraph.
        If c_mycontrolData IsNot Nothing Then c_mycontrolData.Test_Validate(ua)
        MyBase.Test_Validate(ua)
	End Sub

	Friend Overrides ReadOnly Property p_IsVallid() As Boolean
		Get

			' A paragraph with no control counts as invalid, whatever the base would say.
			If c_mycontrolData Is Nothing Then Return False

			Return MyBase.p_IsVallid()


		End Get
	End Property


	Public Sub New(ByVal store As Store.CStore, ByVal idPropDef As Integer, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
		MyBase.New(store, idPropDef, DisplayStyle)

	End Sub


	Public Sub New(ByVal store As Store.CStore, ByVal idPropDef As Integer, ByVal etContext As Element.CElementType, ByVal AccessMode As general.EAccessMode, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
		MyBase.New(store, idPropDef, DisplayStyle)


	End Sub

	''' <summary>
	''' The name and hint are applied after the base constructor has run.
	''' </summary>
	Public Sub New(ByVal store As Store.CStore, ByVal sName As String, ByVal sHint As String, ByVal idPropDef As Integer, ByVal etHost As Element.CElementType, ByVal accessmode As IXTETO.general.EAccessMode, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
		MyBase.New(store, idPropDef, DisplayStyle)
		SetNameAndHint(sName, sHint)
	End Sub

	Private Sub SetMycontrolDataWinName()
        ' Does nothing while the paragraph has no name, so the control stays unnamed until
        ' SetWinName gives the paragraph one.
        If p_sWinName IsNot Nothing Then c_mycontrolData.SetWinName(p_sWinName + ".data")
	End Sub

	''' <summary>
	''' Swaps in a new editor. The old one loses its name and is taken out of the layout but is not
	''' disposed here. The formatter size picks the layout: MultiLine gives TopDown and SingleLine
	''' gives SideBySide.
	''' </summary>
	Friend Sub SetUpSimpleControl(ByVal mc As UI_General.IEditable, ByVal fs As general.EFormatterSize)

		'fly control out of layout, release old control
		If c_mycontrolData IsNot Nothing Then
			c_mycontrolData.ClearWinName()
			SetLayoutControl_ToNothing()
            c_mycontrolData = Nothing
		End If

		'store new control
        c_mycontrolData = mc

		'connect new control
        SetMycontrolDataWinName()

        ' Resizability comes from the control for every size; the MultiLine branch sets the same
        ' value again.
        p_bResizable = mc.p_bIsResizeAvailable

        Dim hl As EParaLayout
        Select Case fs
            Case IXTETO.general.EFormatterSize.MultiLine
                hl = EParaLayout.TopDown
                p_bResizable = mc.p_bIsResizeAvailable
            Case IXTETO.general.EFormatterSize.SingleLine
                hl = EParaLayout.SideBySide
            Case Else
                ' Any other formatter size goes to gStop, and hl keeps its default value.
                general.gStop()
        End Select
		' The border is removed because the paragraph draws its own frame around the control.
		mc.p_BorderStyle = Windows.Forms.BorderStyle.None
		SetLayout_Control(mc, hl, UI_Page.EParaLayoutFlags.None)

		' The height is the control height plus the paragraph's non-client margin. For example,
		' control 20, Height 30 and DisplayRectangle.Height 26 give 20 + 4 = 24.
		Height = c_mycontrolData.p_control.Height + (Height - DisplayRectangle.Height)
		ReformatToPosition(Width)
	End Sub

    Private Sub c_mycontrolData_Event_CalculationInvalidated(sender As Object, e As IXTETO.general.CEventArgs_val) Handles c_mycontrolData.Event_CalculationInvalidated
        ' Passes the invalidation to the parent and ignores its result, unlike the calculation
        ' clause, which writes the result back into the event arguments.
        p_ppe_Parent.OnCalculationInvallidated_val(e)
    End Sub

    Private Sub c_mycontrolData_Event_Navigate(ByVal sender As Object, ByVal e As UI_General.CEventArgs_Navigate) Handles c_mycontrolData.Event_Navigate
        ' Escape first restores the value saved when the host was set, then the paragraph list
        ' handles the move.
        If (e.m_NavType = UI_General.ENavType.Esc) Then c_mycontrolData.ReinstateProtectedValue()
        p_parasParent.Event_ParaRequestsNavigation(Me, e.m_Navigation, e.m_NavSource)
    End Sub

    Private Sub c_mycontrolData_Event_PreferredHeightChanged(sender As Object, e As System.EventArgs) Handles c_mycontrolData.Event_PreferredHeightChanged
        ' Applies the control's preferred height, then asks the page to reformat; without a page,
        ' only the control is resized.
        c_mycontrolData.p_control.Height = c_mycontrolData.p_iPreferredHeight
		If m_pageParent IsNot Nothing Then m_pageParent.OnReformatRequestedByContents(New System.EventArgs)
    End Sub

End Class 'CPara_Clause_Simple

''' <summary>
''' Calculation paragraph that belongs to this view only. The term display supplies the term, its
''' data type and its calculated value, and m_dtReturn caches the return type after each successful
''' Update_try for the icon.
''' </summary>
Friend Class CPara_Clause_SoftCalc
    Inherits CPara_Clause

    Private WithEvents m_Props_Term As UI_calc.WProps_Term

    Private WithEvents m_TermEdit As UI_calc.CTermDisplay
    ''' <summary>
    ''' Set to none in the constructor and changed only when Update_try succeeds.
    ''' </summary>
    Private m_dtReturn As calc.EDataType
    ''' <summary>
    ''' Read and written only through p_TermValue; the calculation path does not use it.
    ''' </summary>
    Private m_value As Object

	''' <summary>
	''' Does not call the base; it only clears the host of the term display.
	''' </summary>
	Public Overrides Sub ClearHost()
		If m_TermEdit IsNot Nothing Then
            m_TermEdit.ClearHost()
        End If
    End Sub


	Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
		MyBase.OnFontChanged(e)
		If m_TermEdit IsNot Nothing Then
			m_TermEdit.Font = MyBase.Font
		End If
	End Sub

    Public Overrides ReadOnly Property p_sPropertyName As String
        Get
            ' The property name comes from the label through MarkerToName.
            Return Element.modElement.MarkerToName(p_sLabel)
        End Get
	End Property

	Friend Overrides Sub OnLabelChanged()
		MyBase.OnLabelChanged()
        ' The label is the marker, so any label change also changes the marker and tells the page
        ' that a saved view changed.
        p_sPropertyMarker = p_sLabel
		If (m_pageParent IsNot Nothing) Then m_pageParent.OnSavableViewChange()
    End Sub

    Public Overrides ReadOnly Property p_ToolTipDesc As general.CToolTipDesc
        Get
            Return New general.CToolTipDesc("", "Calculation - this view only")
        End Get
    End Property

    Public Overrides ReadOnly Property p_imgindIcon() As Integer
        Get
            Return p_bmiIcon
        End Get
    End Property

    ''' <summary>
    ''' Icon from the cached return type: object references 5, object collections 3, value
    ''' collections 10, anything else 1. Before the first successful update, the type is none, so
    ''' the icon is 1.
    ''' </summary>
    Public Overrides ReadOnly Property p_bmiIcon() As Integer
        Get
            Select Case m_dtReturn
                Case calc.EDataType.AggReference, calc.EDataType.Obj
                    Return 5
                Case calc.EDataType.ObjCollection, calc.EDataType.CompRefCol
                    Return 3
                Case calc.EDataType.ValueCollection
                    Return 10
                Case Else
                    Return 1
            End Select

        End Get
    End Property

	Public Overrides Function GetVip(ByVal env As calc.IEnv) As UI_IntegralDd.CViewItemProperties
		' Passes the list of markers already in use on the parent, so the editor can check the
		' marker against the others.
		Return New UI_IntegralDd.CViewItemProperties_View(m_store, env, p_etContexxt, p_ppe_Parent, p_ppe_Parent.MakeListOfUsedMarkers(p_sPropertyMarker), p_sPropertyMarker, p_sHint, m_TermEdit.p_sTypedFormat, Me, m_TermEdit.p_term, UI_IntegralDd.EVisibleAs.Paragraph, Me)
	End Function

	Public Overrides ReadOnly Property p_PropertyType As UI_IntegralDd.EPropertyType
		Get
			Return UI_IntegralDd.EPropertyType.view_Calc_value
		End Get
	End Property

	Public Overrides Function UpdateProperties_val(vip As UI_IntegralDd.CViewItemProperties) As general.EOpenResult
        ' Applies the new term and format without recalculating, syncs resizability and reformats
        ' the page. Only then are the marker and hint copied; m_pageParent must be set.
        m_TermEdit.SetTermAndFormatWithoutRecalc(vip.p_term, vip.p_sTypedFormat)
        If p_bResizable <> m_TermEdit.p_bIsResizeAvailable Then p_bResizable = m_TermEdit.p_bIsResizeAvailable
        m_pageParent.ReformatAndUpdate()
		p_sPropertyMarker = vip.p_sMarker
		p_sHint = vip.p_sHint
		Return general.EOpenResult.OK
	End Function

	Friend Overrides Function MakeCheckState(PageStateBit As UI_Page.EPageStateBit) As TestScript.CCheckState
		Dim cs As TestScript.CCheckState = MyBase.MakeCheckState(PageStateBit)
		' The term text is added to the check state only when the ParaValues bit is requested.
		If (PageStateBit And UI_Page.EPageStateBit.ParaValues) <> 0 Then
            cs.AddSubState(m_TermEdit.p_text, 0)
        End If
		Return cs

	End Function
	Public Overrides Sub MarkNonGarbage(idGarbageCollectionCycle As calc.CUpdateArgs)
		MyBase.MarkNonGarbage(idGarbageCollectionCycle)
		m_TermEdit.MarkNonGarbage(idGarbageCollectionCycle)
	End Sub

	Public Overrides Sub SetWinName(sWinName As String)
		MyBase.SetWinName(sWinName)
		' The term display is named after the paragraph with ".m_TermEdit" added.
		m_TermEdit.SetWinName(sWinName + ".m_TermEdit")
	End Sub

	Public Overrides Sub ClearWinName()
		MyBase.ClearWinName()
		m_TermEdit.ClearWinName()
	End Sub

    Friend Overrides ReadOnly Property p_controlPanel As System.Windows.Forms.Control
        Get
            Return m_TermEdit
        End Get
    End Property

	Friend Overrides ReadOnly Property p_controlFocusTarget As System.Windows.Forms.Control
		Get
			Return m_TermEdit.p_controlFocusTarget
		End Get
	End Property

	Public Overrides Sub Test_Validate(ua As calc.CUpdateArgs)
		m_TermEdit.Test_Validate(ua)
		MyBase.Test_Validate(ua)
	End Sub

	Friend Overrides ReadOnly Property p_term() As calc.CTerm
		Get
            Return m_TermEdit.p_term
        End Get
    End Property

    Friend Overrides ReadOnly Property p_ParaClauseType() As EParaClause_Type
        Get
            Return EParaClause_Type.Calc
        End Get
    End Property

    Public Overrides Function GetPropertyValue_try(ByRef value As Object, ua As calc.CUpdateArgs) As general.ETryOpenResult
	    Dim eOpenResult As general.ETryOpenResult = general.ETryOpenResult.OK
        ' Recalculates the term with ua; value is written only when the result is OK, otherwise
        ' the caller's value stays as it was.
        eOpenResult = m_TermEdit.UpdateTermResult_try(ua)
        If eOpenResult=Ixteto.general.ETryOpenResult.OK Then
            value = m_TermEdit.p_CalculatedValue
	    End If
	    Return eOpenResult
	End Function

	Friend Overrides ReadOnly Property p_PropDefRepresemtation() As calc.IPropDef
		Get
			' The paragraph itself serves as the property definition; its type, data type and
			' object definition members below come from the term display.
			Return Me
		End Get
	End Property

	Public Overrides Function MakeDataType() As calc.CDataType
		Return m_TermEdit.MakeDataType()
	End Function

	Public Overrides ReadOnly Property p_dt() As calc.EDataType
		Get
            Return m_TermEdit.p_DataType
        End Get
    End Property


    Public Overrides ReadOnly Property p_RefObjDef As calc.IObjDef
        Get
            Return m_TermEdit.p_RefObjDef
        End Get
    End Property

    Public Overrides ReadOnly Property p_type() As calc.EPropType
        Get

            ' Reads the live data type of the term display, not the cached m_dtReturn. Object
            ' collections map to CompList, Obj and AggReference map to ObjRef, and everything else
            ' maps to Simple.
            Select Case m_TermEdit.p_DataType
                Case calc.EDataType.ObjCollection, calc.EDataType.CompRefCol
                    Return calc.EPropType.CompList
                Case calc.EDataType.Obj
                    Return calc.EPropType.ObjRef
                Case calc.EDataType.AggReference
                    Return calc.EPropType.ObjRef
                Case Else
                    Return calc.EPropType.Simple
            End Select
        End Get
    End Property


    Friend Overrides Sub Rennder(g As System.Drawing.Graphics, offset As Ixteto.general.EOffset)
        MyBase.Rennder(g, offset)
        ' With the Location offset, the graphics are moved by the paragraph position, prepended so
        ' later drawing is relative to the paragraph. The name, hint and term display are then
        ' drawn in that space.
        If offset = IXTETO.general.EOffset.Location Then g.TranslateTransform(Location.X, Location.Y, System.Drawing.Drawing2D.MatrixOrder.Prepend)
		RenderNameAndHint(g, IXTETO.general.EOffset.None)
        ' The term display adds its own location on top of the paragraph's.
        m_TermEdit.Rennder(g, IXTETO.general.EOffset.Location)

    End Sub

    Friend Property p_TermValue() As Object
        Get
            Return m_value
        End Get

        Set(value As Object)
            m_value = value
        End Set
    End Property


	''' <summary>
	''' Asserts that env and objContext are present, then builds a borderless term display laid out
	''' side by side with the label.
	''' </summary>
	Public Sub New(ByVal store As Store.CStore, ByVal etHost As calc.IObjDef, ByVal sMarker As String, ByVal sHint As String, ByVal idPropDef As Integer, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle, ByVal env As calc.IEnv, ByVal objContext As calc.IObj)
		MyBase.New(store, idPropDef, DisplayStyle)

		m_dtReturn = calc.EDataType.none

		general.gAssert(objContext IsNot Nothing, "")
		general.gAssert(env IsNot Nothing, "")

		p_sPropertyMarker = sMarker
        p_sHint = sHint

        m_TermEdit = New UI_calc.CTermDisplay(store, env, objContext, Windows.Forms.BorderStyle.None)
        SetLayout_Control(m_TermEdit, EParaLayout.SideBySide, UI_Page.EParaLayoutFlags.None)
    End Sub

	Public Sub InitWithTermAndTypedFormat(term As calc.CTerm, ByVal sTypedFormat As String)
		SetTermAndFormatWithoutRecalc(term, sTypedFormat)
	End Sub

	Friend Overrides Function p_bIsVallid(RequireParent As ERequireParent) As Boolean
		' An invalid term display makes the paragraph invalid before the base check runs.
		If m_TermEdit IsNot Nothing AndAlso Not m_TermEdit.p_bIsVallid() Then Return False
		Return MyBase.p_bIsVallid(RequireParent)
	End Function

	Friend Overrides Function DoSetHost_Try(ua As calc.CUpdateArgs, SetHostMode As GenericUI.ESetHostMode) As Ixteto.general.ETryOpenResult
		' There is no host element to bind, so setting the host always succeeds.
		Return general.ETryOpenResult.OK

	End Function

    Public Overrides ReadOnly Property p_sTypedFormat As String
        Get
            If m_TermEdit IsNot Nothing Then Return m_TermEdit.p_sTypedFormat
            ' Returns an empty format while there is no term display.
            Return ""
        End Get
    End Property

    Friend Sub SetTermAndFormatWithoutRecalc(term As calc.CTerm, ByVal sformat As String)
		m_TermEdit.SetTermAndFormatWithoutRecalc(term, sformat)
		p_bResizable = m_TermEdit.p_bIsResizeAvailable
	End Sub

	Friend Function SetTermAndFormat_try(term As calc.CTerm, ByVal sFormat As String) As general.ETryOpenResult
		Dim eOpenResult As general.ETryOpenResult = general.ETryOpenResult.OK
		eOpenResult = m_TermEdit.SetTermAndFormat_try(term, sFormat)
		' Resizability is updated only when the term and format were accepted.
		If eOpenResult=Ixteto.general.ETryOpenResult.OK Then p_bResizable = m_TermEdit.p_bIsResizeAvailable
		Return eOpenResult
	End Function

    Friend Overrides Function MakeViewItem() As CViewItem_Clause
        Return New UI_Clause.CViewItem_Clause_Simple_Term(m_store, p_etContexxt, Me, p_term, p_sTypedFormat, p_idPropDef, Nothing, False)
    End Function

    Public Overrides Function Update_try(ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
        Dim eResult As IXTETO.general.ETryOpenResult
        eResult = m_TermEdit.Update_try(ua)
		' The marker is brought back in line with the label even when the update fails; the return
		' type is cached only on OK.
		If p_sPropertyMarker <> p_sLabel Then p_sPropertyMarker = p_sLabel
        If (eResult = general.ETryOpenResult.OK) Then m_dtReturn = m_TermEdit.p_dtReturn
        Return eResult
    End Function

    Private Sub m_TermEdit_Event_CalculationInvalidated(sender As Object, e As Ixteto.general.CEventArgs_val) Handles m_TermEdit.Event_CalculationInvalidated
        ' The parent's result is written back into the event arguments so the term display sees
        ' the outcome.
        e.m_eor = p_ppe_Parent.OnCalculationInvallidated_val(e)
    End Sub


    Private Sub m_TermEdit_Event_Navigate(sender As Object, e As Ixteto.UI_General.CEventArgs_Navigate) Handles m_TermEdit.Event_Navigate
        ' Marks the edit control as the source before passing the navigation on.
        e.m_NavSource = UI_General.ENavSource.EditControl
        OnNavigate(e)
    End Sub

End Class 'CPara_Clause_Softcalc


''' <summary>
''' Hard-bound column paragraph that binds to one field of the host element, found by the bound
''' property definition's id.
''' </summary>
Friend Class CPara_Clause_Simple_Bound_Child
	Inherits CPara_Clause_Simple_Bound

	Public Overrides ReadOnly Property p_bMayHaveVerticalLayout As Boolean
		Get
            Return True
        End Get
	End Property

	Public Overrides ReadOnly Property p_bmiIcon() As Integer
		Get
			Return MyBase.p_bmiIcon
		End Get
	End Property

	''' <summary>
	''' An invalid bound definition gives Invallid. For a string formatter whose need for a
	''' resizable paragraph differs from the current resize ability, the paragraph registers itself
	''' with the parent as an expected bound paragraph, sets Changed to Yes and returns Invallid, so
	''' the base update is skipped. With no bound definition, the base runs directly.
	''' </summary>
	Public Overrides Function UpdateDesign_try(ua As calc.CUpdateArgs, ByRef Changed As UI_Page.EChanged) As general.ETryOpenResult
		Dim eOpenResult As general.ETryOpenResult = general.ETryOpenResult.OK
		If Me.m_pdBound IsNot Nothing Then
			If Not m_pdBound.p_bIsVallid() Then eOpenResult = general.ETryOpenResult.Invallid
            If eOpenResult = IXTETO.general.ETryOpenResult.OK Then
                Dim formatter As general.CFormatter = UI_General.modFormatter.MakeFormatter(Me.m_store, Me.m_pdBound, Me.m_pdBound.p_sTypedFormat)
                If general.IsType(formatter, GetType(Ixteto.general.CFormatter_str)) Then
                    If formatter.p_bRequiresResizablePara <> p_bCanBeResized_ByUser Then
                        Me.p_ppe_Parent.RegisterExpectedBoundParagraph("", m_pdBound.p_id, New UI_Page.CParaCondition(Me), WPage_Paras_Element.EClearance.Automatic)
                        eOpenResult = general.ETryOpenResult.Invallid
                        Changed = UI_Page.EChanged.Yes
                    End If
                End If
            End If
        End If
        If eOpenResult=Ixteto.general.ETryOpenResult.OK Then Return MyBase.UpdateDesign_try(ua, Changed)
		Return eOpenResult
	End Function


	Public Overrides ReadOnly Property p_ToolTipDesc As general.CToolTipDesc
		Get
			Return New Ixteto.general.CToolTipDesc("", "Column.")
		End Get
	End Property

    Public Overrides ReadOnly Property p_fdHardBoundChild As Element.CFieldDef
        Get
            Return p_fdBound
        End Get
    End Property

    Public ReadOnly Property p_fdBound As Element.CFieldDef
        Get
            ' Needs the exact type CFieldDef; a definition of any derived type returns Nothing.
            If m_pdBound Is Nothing _
             OrElse GetType(Element.CFieldDef) IsNot m_pdBound.GetType() Then
                Return Nothing
            Else
                Return DirectCast(m_pdBound, Element.CFieldDef)
            End If
        End Get
    End Property


    Friend Overrides Function p_bIsVallid(RequireParent As ERequireParent) As Boolean
        Return MyBase.p_bIsVallid(RequireParent)
    End Function

    Protected Overrides Function Event_ValidatingName(ByVal sName As String, ByVal e As System.ComponentModel.CancelEventArgs) As Boolean
        ' Marker validation and changes go to the bound field through p_pdHardBoundChild, while
        ' hint changes below use p_fdBound, which can be Nothing.
        Return UI_IntegralDd.mod_IntegralDD.ValidateFieldMarkerChange(m_store, p_ppe_Parent.p_env, p_etContexxt, p_pdHardBoundChild, sName, e)
    End Function

    Protected Overrides Function Event_NameValidated_val(ByVal sName As String) As Ixteto.general.EOpenResult
        Return UI_IntegralDd.mod_IntegralDD.ApplyFieldMarkerChange_val(m_store, p_ppe_Parent.p_env, p_etContexxt, p_pdHardBoundChild, sName)
    End Function

    Protected Overrides Function Event_HintValidated_val(ByVal sHint As String) As Ixteto.general.EOpenResult
        Return UI_IntegralDd.mod_IntegralDD.ApplyFieldHintChange_val(m_store, p_ppe_Parent.p_env, p_etContexxt, p_fdBound, sHint)
    End Function

    Public Overrides Function GetVip(ByVal env As calc.IEnv) As UI_IntegralDd.CViewItemProperties
        ' This paragraph has no view item properties to edit.
        Return Nothing
    End Function

    Public Overrides ReadOnly Property p_PropertyType As UI_IntegralDd.EPropertyType
        Get
            Return UI_IntegralDd.EPropertyType.FieldDef
        End Get
    End Property

    Public Overrides Function Update_try(ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
        Dim eResult As IXTETO.general.ETryOpenResult = MyBase.Update_try(ua)
        ' After a successful update, the name is made to match the bound target.
        If eResult = IXTETO.general.ETryOpenResult.OK Then EnsureNameMatchesHardBoundTarget()
        Return eResult
    End Function

    Public Overrides ReadOnly Property p_bIsHard As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Overrides ReadOnly Property p_ParaClauseType() As EParaClause_Type
        Get
            Return EParaClause_Type.Bound
        End Get
    End Property


    Public Overrides Function GetPropertyValue_try(ByRef value As Object, ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
        Dim eResult As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
        ' m_field is set only in DoSetHost_Try, so asking for the value before a field is resolved
        ' throws a resolution error.
        If (m_field IsNot Nothing) Then
            eResult = m_field.Getvalue_try(value, ua)
        Else
            Throw New calc.Exception_TermResolutionError("Property not found.")
        End If
        Return eResult
    End Function

    Public Overrides ReadOnly Property p_imgindIcon As Integer
        Get
            ' Icon from the bound data type, always shown as soft.
            Return calc.modCalc.GetIconImgIndexFromFieldType(m_pdBound.p_dt, calc.modCalc.EPropertyHardness.Soft)
        End Get
    End Property

    Friend Overrides Function MakeViewItem() As CViewItem_Clause
        ' The view item records the type name of the bound edit control so it can be rebuilt the
        ' same way.
        Return New UI_Clause.CViewItem_Clause_Simple_Bound_Child(m_store, p_etContexxt, Me, m_pdBound, m_mycontrolBoundEdit.p_sTypeName, p_idPropDef, Nothing)
    End Function

    Friend Overrides Function DoSetHost_Try(ua As calc.CUpdateArgs, SetHostMode As GenericUI.ESetHostMode) As Ixteto.general.ETryOpenResult
        Dim eResult As Ixteto.general.ETryOpenResult = Ixteto.general.ETryOpenResult.OK
        ' No host gives GeneralFailure, and an invalid host returns OK without binding. A loaded,
        ' occupied host is searched for the field with the bound id. If the field is missing, the
        ' result stays OK and m_field is left as it was.
        If p_eiidHost IsNot Nothing Then
            If p_eiidHost.p_bIsvallid() Then
                eResult = p_eiidHost.EnsureLoaded_try(Ixteto.Storage.ECacheOlderSiblngs.No, Nothing, Nothing)
                ' Uses And, so p_bIsOccupied is read even when loading failed.
                If eResult = Ixteto.general.ETryOpenResult.OK And p_eiidHost.p_bIsOccupied Then
                    Dim field As Element.IField
                    field = p_eiidHost.p_e.p_IField(m_pdBound.p_id)
                    If field IsNot Nothing Then
                        m_field = field
                        ' The edit control's result becomes this paragraph's result.
                        eResult = m_mycontrolBoundEdit.SetHost_try(m_field, ua, Nothing)
                    End If
                End If
            End If
        Else
            eResult = Ixteto.general.ETryOpenResult.GeneralFailure
        End If
        Return eResult
    End Function

    Public Sub New(ByVal store As Store.CStore, ByVal etContext As Element.CElementType, ByVal idPropDef As Integer, ByVal sName As String, ByVal sHint As String, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
        MyBase.New(store, etContext, idPropDef, sName, sHint, DisplayStyle)
    End Sub

End Class 'CPara_Clause_Simple_Bound_Child
End Namespace
