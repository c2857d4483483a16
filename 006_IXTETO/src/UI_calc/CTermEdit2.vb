' A one-line editor for a calculation term: a text box shows the term's syntax, and an "Edit"
' button opens a modal dialog for building the term. When the text box finishes an edit, its text
' is parsed with gMakeTermFromString against the context object definition. Validating and final
' edits are then raised again as EditFinsihed with the parsed term, and a final edit commits the
' term and raises calculation-invalidated. The stored m_term is the shared state: SetValue writes
' it and refreshes the text and its baseline. The validity, data-type and object-definition
' queries all resolve its return type against an Obj type built from the context's id. While the
' dialog is open, m_EditExpression is set and text-box edit events are ignored.
Option Strict Off
Option Explicit On
Imports IXTETO.general.modGeneral
Imports IXTETO.UI_General.modUI_General
Imports IXTETO.calc.modCalc
Imports IXTETO.UI_calc.modUICalc
Imports IXTETO.UI_Page

Namespace UI_calc
    Partial Friend Class CTermEdit2
        Inherits IXTETO.UI_Page.CMargined
        Implements UI_General.IMyControl

        ''' <summary>
        ''' OnNavigate raises this together with the private Event_Navigate1, so listeners on the
        ''' class and listeners through the interface each receive the same navigation args.
        ''' </summary>
        Friend Event Event_Navigate As UI_General.EventType_Navigate 'In general we will bubble it so that the page will resolve the navigation it self
        ''' <summary>
        ''' This is the interface-bound twin of Event_Navigate, and it is raised only from
        ''' OnNavigate.
        ''' </summary>
        Private Event Event_Navigate1 As UI_General.EventType_Navigate Implements UI_General.IEditable.Event_Navigate

        Public Event Event_PreferredHeightChanged As IXTETO.general.EventType_NoArgs Implements UI_General.IMyControl.Event_PreferredHeightChanged

        ''' <summary>
        ''' This is raised by OnCalcInvallidated_val, which returns whatever result the handlers
        ''' write into the event args.
        ''' </summary>
        Private Event Event_CalculationInvalidated1 As UI_General.EventType_CalculationInvalidated Implements UI_General.IEditable.Event_CalculationInvalidated

        Public Event Event_EditValueChanged As IXTETO.general.EventType_NoArgs Implements UI_General.IEditable.Event_EditValueChanged

        Private WithEvents m_btnExp As UI_Page.CFlatButton
        Public Event EditFinsihed(ByVal Sender As System.Object, ByVal e As UI_General.CEventArgs_EditFinished) Implements UI_General.IEditable.EditFinsihed
        Public Event EditStarted As IXTETO.general.EventType_NoArgs Implements UI_General.IEditable.EditStarted
        Event Event_QueryText(ByVal sender As Object, ByVal e As UI_General.CEventArgs_QueryText) Implements UI_General.IEditable.Event_QueryText

        ''' <summary>
        ''' The borderless box holds the term's syntax; its EditFinished, Event_Navigate and
        ''' TextChanged events drive the term, navigation and text-change paths.
        ''' </summary>
        Private WithEvents m_tbEdit As UI_General.CTextBox = New UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)
        ''' <summary>
        ''' This is written with the box text on validating and final edits and cleared when the
        ''' dialog supplies a term; this class only writes it.
        ''' </summary>
        Private m_sLastEditedSyntax As String = ""
        ''' <summary>
        ''' This is the baseline text, reset whenever the box is filled from a term; an edit-finish
        ''' whose text still equals it raises nothing at all.
        ''' </summary>
        Private m_sOldEditText As String = ""

        Public Property p_EditContext() As Object Implements UI_General.IEditable.p_EditContext
            Get
                Return m_context
            End Get
            Set(ByVal Value As Object)
                m_context = Value
            End Set
        End Property
        ''' <summary>
        ''' This selects the button's dialog: Wizard opens the list-expression wizard, and any other
        ''' value opens the expression editor, which needs a context.
        ''' </summary>
        Public Property p_ExpEditType() As EExpEditType
            Get
                Return m_ExpEditType
            End Get
            Set(ByVal Value As EExpEditType)
                m_ExpEditType = Value
            End Set
        End Property
        ''' <summary>
        ''' This is the raw box text, which can differ from m_term's syntax until a final edit or
        ''' SetValue runs.
        ''' </summary>
        Public ReadOnly Property p_sText() As String
            Get
                Return m_tbEdit.Text
            End Get
        End Property

        Public Sub ClearHost() Implements UI_General.IEditable.ClearHost
        End Sub

        ''' <summary>
        ''' This is raised for every change of the box text, including fills from SetValue, through
        ''' m_tbEdit_TextChanged.
        ''' </summary>
        Friend Event Event_TermTextChanged As IXTETO.general.EventType_NoArgs
        Public Overridable Sub OnTermTextChanged()
            RaiseEvent Event_TermTextChanged(Me, New System.EventArgs())
        End Sub

        ''' <summary>
        ''' Only the box is cleared; m_term and the baseline keep their values, so the next
        ''' edit-finish compares the new text against the old baseline.
        ''' </summary>
        Friend Sub ClearText()
            m_tbEdit.Text = ""
        End Sub

        ''' <summary>
        ''' Editable is the inverse of the text box's read-only flag.
        ''' </summary>
        Friend Property p_bTextEditable() As Boolean
            Get
                Return Not Me.m_tbEdit.p_ReadOnly
            End Get
            Set(ByVal bValue As Boolean)
                Me.m_tbEdit.p_ReadOnly = Not bValue
            End Set
        End Property

        Private m_ExpEditType As EExpEditType = EExpEditType.Exp

        ''' <summary>
        ''' Because the check compares references, handing in the same environment again leaves it
        ''' as it was.
        ''' </summary>
        Friend Sub SetEnv(ByVal env As calc.IEnv)
            If m_env Is env Then Return
            m_env = env
        End Sub

        ''' <summary>
        ''' This always reports OK and never assigns Changed.
        ''' </summary>
        Public Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As UI_Page.EChanged) As IXTETO.general.ETryOpenResult Implements UI_General.IMyControl.UpdateDesign_try
            'Ignore for now: Later we can decide if we want to give a more meaningful distinction for this purpose
            Return IXTETO.general.ETryOpenResult.OK
        End Function

        Public Overrides Property BackColor() As Color
            Get
                Return MyBase.BackColor
            End Get
            Set(ByVal value As Color)
                MyBase.BackColor = value
            End Set
        End Property
        ''' <summary>
        ''' On attachment the control copies the parent's Enabled state, and OnEnabledChanged then
        ''' recolours the box to match.
        ''' </summary>
        Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
            MyBase.OnParentChanged(e)
            If Not Me.Parent Is Nothing Then
                With Me.Parent
                    Me.Enabled = .Enabled
                End With
            End If
        End Sub

        ''' <summary>
        ''' A disabled control paints the box in the global disabled colours; when re-enabled, the
        ''' box takes this control's own fore and back colours.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
            MyBase.OnEnabledChanged(e)
            If Not [Enabled] Then
                Me.m_tbEdit.ForeColor = UI_General.global.g_colorDissabledForeground
                Me.m_tbEdit.BackColor = UI_General.global.g_colorDissabledBackground
            Else
                Me.m_tbEdit.ForeColor = ForeColor
                Me.m_tbEdit.BackColor = BackColor
            End If
        End Sub

        ''' <summary>
        ''' The default of any calculation type means p_IsTermValid accepts a term whose return type
        ''' can be cast to any calculation type.
        ''' </summary>
        Private m_dtRequired As calc.CDataType = New calc.CDataType(calc.EDataType.AnyCalcType)
        Public Property p_dtRequired() As calc.CDataType
            Get
                Return m_dtRequired
            End Get
            Set(ByVal Value As calc.CDataType)
                m_dtRequired = Value
                ' If the current term fails the new requirement, SetValue(Nothing) clears both the
                ' term and the text. This also happens when no context definition is set, because
                ' p_IsTermValid is then false.
                If Not p_IsTermValid Then
                    Call SetTermAndFormatWithoutRecalc(Nothing)
                End If
            End Set
        End Property

        ''' <summary>
        ''' The result is true only when term, required type and context all exist, GetReturnType
        ''' resolves without an error text, and that type can be cast to the required one; every
        ''' other case yields False.
        ''' </summary>
        Public ReadOnly Property p_IsTermValid() As Boolean
            Get
                Dim bOK As Boolean = False
                ' VB's And evaluates all three tests, but none of them dereferences anything, so a
                ' Nothing in any of them just leaves bOK False.
                If Not m_term Is Nothing And Not m_dtRequired Is Nothing And Not m_odContext Is Nothing Then
                    Dim dtcContext As New calc.CDataType(calc.EDataType.Obj, m_odContext.p_id)
                    Dim sError As String = ""
                    Dim dtT1 As calc.CDataType = m_term.GetReturnType(dtcContext, sError)
                    If Not dtT1 Is Nothing And sError = "" Then
                        bOK = dtT1.CanBeCastToAnyOf(Me.m_dtRequired)
                    End If
                End If
                Return bOK
            End Get
        End Property

        Protected Overrides Sub OnBackColorChanged(ByVal e As System.EventArgs)
            MyBase.OnBackColorChanged(e)
        End Sub

        ''' <summary>
        ''' Formats are not used here: the getter always returns an empty string and the setter
        ''' ignores its value.
        ''' </summary>
        Public Property p_sTypedFormat() As String Implements UI_General.IMyControl.p_sTypedFormat
            Get
                Return ""
            End Get
            Set(ByVal value As String)

            End Set
        End Property

        ''' <summary>
        ''' The repository is stored first, so the overridable hook already sees it when it runs.
        ''' </summary>
        Public Sub SetCmdManamgerReposotory(ByVal cmr As UI_Commands.CCmdManager_Repository) Implements UI_General.ICmdRepositor.SetCmdManamgerReposotory
            Me.m_CmdManagerRepository = cmr
            Me.Event_CmdManamgerReposotoryChanged()
        End Sub
        Public Overridable Sub Event_CmdManamgerReposotoryChanged()
        End Sub

        Public ReadOnly Property p_bIsOkToUpdate() As Boolean Implements UI_General.IMyControl.p_bIsOkToUpdate
            Get
                Return True
            End Get
        End Property


        Public ReadOnly Property p_sCheckStateText() As String Implements UI_General.IMyControl.p_sCheckStateText
            Get
                Return m_tbEdit.Text
            End Get
        End Property

        Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As IXTETO.general.EOffset) Implements IXTETO.general.IRender.Rennder
            MyBase.Rennder(g, offset)
            gStop()
        End Sub

        Protected Overridable Sub OnEditFinished(ByVal e As UI_General.CEventArgs_EditFinished)
            RaiseEvent EditFinsihed(Me, e)
        End Sub

        ''' <summary>
        ''' The "Focus" act focuses this control and returns an empty acknowledgement; every other
        ''' act id is handled by the base class.
        ''' </summary>
        Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
            Dim sAckResult As String = ""
            Select Case idAct
                Case "Focus"
                    Call IXTETO.general.modGeneral.FocusOn(Me)

                Case Else
                    sAckResult = MyBase.DoAct(idAct, arg, bufferAck)

            End Select

            Return sAckResult
        End Function


        ''' <summary>
        ''' Child names are built by suffixing, so "Page.Term" gives "Page.Term.m_tbEdit" and
        ''' "Page.Term.m_btnExp".
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String) Implements UI_General.IWinName.SetWinName
            MyBase.SetWinName(sWinName)
            Me.m_tbEdit.SetWinName(sWinName & ".m_tbEdit")
            Me.m_btnExp.SetWinName(sWinName & ".m_btnExp")
        End Sub

        Public Overrides Sub ClearWinName() Implements UI_General.IWinName.ClearWinName
            MyBase.ClearWinName()
            Me.m_tbEdit.ClearWinName()
            Me.m_btnExp.ClearWinName()
        End Sub

        ''' <summary>
        ''' The context type is Obj carrying the context definition's id, or id 0 when there is no
        ''' context. Unlike p_IsTermValid, the parse and type queries therefore still run without a
        ''' context.
        ''' </summary>
        Private ReadOnly Property p_dtcContext() As calc.CDataType
            Get
                Dim uidContext As Int64 = 0
                If Not p_odContext Is Nothing Then
                    uidContext = p_odContext.p_id
                End If

                Return New calc.CDataType(calc.EDataType.Obj, uidContext)
            End Get

        End Property

        ''' <summary>
        ''' When the return type has any of the Obj, List or Variant flags, the definition of its
        ''' element type is fetched from m_env as a non-ghost. A missing term, an unresolved type or
        ''' any other type gives Nothing.
        ''' </summary>
        Friend ReadOnly Property p_RefObjDef() As calc.IObjDef
            Get
                Dim od As calc.IObjDef = Nothing

                If Not m_term Is Nothing Then
                    Dim sError As String = ""
                    Dim dt As calc.CDataType = m_term.GetReturnType(p_dtcContext, sError)
                    If Not dt Is Nothing And sError = "" Then
                        If (dt.m_dt And (calc.EDataType.Obj Or calc.EDataType.List Or calc.EDataType.Variant)) <> 0 Then
                            od = Me.m_env.GetObjDef(dt.p_uidElementType, calc.EGhost.No)
                        End If
                    End If
                End If
                Return od
            End Get
        End Property

        ''' <summary>
        ''' This never returns Nothing: an error text becomes a data type built from that text, and
        ''' a missing term or unresolved type becomes "Syntax Error.".
        ''' </summary>
        Friend Function MakeDataType() As calc.CDataType
            Dim dt As calc.CDataType = Nothing

            If Not m_term Is Nothing Then
                Dim sError As String = ""
                dt = m_term.GetReturnType(p_dtcContext, sError)
                If sError <> "" Then
                    dt = New calc.CDataType(sError)
                End If
            End If
            If dt Is Nothing Then
                dt = New calc.CDataType("Syntax Error.")
            End If
            Return dt
        End Function

        ''' <summary>
        ''' This gives the raw EDataType flags of the term's return type, or none when there is no
        ''' term or resolution fails.
        ''' </summary>
        Friend ReadOnly Property p_DataType() As calc.EDataType
            Get
                Dim uDT As calc.EDataType = calc.EDataType.none 'Not valid Data type
                If Not m_term Is Nothing Then
                    Dim sError As String = ""
                    Dim dt As calc.CDataType = m_term.GetReturnType(p_dtcContext, sError)
                    If Not dt Is Nothing And sError = "" Then
                        uDT = dt.m_dt
                    End If
                End If
                Return uDT
            End Get
        End Property

        Public ReadOnly Property p_controlFocusTarget() As Windows.Forms.Control
            Get
                Return Me.m_tbEdit
            End Get
        End Property

        Public Sub Test_Validate(ByVal ua As calc.CUpdateArgs)
        End Sub

        ''' <summary>
        ''' Assigning here refreshes nothing; the next parse, validity check or dialog simply uses
        ''' the new definition.
        ''' </summary>
        Friend Property p_odContext() As calc.IObjDef
            Get
                Return m_odContext
            End Get
            Set(ByVal Value As calc.IObjDef)
                m_odContext = Value
            End Set
        End Property

        ''' <summary>
        ''' The button is created and added first and then the text box; White background and zero
        ''' margins define the initial layout that Reformat computes from.
        ''' </summary>
        Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal Env As IXTETO.calc.IEnv, ByVal odContext As calc.IObjDef, ByVal bs As System.Windows.Forms.BorderStyle)
            MyBase.New()
            Me.m_store = store
            Me.m_env = Env
            Me.m_odContext = odContext
            Me.p_bPaintBackground = True
            Me.m_btnExp = New IXTETO.UI_Page.CFlatButton("Edit", Me.Font, IXTETO.GenericUI.Global.k_colorWaspArange, 10, "Edit the expression", 0)
            Me.m_btnExp.p_bDim = False
            Me.m_btnExp.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            Me.m_btnExp.p_bTakesFocus = True
            Me.Controls.Add(Me.m_btnExp)
            Me.m_btnExp.Invalidate()
            ' Auto-sizing the button here gives Reformat and p_iPreferredHeight a real button
            ' width and height to work with.
            Me.m_btnExp.ReformatToAutoSize()


            m_tbEdit.p_BorderStyle = System.Windows.Forms.BorderStyle.None
            Controls.Add(m_tbEdit)
            Me.BackColor = Color.White
            Me.SetAllMargins(0)
        End Sub

        Public ReadOnly Property p_term() As calc.CTerm
            Get
                Return m_term
            End Get
        End Property

        ''' <summary>
        ''' The format argument is ignored. Only SetValue runs, so no calculation-invalidated event
        ''' is raised; the callers raise it themselves through OnCalcInvallidated_val.
        ''' </summary>
        Friend Sub SetTermAndFormatWithoutRecalc(ByVal term As calc.CTerm, Optional ByVal sFormat As String = "")
            SetValue(term)
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
            MyBase.OnGotFocus(e)
            ' Focus that lands on the container is passed on to the text box, so typing goes
            ' straight into the expression.
            Call IXTETO.general.modGeneral.FocusOn(m_tbEdit)
        End Sub
        ''' <summary>
        ''' As an example, with p_HGap 200 and a 40-wide button, the box gets width 156 and the
        ''' button sits at p_RightEdge - 44. With p_VGap 30 and a box height of 21, the box top is
        ''' p_TopEdge + Int(4.5), which is p_TopEdge + 4.
        ''' </summary>
        Friend Overrides Sub Reformat()
            MyBase.Reformat()
            Dim iButtonGap As Integer = 4
            Me.m_tbEdit.Height = m_tbEdit.p_iPreferredHeight
            Me.m_tbEdit.Left = p_LeftEdge
            Me.m_tbEdit.Top = p_TopEdge + Int((p_VGap - Me.m_tbEdit.Height) / 2)
            Me.m_tbEdit.Width = p_HGap - (Me.m_btnExp.Width + iButtonGap)
            Me.m_btnExp.Left = p_RightEdge - (Me.m_btnExp.Width + 4) 'Absolute left is necessary as button is just a child with a position and is not layed out on the screen as a js row with fancy placement properties
            Me.m_btnExp.Top = p_TopEdge + Int((p_VGap - Me.m_btnExp.Height) / 2)
        End Sub

        Private Sub m_tbEdit_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        End Sub

        Private Sub m_tbEdit_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        End Sub

        ''' <summary>
        ''' Layout is recomputed before the base raises SizeChanged, so handlers already see the
        ''' children in their new positions.
        ''' </summary>
        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            Reformat()
            MyBase.OnSizeChanged(e)
        End Sub


        ''' <summary>
        ''' Unlike SetTextBoxTextFromTerm, this leaves the edit baseline unchanged.
        ''' </summary>
        Private Sub RelaodTextFromTerm()
            If m_term Is Nothing Then
                m_tbEdit.Text = ""
            Else
                m_tbEdit.Text = m_term.p_syntax
            End If
        End Sub

        ''' <summary>
        ''' The text is parsed with the same arguments as the edit-finish handler, and m_term is
        ''' left untouched. A parse error text or a Nothing term yields Nothing, so an invalid
        ''' expression and an unparsable one look the same to the caller.
        ''' </summary>
        Public Function GetTermAsCurrentlyDisplayed() As calc.CTerm
            Dim sError As String = ""
            Dim term As calc.CTerm = gMakeTermFromString(m_env, m_tbEdit.Text, p_dtcContext, IXTETO.Parser.ESyntaxType.Mathematical, sError, Nothing, New calc.CDataType(calc.EDataType.Simple), p_dtcContext.p_uidElementType)
            If Not term Is Nothing And sError = "" Then
                Return term
            End If
            Return Nothing
        End Function

        Private Sub m_tbEdit_EditFinished(ByVal sender As Object, ByVal e As UI_General.CEventArgs_EditFinished) Handles m_tbEdit.EditFinished
            ' While the button's dialog is open, text-box finish events are dropped so they cannot
            ' compete with the dialog's result.
            If Not m_EditExpression Is Nothing Then Return
            If m_tbEdit.Text = m_sOldEditText Then
                'Do Nothing
            ElseIf e.m_Finality = UI_General.EFinality.Validating Then
                'Here we will Acknowledge if we want: there is a chance that the government of this 
                'term will be shifted to the environment and object element on which we could issue
                'Test_Validate
                'For now we will simply OK everything and let Finalization catch the mistakes
                Dim sError As String = ""
                ' A validating edit records the text and parses it; a Nothing term with no error
                ' text is reported as "Syntax Error".
                m_sLastEditedSyntax = m_tbEdit.Text
                Dim term As calc.CTerm = gMakeTermFromString(m_env, m_tbEdit.Text, p_dtcContext, IXTETO.Parser.ESyntaxType.Mathematical, sError, Nothing, New calc.CDataType(calc.EDataType.Simple), p_dtcContext.p_uidElementType)
                If sError = "" And term Is Nothing Then
                    sError = "Syntax Error"
                End If
                If sError <> "" Then
                    ' A parse error still sets m_bOK to True but carries its text in m_sError, so
                    ' listeners decide whether to reject it. Without an error, the m_bOK from the
                    ' text box stands.
                    e.m_bOK = True 'ACCEPTS the ERROR
                    e.m_sError = sError
                End If

                If e.m_bOK Then
                    ' Listeners see the parsed term as the proposed value, and the text box's own
                    ' proposal is restored afterwards, so the sender gets its args back unchanged.
                    Dim oSavedId As Object = e.m_valueProposed
                    e.m_valueProposed = term
                    OnEditFinished(e)
                    e.m_valueProposed = oSavedId
                End If
            ElseIf e.m_Finality = UI_General.EFinality.Final Then
                m_sLastEditedSyntax = m_tbEdit.Text

                ' A final edit passes an empty error string and ignores errors, storing whatever
                ' the parser returns, possibly Nothing. SetValue then rewrites the text from the
                ' term and resets the baseline, and invalidation is raised before listeners hear
                ' EditFinished.
                SetTermAndFormatWithoutRecalc(gMakeTermFromString(m_env, m_tbEdit.Text, p_dtcContext, IXTETO.Parser.ESyntaxType.Mathematical, "", Nothing, New calc.CDataType(calc.EDataType.Simple), p_dtcContext.p_uidElementType))
                Call OnCalcInvallidated_val()
                OnEditFinished(e)
            Else 'We do not want to lose the edit finished event just because no patterns are currently associated with it
                'it might be that a text box needs to get done with editing very prematurely and we are kicking it out
                'This means that previously in our user interface we had an event that we would not event fire
                OnEditFinished(e)
            End If
        End Sub

        ''' <summary>
        ''' The handlers write m_eor into the args; with no handler attached, the result is whatever
        ''' a fresh CEventArgs_val holds.
        ''' </summary>
        Protected Function OnCalcInvallidated_val() As IXTETO.general.EOpenResult
            Dim eventArgs As New IXTETO.general.CEventArgs_val
            RaiseEvent Event_CalculationInvalidated1(Me, eventArgs)
            Return eventArgs.m_eor
        End Function


        Private Sub m_tbEdit_Event_Navigate(ByVal sender As Object, ByVal e As UI_General.CEventArgs_Navigate) Handles m_tbEdit.Event_Navigate
            ' The source is stamped as the edit control before the args bubble up through both
            ' navigate events.
            e.m_NavSource = UI_General.ENavSource.EditControl
            OnNavigate(e)
        End Sub

        Public Sub OnNavigate(ByVal e As UI_General.CEventArgs_Navigate)
            RaiseEvent Event_Navigate(Me, e)
            RaiseEvent Event_Navigate1(Me, e)
        End Sub

        Public ReadOnly Property p_control() As System.Windows.Forms.Control Implements IXTETO.general.IControl.p_control
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' This control never offers resizing; its height comes from p_iPreferredHeight.
        ''' </summary>
        Public ReadOnly Property p_bIsResizeAvailable() As Boolean Implements UI_General.IHeightControled.p_bIsResizeAvailable
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property p_iPreferredHeight() As Integer Implements UI_General.IMyControl.p_iPreferredHeight
            Get
                ' The height is the taller of box and button plus the vertical overhead, so a box
                ' of 18, a button of 22 and an overhead of 4 give 26.
                Dim ih As Integer = Me.m_tbEdit.p_iPreferredHeight
                If ih < Me.m_btnExp.Height Then
                    ih = Me.m_btnExp.Height
                End If
                Return ih + p_VOverhead
            End Get
        End Property

        Private ReadOnly Property p_dtcRequired() As calc.CDataType
            Get
                Return m_dtRequired
            End Get
        End Property

        ''' <summary>
        ''' When unset, p_odThis falls back to the context definition; the expression dialog
        ''' receives its id.
        ''' </summary>
        Private m_odThis As calc.IObjDef = Nothing
        Public Property p_odThis() As calc.IObjDef
            Get
                If m_odThis Is Nothing Then
                    Return m_odContext
                Else
                    Return m_odThis
                End If
            End Get
            Set(ByVal Value As calc.IObjDef)
                m_odThis = Value
            End Set
        End Property

        Private Sub m_btnExp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnExp.Click
            ' The wizard opens even without a context definition, while the expression editor
            ' requires one and the click otherwise does nothing.
            If Me.m_ExpEditType = EExpEditType.Wizard Then
                Me.m_EditExpression = New WGenericDlg_Wizard_ListExp(Me.m_store, Me.m_env, Me.p_odContext, WGenericDlg_Wizard_ListExp.EWithSummary.No, Me.m_term)
                If Not Me.m_dtRequired Is Nothing Then
                    Me.m_EditExpression.SetRequiredReturnType(Me.m_dtRequired)
                End If
            ElseIf Me.p_odContext Is Nothing Then
                Exit Sub
            Else
                Me.m_EditExpression = New WGenericDlg_EditExpression(Me.m_store, Me.m_env, "TermEdit", Me.m_term, Me.p_odContext, Me.p_odThis.p_id, Me.p_dtcRequired, "", EForceSymbolic.No)
            End If

            ' The dialog is modal, and m_EditExpression stays set for its whole lifetime, which
            ' blocks the text-box edit handling above.
            Me.m_EditExpression.ShowDialog(Me)

            If Me.m_EditExpression.p_Result = UI_General.EGenericDlgResult.OK Then
                Me.m_sLastEditedSyntax = ""
                Dim term As calc.CTerm = Me.m_EditExpression.GetTerm

                ' The dialog's term is first offered as Validating. If listeners leave m_bOK True,
                ' it is committed, invalidation is raised and the same args are re-sent as Final;
                ' otherwise the error is shown and the args are re-sent as Abort.
                Dim eventArgs As New UI_General.CEventArgs_EditFinished(UI_General.EFinality.Validating, term)
                OnEditFinished(eventArgs)
                If eventArgs.m_bOK Then
                    Me.SetTermAndFormatWithoutRecalc(term)
                    Me.OnCalcInvallidated_val()
                    eventArgs.m_Finality = UI_General.EFinality.Final
                Else
                    Call UI_General.modUI_General.MyMsgBox(eventArgs.m_sError, MsgBoxStyle.OkOnly, "Error", Nothing)
                    eventArgs.m_Finality = UI_General.EFinality.Abort
                End If
                OnEditFinished(eventArgs)
            End If
            ' The dialog is disposed and the field cleared on every result, so text-box edit
            ' handling resumes afterwards.
            Me.m_EditExpression.Dispose_()

            Me.m_EditExpression = Nothing
        End Sub

        Public Sub Test_Validate1(ByVal ua As calc.CUpdateArgs) Implements IXTETO.general.IUpdateBubbleConsumer.Test_Validate

        End Sub

        ''' <summary>
        ''' This always reports OK, and subclasses may override it.
        ''' </summary>
        Public Overridable Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs) As general.ETryOpenResult Implements IXTETO.general.IUpdateBubbleConsumer.Update_try
            Return IXTETO.general.ETryOpenResult.OK
        End Function

        Public Overloads Property p_BorderStyle() As System.Windows.Forms.BorderStyle Implements UI_General.IEditable.p_BorderStyle
            Get

                Return MyBase.p_BorderStyle
            End Get
            Set(ByVal Value As System.Windows.Forms.BorderStyle)

                MyBase.p_BorderStyle = Value

            End Set
        End Property


        ''' <summary>
        ''' The interface sees the same focus target as the public property: the text box.
        ''' </summary>
        Private ReadOnly Property p_controlFocusTarget1() As System.Windows.Forms.Control Implements UI_General.IEditable.p_controlFocusTarget
            Get
                Return Me.m_tbEdit
            End Get
        End Property
        ''' <summary>
        ''' The field is always reported as single-line.
        ''' </summary>
        Public ReadOnly Property p_FieldSize() As general.EFormatterSize Implements UI_General.IEditable.p_FieldSize
            Get
                Return IXTETO.general.EFormatterSize.SingleLine
            End Get
        End Property


        Private m_ProtectedTerm As calc.CTerm
        ''' <summary>
        ''' Only the term reference is kept. ReinstateProtectedValue restores it through SetValue,
        ''' refreshing text and baseline, and reinstating before any protect clears the editor.
        ''' </summary>
        Public Sub ProtectCurrentValue() Implements UI_General.IEditable.ProtectCurrentValue
            Me.m_ProtectedTerm = Me.m_term
        End Sub
        Private Sub SetTextBoxText(ByVal sText As String)
            ' Text and baseline are set together, so an edit-finish with no typing in between
            ' raises nothing.
            Me.m_tbEdit.Text = sText
            Me.m_sOldEditText = sText
        End Sub
        Private Sub SetTextBoxTextFromTerm()
            If m_term Is Nothing Then
                SetTextBoxText("")
            Else
                SetTextBoxText(m_term.p_syntax)
            End If
        End Sub

        Public Sub ReinstateProtectedValue() Implements UI_General.IEditable.ReinstateProtectedValue
            Me.SetValue(Me.m_ProtectedTerm)
        End Sub

        ''' <summary>
        ''' Only the Programatic flag is forwarded to the text box; all other flags are ignored.
        ''' </summary>
        Public Sub SetFlags(ByVal MyControlFlags As IXTETO.UI_General.EMyControlFlags, ByVal bState As Boolean) Implements UI_General.IEditable.SetFlags
            Select Case MyControlFlags
                Case IXTETO.UI_General.EMyControlFlags.Programatic
                    Me.m_tbEdit.SetFlags(MyControlFlags, bState)
            End Select
        End Sub

        ''' <summary>
        ''' This returns the stored term, not a parse of the current text; use
        ''' GetTermAsCurrentlyDisplayed for that.
        ''' </summary>
        Public Overloads ReadOnly Property p_Value() As Object Implements UI_General.IMyControl.p_Value
            Get
                Return m_term
            End Get
        End Property
        Public Overloads Sub SetValue(ByVal value As Object) Implements UI_General.IValued.SetValue
            ' A value that is neither Nothing nor a CTerm makes CType throw InvalidCastException
            ' before the text is touched.
            Me.m_term = CType(value, calc.CTerm)
            SetTextBoxTextFromTerm()
        End Sub


        Public Overloads Property p_font() As System.Drawing.Font Implements UI_General.IMyControl.p_Font
            Get

                Return Me.Font

            End Get
            Set(ByVal Value As System.Drawing.Font)

                Me.Font = Value

            End Set
        End Property

        Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
            MyBase.OnFontChanged(e)
            ' The children take the new font, and the button is auto-sized again to fit its
            ' caption.
            Me.m_tbEdit.Font = Me.Font
            Me.m_btnExp.Font = Me.Font
            Me.m_btnExp.ReformatToAutoSize()
        End Sub
        Private Sub m_tbEdit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_tbEdit.TextChanged
            ' Every text change, typed or set from code, is re-raised as Event_TermTextChanged.
            Me.OnTermTextChanged()
        End Sub

    End Class
End Namespace
