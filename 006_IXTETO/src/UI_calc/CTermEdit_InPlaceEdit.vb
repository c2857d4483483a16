' Provides a single-line, in-place editor for a calculation term: a borderless text box for typing
' the term's syntax plus a button that opens a modal expression dialog. Typed text reaches
' m_tbEdit_EditFinished, which parses it in the context object's type; on the Validating stage it
' offers the parsed term to EditFinsihed listeners, and on the Final stage it stores the term and
' raises Event_CalculationInvalidated. The dialog path runs its own Validating-then-Final or Abort
' sequence, and the text box is ignored while the dialog is open. The current term (m_term) is the
' shared state. SetValue replaces it and rewrites the text, recording that text in m_sOldEditText
' so the same text is not re-sent as an edit.
#Region " Imports "

Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.Parser

#End Region

Namespace UI_calc

    ''' <summary>
    ''' Composite control on a CMargined base that hosts the text box and the expression button.
    ''' Hosts set and read its value through IMyControl and listen to its edit, invalidation and
    ''' navigation events.
    ''' </summary>
    Friend Class CTermEdit_InPlaceEdit
        Inherits CMargined
        Implements IMyControl
        Implements IEditable
        Implements IUpdateBubbleConsumer

#Region " unused Events "

        ''' <summary>
        ''' OnNavigate raises both Event_Navigate and Event_Navigate1 with the same argument object,
        ''' so listeners on the class and listeners on IEditable both receive each navigation.
        ''' </summary>
        Friend Event Event_Navigate As EventType_Navigate
        Public Event Event_PreferredHeightChanged As EventType_NoArgs Implements IMyControl.Event_PreferredHeightChanged
        ''' <summary>
        ''' Raised through OnEditFinished once for each edit stage. In the dialog path, the code
        ''' reads m_bOK and m_sError back after the Validating stage, so listeners can reject a
        ''' proposed term.
        ''' </summary>
        Public Event EditFinsihed As EventType_EditFinished Implements IMyControl.EditFinsihed
        Public Event EditStarted As EventType_NoArgs Implements IMyControl.EditStarted
        ''' <summary>
        ''' Raised only by OnCalcInvallidated_val, after a new term has been committed from the text
        ''' box or the dialog.
        ''' </summary>
        Private Event Event_CalculationInvalidated1 As EventType_CalculationInvalidated Implements IEditable.Event_CalculationInvalidated
        Public Event Event_EditValueChanged As EventType_NoArgs Implements IMyControl.Event_EditValueChanged
        Private Event Event_Navigate1 As EventType_Navigate Implements IEditable.Event_Navigate
        Public Event Event_QueryText As EventType_QueryText Implements IMyControl.Event_QueryText

#End Region

#Region "Variables"

#Region " Variables: Controls and Components "

        Private WithEvents m_btnExp As New CBtn_Expression
        Private WithEvents m_tbEdit As New CTextBox(BorderStyle.None)

#End Region

#Region " Variables: Data and Variables "

        Private m_term As CTerm
        Private m_store As Store.CStore
        Private m_env As IEnv
        ''' <summary>
        ''' Object definition the term is evaluated against. Its p_id becomes the element type of
        ''' the Obj data type that is used for parsing and for return-type checks.
        ''' </summary>
        Private m_odContext As IObjDef 'Equivalent to 'm_garContainer' In OutlineCtrl.
        ''' <summary>
        ''' Written on each edit, and cleared after a dialog OK.
        ''' </summary>
        Private m_sLastEditedSyntax As String = "" ' To avoid reloading textbox with same syntax. '
        ''' <summary>
        ''' Holds the text last written by SetTextBoxText. An edit that finishes with this same text
        ''' is ignored at every stage.
        ''' </summary>
        Private m_sOldEditText As String = "" ' To avoid bubbling events anytime the text hasn't changed. '
        ''' <summary>
        ''' Remembers the back colour chosen by callers. Disabling writes MyBase.BackColor directly,
        ''' so this value is what re-enabling restores.
        ''' </summary>
        Private m_colorBack As Drawing.Color = Color.Empty
        ''' <summary>
        ''' Required result type for the term. It starts as AnyCalcType and is also passed to the
        ''' expression dialog.
        ''' </summary>
        Private m_dtRequired As New CDataType(EDataType.AnyCalcType)
        Private m_context As Object
        Private m_EditExpression As WGenericDlg_EditExpression
        Private m_CmdManagerRepository As UI_Commands.CCmdManager_Repository
        ''' <summary>
        ''' Snapshot of the term reference taken by ProtectCurrentValue and restored by
        ''' ReinstateProtectedValue.
        ''' </summary>
        Private m_ProtectedTerm As CTerm

#End Region

#End Region

#Region " IMyControl: Properties "

        Public Property p_EditContext() As Object Implements IXTETO.UI_General.IMyControl.p_EditContext
            Get
                Return m_context
            End Get
            Set(ByVal Value As Object)
                m_context = Value
            End Set
        End Property


#End Region

#Region " IMyControl: Methods "

        Public Sub ClearHost() Implements IXTETO.UI_General.IMyControl.ClearHost
            ' Purpose:  Used to clear control's references to other controls and objects. '
        End Sub

#End Region

#Region " IMyControl: Helper Properties and Subroutines "

        Public Overrides Property BackColor() As Color
            Get
                Return MyBase.BackColor
            End Get
            Set(ByVal Value As Color)
                ' Recorded before the base call, so a colour set while disabled is still the one
                ' restored on re-enable.
                m_colorBack = Value
                MyBase.BackColor = Value
            End Set
        End Property
        Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
            MyBase.OnParentChanged(e)
            ' A newly parented control takes on the parent's enabled state, which triggers
            ' OnEnabledChanged.
            If Not Parent Is Nothing Then Enabled = Parent.Enabled
        End Sub
        Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
            MyBase.OnEnabledChanged(e)
            ' When disabled, the text box turns light grey and the control uses the system Control
            ' colour. Re-enabling goes through the BackColor property, which re-applies
            ' m_colorBack and, via OnBackColorChanged, clears the children's own colours.
            If Enabled = False Then
                m_tbEdit.BackColor = Color.LightGray
                MyBase.BackColor = Color.FromKnownColor(KnownColor.Control)
            Else
                m_tbEdit.ForeColor = Color.Black
                BackColor = m_colorBack
                m_tbEdit.BackColor = Drawing.Color.Empty
            End If
        End Sub

        Public Property p_dtRequired() As CDataType
            Get
                Return m_dtRequired
            End Get
            Set(ByVal Value As CDataType)
                m_dtRequired = Value
                ' Changing the required type clears the term and its text when the current term no
                ' longer fits. This also happens when there is no term or no context, because
                ' p_IsTermValid is then False.
                If Not p_IsTermValid Then SetTermAndFormatWithoutRecalc(Nothing)
            End Set
        End Property

        ''' <summary>
        ''' True only when a term, a required type and a context are all present, the term's return
        ''' type in that context is computed with no error, and that type can be cast to one of the
        ''' required types. In every other case it is False.
        ''' </summary>
        Public ReadOnly Property p_IsTermValid() As Boolean
            Get
                p_IsTermValid = False
                If m_term IsNot Nothing And m_dtRequired IsNot Nothing And m_odContext IsNot Nothing Then
                    Dim sError As String = ""
                    ' Builds the same Obj-typed context that p_dtcContext builds, reading
                    ' m_odContext directly; the check above already guarantees it is not Nothing.
                    Dim dt As CDataType = m_term.GetReturnType(New CDataType(EDataType.Obj, m_odContext.p_id), sError)
                    If (dt IsNot Nothing) And sError = "" Then p_IsTermValid = dt.CanBeCastToAnyOf(m_dtRequired)
                End If
            End Get
        End Property


        Protected Overrides Sub OnBackColorChanged(ByVal e As System.EventArgs)
            MyBase.OnBackColorChanged(e)
            m_tbEdit.BackColor = Drawing.Color.Empty
            m_btnExp.BackColor = Drawing.Color.Empty
        End Sub

        Public Property p_sTypedFormat() As String Implements UI_General.IMyControl.p_sTypedFormat
            ' Purpose:  Used in the case of string formats. '
            ' Being the type of string we can have more than one, an object and string colour of object '
            ' are an example of this type. '
            ' Could also be used for a units formats to default to a chosen unit. '
            Get
                ' Always empty. The setter does not store the value.
                Return ""
            End Get
            Set(ByVal Value As String)
                ' Purpose:  Used in the case of string formats. '
                ' Being the type of string we can have more than one, an object and string colour of object '
                ' are an example of this type. '
            End Set
        End Property

        Public Sub SetCmdManamgerReposotory(ByVal cmr As UI_Commands.CCmdManager_Repository) Implements UI_General.IMyControl.SetCmdManamgerReposotory
            m_CmdManagerRepository = cmr
            ' Overridable hook that lets subclasses react once the repository reference has been
            ' stored.
            Event_CmdManamgerReposotoryChanged()
        End Sub
        Public Overridable Sub Event_CmdManamgerReposotoryChanged()
        End Sub

        Public ReadOnly Property p_bIsOkToUpdate() As Boolean Implements IXTETO.UI_General.IMyControl.p_bIsOkToUpdate
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property p_sCheckStateText() As String Implements IMyControl.p_sCheckStateText
            ' Purpose: Return an text to identify the state of the control. '
            ' This will be used to check it has not been updated by the command or an undo or redo. '
            Get
                ' The raw text box text serves as the state token that hosts compare after a
                ' command, undo or redo.
                Return m_tbEdit.Text
            End Get
        End Property

        Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As EOffset)
            MyBase.Rennder(g, offset)
            gStop()
        End Sub

        Protected Overridable Sub OnEditFinished(ByVal e As CEventArgs_EditFinished)
            RaiseEvent EditFinsihed(Me, e)
        End Sub

        ''' <summary>
        ''' Test-script entry point. "Focus" moves focus to this control and returns an empty
        ''' string; every other action id is passed to the base class.
        ''' </summary>
        Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
            DoAct = ""
            Select Case idAct
                Case "Focus"
                    FocusOn(Me)
                Case Else : DoAct = MyBase.DoAct(idAct, arg, bufferAck)
            End Select
        End Function

        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            ' Each child gets a name derived from this control's name plus a fixed suffix, so
            ' scripts can address the text box and the button separately.
            m_tbEdit.SetWinName(sWinName & ".m_tbEdit")
            m_btnExp.SetWinName(sWinName & ".m_btnExp")
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            m_tbEdit.ClearWinName()
            m_btnExp.ClearWinName()
        End Sub

#End Region

#Region " Context for this Datatype "

        Private ReadOnly Property p_dtcContext() As CDataType
            Get
                ' With no context object the id falls back to 0, so the result is always a
                ' non-null Obj type.
                Dim Context As Int64 = 0
                If p_odContext IsNot Nothing Then Context = p_odContext.p_id
                Return New CDataType(EDataType.Obj, Context)
            End Get
        End Property

#End Region

#Region " Realitive to Return Type "

        Friend ReadOnly Property p_RefObjDef() As IObjDef
            Get
                p_RefObjDef = Nothing
                If m_term IsNot Nothing Then
                    Dim sError As String = ""
                    Dim dt As CDataType = m_term.GetReturnType(p_dtcContext, sError)
                    If (dt IsNot Nothing) And sError = "" Then
                        ' A bit test on the return type's flags. Only Obj or ObjCollection results
                        ' resolve to an object definition, looked up from the element type id; any
                        ' other result, or an error, gives Nothing.
                        If (dt.m_dt And (EDataType.Obj Or EDataType.ObjCollection)) <> 0 Then
                            p_RefObjDef = m_env.GetObjDef(CType(dt.p_uidElementType, Int64), EGhost.No)
                        End If
                    End If
                End If
            End Get
        End Property

        Friend Function MakeDataType() As CDataType
            MakeDataType = Nothing
            If m_term IsNot Nothing Then
                Dim sError As String = ""
                MakeDataType = m_term.GetReturnType(p_dtcContext, sError)
                ' An error from GetReturnType is wrapped as a data type built from the message
                ' text, so callers always get an object rather than Nothing.
                If sError <> "" Then MakeDataType = New CDataType(sError)
            End If
            ' A missing term, or a return type of Nothing with no message, is reported as the
            ' "Syntax Error." data type.
            If MakeDataType Is Nothing Then MakeDataType = New CDataType("Syntax Error.")
        End Function

        Friend ReadOnly Property p_DataType() As EDataType
            Get
                ' Stays none when there is no term or when the return type cannot be worked out
                ' cleanly.
                p_DataType = EDataType.none
                If m_term IsNot Nothing Then
                    Dim sError As String = ""
                    Dim dt As CDataType = m_term.GetReturnType(p_dtcContext, sError)
                    If (dt IsNot Nothing) And sError = "" Then p_DataType = dt.m_dt
                End If
            End Get
        End Property

#End Region

#Region " Focus Target "

        Public ReadOnly Property p_controlFocusTarget() As Control
            Get
                Return m_tbEdit
            End Get
        End Property

#End Region

#Region " Testting Update "

        Public Sub Test_Validate(ByVal ua As CUpdateArgs)
            ' Purpose: Calculate whether or not the control can be updated,  '
            ' but don't actually update the control. '
        End Sub


#End Region

#Region " Properties and Methods for Obj Context "

        Friend Property p_odContext() As IObjDef
            Get
                Return m_odContext
            End Get
            Set(ByVal Value As IObjDef)
                m_odContext = Value
            End Set
        End Property

#End Region

#Region " Properties and Methods for Terms Poperties "

        Public Sub New(ByVal store As Store.CStore, ByVal Env As IEnv, ByVal odContext As IObjDef, ByVal bs As BorderStyle)
            m_store = store
            m_env = Env
            m_odContext = odContext

            m_btnExp.p_bTalesFocus = True
            Controls.Add(m_btnExp)
            m_tbEdit.p_BorderStyle = BorderStyle.None
            Controls.Add(m_tbEdit)
            SetAllMargins(0)
            ' Captures the initial background colour so that OnEnabledChanged has something to
            ' restore before any caller sets BackColor.
            m_colorBack = BackColor
        End Sub


        Public ReadOnly Property p_term() As CTerm
            Get
                Return m_term
            End Get
        End Property

        ''' <summary>
        ''' Replaces the term and text through SetValue without raising
        ''' Event_CalculationInvalidated. Callers that commit a change raise that event themselves
        ''' afterwards.
        ''' </summary>
        Friend Sub SetTermAndFormatWithoutRecalc(ByVal term As CTerm, Optional ByVal sFormat As String = "")
            SetValue(term)
        End Sub

#End Region

        ' Need to set focus. '
        Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
            MyBase.OnGotFocus(e)
            ' Focus given to the composite is forwarded to the text box, where typing happens.
            modGeneral.FocusOn(m_tbEdit)
        End Sub

        Friend Overrides Sub Reformat()
            MyBase.Reformat()
            Const igap As Integer = 4
            m_tbEdit.Height = m_tbEdit.p_iPreferredHeight
            m_tbEdit.Left = p_LeftEdge
            ' Both children are centred vertically in the inner area, with CInt rounding half to
            ' even. For example, a p_VGap of 24 and a height of 19 gives an offset of CInt(2.5),
            ' which is 2.
            m_tbEdit.Top = p_TopEdge + CInt((p_VGap - m_tbEdit.Height) / 2)
            ' The text box fills the inner width minus the button and a 4-pixel gap. For example,
            ' a p_HGap of 200 and a button 22 wide give a text box 174 wide.
            m_tbEdit.Width = p_HGap - (m_btnExp.Width + igap)
            ' The button is right-aligned against the inner right edge.
            m_btnExp.Left = p_RightEdge - m_btnExp.Width
            m_btnExp.Top = p_TopEdge + CInt((p_VGap - m_btnExp.Height) / 2)
        End Sub

        Private Sub m_tbEdit_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        End Sub

        Private Sub m_tbEdit_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        End Sub

#Region "Reformat"

        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            ' Layout is redone before the base raises SizeChanged, so handlers see the children
            ' already positioned for the new size.
            Reformat()
            MyBase.OnSizeChanged(e)
        End Sub

#End Region

#Region " Reload Text "

        ''' <summary>
        ''' Unlike SetTextBoxTextFromTerm, this does not update m_sOldEditText.
        ''' </summary>
        Private Sub RelaodTextFromTerm()
            If m_term Is Nothing Then
                m_tbEdit.Text = ""
            Else
                m_tbEdit.Text = m_term.p_syntax
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Handles each stage of a text-box edit. Validating parses and proposes the term, Final
        ''' parses again and commits it, and any other stage is only forwarded.
        ''' </summary>
        Private Sub m_tbEdit_EditFinished(ByVal sender As System.Object, ByVal e As IXTETO.UI_General.CEventArgs_EditFinished) Handles m_tbEdit.EditFinished
            ' Purpose: Process an edit. '
            ' Populate edit arguments with proposed edit. '
            ' For now we will only handle textbox edit if there is no expression editor. '
            ' If there is an expression editors then we will use that '
            If m_EditExpression IsNot Nothing Then Exit Sub
            ' Text unchanged since the last programmatic write produces no events at all,
            ' including Final.
            If m_tbEdit.Text = m_sOldEditText Then Exit Sub
            If e.m_Finality = EFinality.Validating Then
                ' Set Proposed value. This may be in the form of a term, a string and format. '
                Dim errorterm As String = ""
                m_sLastEditedSyntax = m_tbEdit.Text
                ' Parses the text as mathematical syntax in the context object's type, using the
                ' Simple data type and the context id as the element type.
                Dim term As CTerm = gMakeTermFromString(m_env, m_tbEdit.Text, p_dtcContext, _
                        ESyntaxType.Mathematical, errorterm, Nothing, New CDataType(EDataType.Simple),
                        p_dtcContext.p_uidElementType)
                ' A parser that returns neither a term nor a message is treated as a syntax error.
                If (errorterm = "" And term Is Nothing) Then errorterm = "Syntax Error"
                If errorterm <> "" Then
                    ' On a parse failure the argument is marked not OK with the message, and no
                    ' EditFinsihed event is raised at this stage.
                    e.m_bOK = False
                    e.m_sError = errorterm
                End If
                If e.m_bOK Then
                    ' Listeners temporarily see the parsed term as the proposed value. The
                    ' caller's original proposed value is put back afterwards, so the shared
                    ' argument object is left as it was.
                    Dim oldValue As Object = e.m_valueProposed
                    e.m_valueProposed = term
                    OnEditFinished(e)
                    e.m_valueProposed = oldValue
                End If
            ElseIf e.m_Finality = EFinality.Final Then
                ' Actually apply and make permanent the changes. '
                m_sLastEditedSyntax = m_tbEdit.Text
                Dim sError As String = ""
                ' Final parses the text again instead of reusing the Validating result. The parse
                ' message is not consulted, so a failed parse stores Nothing and clears the text.
                Dim t As CTerm = gMakeTermFromString(m_env, m_tbEdit.Text, p_dtcContext, _
                        ESyntaxType.Mathematical, sError, Nothing, New CDataType(EDataType.Simple),
                        p_dtcContext.p_uidElementType)
                SetTermAndFormatWithoutRecalc(t)
                ' Invalidation is raised after the term is stored and before EditFinsihed, so
                ' finish listeners run after invalidation handlers have already seen the new term.
                OnCalcInvallidated_val()
                OnEditFinished(e)
            Else
                ' Any other stage, such as Abort, is passed through untouched.
                OnEditFinished(e)
            End If
        End Sub

        Protected Function OnCalcInvallidated_val() As EOpenResult
            ' Listeners report their outcome in m_eor, which becomes the return value.
            Dim e As New CEventArgs_val
            RaiseEvent Event_CalculationInvalidated1(Me, e)
            Return e.m_eor
        End Function

        Private Sub m_tbEdit_Event_Navigate(ByVal sender As System.Object, ByVal e As IXTETO.UI_General.CEventArgs_Navigate) Handles m_tbEdit.Event_Navigate
            ' Purpose: Catch the navigate event. '
            ' Mark it as from the edittor. '
            ' Send it on. '
            e.m_NavSource = ENavSource.EditControl
            ' The navigation is tagged as coming from the edit control before it is forwarded.
            OnNavigate(e)
        End Sub

#Region " OnNavigate "

        Public Sub OnNavigate(ByVal e As CEventArgs_Navigate)
            RaiseEvent Event_Navigate(Me, e)
            RaiseEvent Event_Navigate1(Me, e)
        End Sub

#End Region

#Region " Get Control "

        Public ReadOnly Property p_control() As System.Windows.Forms.Control Implements IXTETO.UI_General.IMyControl.p_control
            Get
                Return Me
            End Get
        End Property

#End Region

#Region "Property p_bIsResizeAvailable"

        Public ReadOnly Property p_bIsResizeAvailable() As Boolean Implements UI_General.IMyControl.p_bIsResizeAvailable
            Get
                Return False
            End Get
        End Property

#End Region


#Region "Property p_iPreferredHeight"

        Public ReadOnly Property p_iPreferredHeight() As Integer Implements UI_General.IMyControl.p_iPreferredHeight
            Get
                ' The preferred height is the taller child plus the vertical overhead. For
                ' example, a text box 20 high, a button 22 high and an overhead of 4 give 26.
                Dim h As Integer = m_tbEdit.Height
                If h < m_btnExp.Height Then h = m_btnExp.Height
                Return h + p_VOverhead
            End Get
        End Property

#End Region

        Private ReadOnly Property p_dtcRequired() As CDataType
            Get
                Return m_dtRequired
            End Get
        End Property

        Private Sub m_btnExp_Evant_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnExp.Evant_Clicked
            ' The dialog is modal. m_EditExpression is set for its whole lifetime, which makes the
            ' text box handler ignore edits.
            If p_odContext Is Nothing Then Exit Sub
            ' The dialog starts from the current term, the context object and the required type.
            ' Setting m_EditExpression here makes m_tbEdit_EditFinished ignore text-box edits
            ' until the field is cleared below.
            m_EditExpression = New WGenericDlg_EditExpression(m_store, m_env,
                    "TermEdit", m_term, p_odContext, p_odContext.p_id, p_dtcRequired, "", EForceSymbolic.No)
            m_EditExpression.ShowDialog(Me)
            ' Only an OK result is processed. Any other result just disposes the dialog, leaving
            ' the term unchanged.
            If m_EditExpression.p_Result = EGenericDlgResult.OK Then
                ' Cleared because this change did not come from typed text.
                m_sLastEditedSyntax = ""
                Dim t As CTerm = m_EditExpression.p_term
                Dim ea As New CEventArgs_EditFinished(EFinality.Validating, t)
                ' The dialog's term is proposed to listeners first. The same argument object is
                ' then reused for the closing event.
                OnEditFinished(ea)
                If ea.m_bOK Then
                    ' On acceptance the term is stored and invalidation raised before the Final
                    ' event. On rejection the listener's message is shown and Abort is sent
                    ' instead. Either way, exactly one closing event follows.
                    SetTermAndFormatWithoutRecalc(t)
                    OnCalcInvallidated_val()
                    ea.m_Finality = EFinality.Final
                Else
                    MyMsgBox(ea.m_sError, MsgBoxStyle.OkOnly, "Error", Nothing)
                    ea.m_Finality = EFinality.Abort
                End If
                OnEditFinished(ea)
            End If
            ' Clearing the field after disposal re-enables text-box edit handling.
            m_EditExpression.Dispose()
            m_EditExpression = Nothing
        End Sub

        Public Sub Test_Validate1(ByVal ua As CUpdateArgs) Implements IUpdateBubbleConsumer.Test_Validate

        End Sub

        Public Overridable Function Update_try(ByVal ua As CUpdateArgs) As ETryOpenResult Implements IUpdateBubbleConsumer.Update_try
            ' Always reports success.
            Return ETryOpenResult.OK
        End Function


#Region " Border "

        Public Overloads Property p_BorderStyle() As BorderStyle Implements IEditable.p_BorderStyle
            Get
                Return MyBase.p_BorderStyle
            End Get
            Set(ByVal Value As BorderStyle)
                MyBase.p_BorderStyle = Value
            End Set
        End Property

#End Region

        Private ReadOnly Property IEditable_p_controlFocusTarget() As System.Windows.Forms.Control Implements UI_General.IEditable.p_controlFocusTarget
            Get
                Return m_tbEdit
            End Get
        End Property

        Public ReadOnly Property p_FieldSize() As IXTETO.general.EFormatterSize Implements IXTETO.UI_General.IEditable.p_FieldSize
            Get
                Return IXTETO.general.EFormatterSize.SingleLine
            End Get
        End Property

        Public Sub ProtectCurrentValue() Implements UI_General.IMyControl.ProtectCurrentValue
            ' Stores the term reference only. Reinstating later passes it back through SetValue,
            ' which also rewrites the text.
            m_ProtectedTerm = m_term
        End Sub

        Private Sub SetTextBoxText(ByVal sText As String)
            m_tbEdit.Text = sText
            ' Stops box from resending a the edit message again with this text. '
            m_sOldEditText = sText
        End Sub
        Private Sub SetTextBoxTextFromTerm()
            If m_term Is Nothing Then
                SetTextBoxText("")
            Else
                SetTextBoxText(m_term.p_syntax)
            End If
        End Sub

        Public Sub ReinstateProtectedValue() Implements UI_General.IMyControl.ReinstateProtectedValue
            ' With nothing protected this sets the term to Nothing and empties the text box.
            SetValue(m_ProtectedTerm)
        End Sub

        Public Sub SetFlags(ByVal MyControlFlags As UI_General.EMyControlFlags, ByVal bState As Boolean) Implements UI_General.IMyControl.SetFlags

        End Sub

        Public ReadOnly Property p_Value() As Object Implements UI_General.IMyControl.p_Value
            Get
                Return m_term
            End Get
        End Property

        Public Sub SetValue(ByVal value As Object) Implements UI_General.IMyControl.SetValue
            ' A value that is not a CTerm makes CType throw. Nothing is accepted and clears the
            ' text.
            m_term = CType(value, CTerm)
            SetTextBoxTextFromTerm()
        End Sub

        Public Function UpdateDesign_try(ByVal ua As CUpdateArgs, ByRef Changed As UI_Page.EChanged) As ETryOpenResult Implements UI_General.IMyControl.UpdateDesign_try
            Return ETryOpenResult.OK
        End Function

#Region "Property p_font"

        Public Overloads Property p_font() As Font Implements IMyControl.p_font
            Get
                Return [Font]
            End Get
            Set(ByVal value As Font)
                [Font] = value
            End Set
        End Property

#End Region

        Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
            MyBase.OnFontChanged(e)
            ' Both children take the control's font, so a font change reaches the text box and the
            ' button together.
            m_btnExp.Font = [Font]
            m_tbEdit.Font = [Font]
        End Sub
    End Class

End Namespace
