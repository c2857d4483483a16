' A format editor for a drop-down object menu lets the user pick no list, one list expression, or
' several named sub-lists, where each expression must give a collection of objects of the target
' type. The constructor builds the single-expression editor and the sub-list paragraph editor,
' then loads any given spec through p_ListsSpec. The radio buttons decide the mode that
' p_MenuListSpecType reports, and ReviewEnablings keeps the single editor enabled only in single
' mode. p_FormatString turns the current spec into text and parses it back through
' BrakeDownRefFormatString. GetReasonForInvalidIfAny checks only the active mode.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports IXTETO.UI_calc
Imports IXTETO.Store
Imports IXTETO.UI_Page
Imports IXTETO.UI_General
Imports IXTETO.calc
Imports IXTETO.UI_Format
Imports IXTETO.UI_Help
Imports IXTETO.general

Namespace UI_Ref

    Friend Class WFormat_DropDwonObjMenu
        Implements IFormatEdit

        Private m_odContext As IObjDef
        Private m_store As CStore
        Private m_env As calc.IEnv
        Private m_uidTarget As Long = 0

        Private WithEvents c_expSingleList As CTermEdit2
        Private WithEvents c_SubMenuList As WParas_MenuSpecification

        'For this class p_dtCalcContext will be the m_odContext value
        Public ReadOnly Property p_dtCalcContext() As calc.CDataType
            Get
                ' Terms are evaluated as if run on an object of the context definition, or with no
                ' context type when none was given.
                If Not m_odContext Is Nothing Then Return New CDataType(EDataType.Obj, m_odContext.p_id) Else Return New CDataType(EDataType.none)
            End Get
        End Property

        Public ReadOnly Property p_dtRequired() As calc.CDataType
            Get
                ' The required result is a collection whose element type is m_uidTarget, so a
                ' target of 42 gives ObjCollection of 42.
                Return New CDataType(EDataType.ObjCollection, m_uidTarget)
            End Get
        End Property

        ''' <summary>
        ''' True only when the term is not Nothing, IsOkToExecute passes in the context, and
        ''' IsTypePossible passes against p_dtRequired with no message left behind.
        ''' </summary>
        Private Function ValidateTerm(ByVal term As CTerm) As Boolean
            Dim bOK As Boolean = False
            If Not term Is Nothing Then
                Dim sReason As String = ""
                If term.IsOkToExecute(p_dtCalcContext, sReason) Then
                    Dim sb As String = ""
                    If term.IsTypePossible(p_dtCalcContext, p_dtRequired, sb) = True Then
                        ' A message in sb counts as invalid even when IsTypePossible returned
                        ' True.
                        bOK = sb = ""
                    End If
                End If

            End If
            Return bOK

        End Function

        ''' <summary>
        ''' Returns an empty string when valid, otherwise a message for the active mode, and None
        ''' mode always passes.
        ''' </summary>
        Public Function GetReasonForInvalidIfAny() As String Implements ui_format.IFormatEdit.GetReasonForInvalidIfAny
            Dim sb As String = ""
            Select Case p_MenuListSpecType
                Case EMenuListSpecType.OneOnly
                    'validate that the single term is not nothing 
                    If c_expSingleList.p_term IsNot Nothing Then
                        If ValidateTerm(c_expSingleList.p_term) = False Then
                            sb = "Single list term is not valid in format."
                        End If
                    Else
                        sb = " Single list term is not valid in format."
                    End If

                Case EMenuListSpecType.Multiple
                    'validate there is at least two sub menus in the list 
                    If c_SubMenuList.p_zParas.Count < 2 Then
                        ' A single sub-list fails here because the multiple mode needs two or
                        ' more.
                        sb = "Must specify at least 2 sub lists in a multiple list format."
                    Else
                        'validate there is a name for each and that each of them can be evaluated.
                        For Each subMenu As CPara_MenuSpecification In c_SubMenuList.p_zParas
                            ' A missing name ends the loop and its message wins, but an invalid
                            ' expression only sets its message, so a later sub-list with no name
                            ' replaces it.
                            If subMenu.p_sMenuName = "" Then
                                sb = "Must specify a name for every sub list in a multiple list format."
                                Exit For
                            End If
                            If ValidateTerm(subMenu.p_termList) = False Then
                                sb = "Invalid expression in multiple list format."
                            End If

                        Next
                    End If
            End Select
            Return sb
        End Function

        ''' <summary>
        ''' Child names come from the parent name plus a suffix, so "Fmt" gives "Fmt.Single" and
        ''' "Fmt.pnlSingle".
        ''' </summary>
        Overloads Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_expSingleList.SetWinName(sWinName & ".Single")
            c_SubMenuList.SetWinName(sWinName & ".Multiple")
            c_pnlSingle.SetWinName(sWinName & ".pnlSingle")
            c_rbSingle.SetWinName(sWinName & ".rbSingle")
            c_rbNone.SetWinName(sWinName & ".rbNone")
            c_lbHint.SetWinName(sWinName & ".rbHint")
            c_hlpLink.SetWinName(sWinName & ".rbHelpLnk")
        End Sub

        ''' <summary>
        ''' Clears the same children that SetWinName named.
        ''' </summary>
        Overloads Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_expSingleList.ClearWinName()
            c_SubMenuList.ClearWinName()
            c_pnlSingle.ClearWinName()
            c_rbSingle.ClearWinName()
            c_rbNone.ClearWinName()
            c_lbHint.ClearWinName()
            c_hlpLink.ClearWinName()
        End Sub

        ''' <summary>
        ''' m_odContext and m_uidTarget must be set before p_ListsSpec is assigned, because the
        ''' setter uses them in CheckTerm and in each new sub-list paragraph.
        ''' </summary>
        Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal odContext As calc.IObjDef, ByVal uidTarget As Long, Optional ByVal mls As CMenuListSpec = Nothing)
            MyBase.New()

            m_store = store
            m_env = env
            ' This call is required by the Windows Form Designer.
            InitializeComponent()

            Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            m_odContext = odContext
            m_uidTarget = uidTarget

            c_hlpLink.Init(store)
            'create the one formula panel
            c_expSingleList = New CTermEdit2(store, env, odContext, BorderStyle.FixedSingle)
            ' The single editor gets the same required type that p_dtRequired reports.
            c_expSingleList.p_dtRequired = New CDataType(EDataType.ObjCollection, uidTarget)
            c_expSingleList.Dock = DockStyle.Fill
            c_expSingleList.SetBorder(1, Drawing.Color.Black)
            c_expSingleList.BackColor = Color.White
            c_expSingleList.p_bTextEditable = True
            c_expSingleList.p_ExpEditType = EExpEditType.Wizard
            c_pnlSingle.Controls.Add(c_expSingleList)

            'create the multiple paragraph panel 
            c_SubMenuList = New WParas_MenuSpecification(store, env, odContext, uidTarget)
            c_SubMenuList.Dock = DockStyle.Fill
            ' The single editor starts disabled, and the spec loaded next decides whether
            ' ReviewEnablings turns it back on.
            EnableSingle(False)
            ' A spec of Nothing checks the None radio button.
            p_ListsSpec = mls
        End Sub

        ''' <summary>
        ''' Each get builds a new spec from the current controls, with the mode read from the radio
        ''' buttons.
        ''' </summary>
        Public Property p_ListsSpec() As CMenuListSpec
            Get
                Dim mls As New CMenuListSpec
                mls.p_MenuListSpecType = p_MenuListSpecType
                Select Case mls.p_MenuListSpecType
                    Case EMenuListSpecType.Multiple
                        mls.p_MenuListSpecType = EMenuListSpecType.Multiple
                        ' Sub-lists are copied in paragraph order as they stand, without being
                        ' validated.
                        For Each subMenu As CPara_MenuSpecification In c_SubMenuList.p_zParas
                            mls.AddSubList(subMenu.p_sMenuName, subMenu.p_termList)
                        Next
                    Case EMenuListSpecType.OneOnly
                        mls.p_MenuListSpecType = EMenuListSpecType.OneOnly
                        mls.p_termSingle = c_expSingleList.p_term
                    Case EMenuListSpecType.None
                        mls.p_MenuListSpecType = EMenuListSpecType.None
                        mls.p_termSingle = Nothing
                End Select
                Return mls
            End Get
            Set(ByVal mls As CMenuListSpec)
                'clear out old list first
                c_SubMenuList.ClearParagraphs()
                ' Both editors are cleared first, so loading a spec replaces the old content
                ' instead of adding to it.
                c_expSingleList.SetTermAndFormatWithoutRecalc(Nothing, "")
                If mls IsNot Nothing Then
                    Select Case mls.p_MenuListSpecType
                        Case EMenuListSpecType.Multiple
                            Dim bWasAdded As Boolean = False
                            For Each subListDef As CSubListDef In mls.p_zSubMenus
                                ' Sub-lists whose term fails CheckTerm are dropped without notice,
                                ' so a spec with three sub-lists where one gives the wrong element
                                ' type loads only two.
                                If CheckTerm(subListDef.m_termList) Then
                                    c_SubMenuList.AddParagraph(New CPara_MenuSpecification(Me.m_store, Me.m_env, Me.m_odContext, c_SubMenuList.GetNextWinNameId(), Me.m_uidTarget, subListDef.m_sName, subListDef.m_termList), Nothing)
                                    bWasAdded = True
                                End If
                            Next

                        Case EMenuListSpecType.OneOnly
                            ' A single term that fails CheckTerm leaves the editor empty, and this
                            ' call checks no radio button.
                            If Not CheckTerm(mls.p_termSingle) Then Exit Select
                            c_rbSingle.p_Checked = True

                            c_expSingleList.SetTermAndFormatWithoutRecalc(mls.p_termSingle, "")
                        Case EMenuListSpecType.None
                            c_rbNone.p_Checked = True
                        Case Else
                    End Select
                Else
                    c_rbNone.p_Checked = True
                End If
                ' Syncs the enabled state with the radio buttons, and in single mode the term
                ' loaded above stays because enabling does not clear it.
                ReviewEnablings()
            End Set
        End Property

        'check term to be retuning an Obj Collection of type m_uidTarget 
        Public Function CheckTerm(ByVal termCheck As CTerm) As Boolean
            ' True only when the term's return type, evaluated in the object context, is
            ' ObjCollection of m_uidTarget, and False when either the term or the context is
            ' missing.
            If termCheck IsNot Nothing And m_odContext IsNot Nothing Then
                Dim sb As String = ""
                Dim dt As CDataType = termCheck.GetReturnType(New CDataType(EDataType.Obj, m_odContext.p_id), sb)
                If dt IsNot Nothing Then
                    ' A term giving a collection of the target type passes, while one giving a
                    ' single object of that type fails.
                    If dt.m_dt = EDataType.ObjCollection AndAlso dt.p_uidElementType = m_uidTarget Then Return True
                End If
            End If
            Return False
        End Function

        Public ReadOnly Property p_MenuListSpecType() As UI_Ref.EMenuListSpecType
            Get
                ' None and single are checked in that order, and when neither is checked the mode
                ' falls through to Multiple.
                If c_rbNone.Checked Then Return EMenuListSpecType.None
                If c_rbSingle.Checked Then Return EMenuListSpecType.OneOnly
                Return EMenuListSpecType.Multiple

            End Get
        End Property


        Private Sub ReviewEnablings()
            If c_rbNone.Checked Then
                EnableSingle(False)
            ElseIf c_rbSingle.Checked Then
                EnableSingle(True)
            Else
                EnableSingle(False)
            End If
        End Sub


        Public Property p_FormatString() As String Implements UI_Format.IFormatEdit.p_FormatString
            Get
                Dim sb As String = ""
                ' p_FormatAsLink always returns No, so the "P" prefix is always written.
                If p_FormatAsLink = EFormatAsLink.No Then sb = "P"
                Dim ls As CMenuListSpec = p_ListsSpec
                If Not ls Is Nothing Then sb &= ls.p_sFormatString
                Return sb
            End Get
            Set(ByVal FormatString As String)
                Dim fmLink As EFormatAsLink = EFormatAsLink.No
                ' The parsed spec goes through the p_ListsSpec setter, so parsed terms that fail
                ' CheckTerm are dropped.
                p_ListsSpec = BrakeDownRefFormatString(m_store, m_env, FormatString, fmLink)
                p_FormatAsLink = fmLink
            End Set
        End Property

        ''' <summary>
        ''' The getter always reports No and the setter ignores its value.
        ''' </summary>
        Public Property p_FormatAsLink() As UI_General.EFormatAsLink
            Get
                Return EFormatAsLink.No
            End Get
            Set(ByVal value As UI_General.EFormatAsLink)
                'do nothing
            End Set
        End Property

        Private Sub EnableSingle(ByVal bEnable As Boolean)
            If bEnable Then
                c_pnlSingle.Enabled = True
                c_expSingleList.Enabled = True
            Else
                c_pnlSingle.Enabled = False
                'clear out formula 
                c_expSingleList.SetTermAndFormatWithoutRecalc(Nothing, "")
                c_expSingleList.Enabled = False
            End If
        End Sub

        ''' <summary>
        ''' Each radio click re-applies the enabling rules for the newly chosen mode.
        ''' </summary>
        Private Sub c_rbNone_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbNone.Click
            ReviewEnablings()
        End Sub

        Private Sub c_rbSingle_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbSingle.Click
            ReviewEnablings()
        End Sub

    End Class

End Namespace
