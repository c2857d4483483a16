' A control that shows a calculation term's result as read-only text and lets the user change the
' term by typing in place or through an expression dialog. In read mode only the label is placed
' in view. In edit mode the label is moved out of view, and the edit box and the expression button
' are shown instead. Edited text or a dialog result is stored with SetTermAndFormatWithoutRecalc.
' The store then recalculates by user policy, and UpdateTermResult_try resolves the term against
' m_objContext and writes the formatted value into the label. m_idCycleMostRecent keeps one update
' cycle from resolving the term twice.
Namespace UI_calc
Partial Friend Class CTermDisplay_WithInPlaceEdit
    Inherits IXTETO.UI_Page.CMargined
    Implements IXTETO.UI_General.IHeightControled

    Public Event Event_CalculationInvalidated(ByVal sender As Object, ByVal e As IXTETO.general.CEventArgs_val)
    Friend Event Event_Navigate As IXTETO.UI_General.EventType_Navigate

    ''' <summary>
    ''' The button is placed in view only in edit mode, and clicking it opens the expression dialog
    ''' in place of typing.
    ''' </summary>
    Private WithEvents m_btnExp As CBtn_Expression = New CBtn_Expression
        'the label displayed after the term has been edited (after edit control disappers and Term is written as text.
    Private WithEvents m_tbEdit As IXTETO.UI_General.CText = New IXTETO.UI_General.CText()
        'edit cntrl

    Private WithEvents m_wlbReadOnly As IXTETO.UI_General.CText = New IXTETO.UI_General.CText()
    'label displaying result of calculation
    Private m_sLastEditedSyntax As String = "Empty" 'holds the value of the last syntax edited - bridges the gap of when 
    ''' <summary>
    ''' This format string is applied whenever the result is written to the label. It is reset to ""
    ''' when there is no term or the result is error text.
    ''' </summary>
    Private m_sTypedFormatString As String = ""

    ''' <summary>
    ''' This is the edit box text at the last point the term was stored. Validating reparses only
    ''' when the box differs from it, so leaving edit mode without typing keeps the term.
    ''' </summary>
    Private m_sOldEditText As String = ""

    Private m_store As IXTETO.Store.CStore
    Private m_env As IXTETO.calc.IEnv
    Private m_objContext As IXTETO.calc.IObj

    Protected Overrides Sub OnBackColorChanged(ByVal e As System.EventArgs) 'required because user can user format screen
        MyBase.OnBackColorChanged(e)
        ' A WinForms child whose BackColor is Color.Empty takes its parent's colour, so the label,
        ' box and button follow the colour just set.
        m_btnExp.BackColor = Color.Empty
        m_tbEdit.BackColor = Color.Empty
        m_wlbReadOnly.BackColor = Color.Empty
    End Sub

    Public ReadOnly Property p_dtReturn() As IXTETO.calc.EDataType
        Get
            ' Returns none both when there is no term and when GetReturnType reports an error
            ' message in ss.
            If (m_term Is Nothing) = False Then
                Dim ss As String = ""
                Dim dt As IXTETO.calc.CDataType = m_term.GetReturnType(p_dtcContext, ss)
                If dt Is Nothing = False And ss = "" Then
                    Return dt.m_dt
                End If
            End If
            Return IXTETO.calc.EDataType.none

        End Get
    End Property

    Friend ReadOnly Property p_sTypedFormat() As String
        Get
            Return m_sTypedFormatString
        End Get
    End Property

    Friend ReadOnly Property p_text() As String
        Get
            Return m_wlbReadOnly.Text
        End Get
    End Property

    ''' <summary>
    ''' Marks the term and what it refers to as in use for the given collection cycle. It uses the
    ''' same context and the same fresh resolve helper as resolving does.
    ''' </summary>
    Public Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As IXTETO.calc.CUpdateArgs)
        Dim odElementDefintion As Object = Nothing
        If (m_term Is Nothing) = False Then
            Call m_term.MarkAsNonGarbage_try(m_objContext, New IXTETO.calc.CResAssist(m_objContext), idGarbageCollectionCycle, "", odElementDefintion)
        End If
    End Sub

    ''' <summary>
    ''' This is a test script hook: "Focus" is handled here and every other id goes to the base
    ''' control.
    ''' </summary>
    Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
        Dim sRet As String = ""
        Select Case idAct
            Case "Focus"
                IXTETO.general.modGeneral.FocusOn(Me)
            Case Else
                sRet = MyBase.DoAct(idAct, arg, bufferAck)
        End Select
        Return sRet
    End Function

    ''' <summary>
    ''' Child names get a suffix on this control's name, so "Page.T" gives "Page.T.m_tbEdit",
    ''' "Page.T.m_wlbReadOnly" and "Page.T.m_btnExp".
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        m_wlbReadOnly.SetWinName(sWinName & ".m_wlbReadOnly")
        m_tbEdit.SetWinName(sWinName & ".m_tbEdit")
        Me.m_btnExp.SetWinName(sWinName & ".m_btnExp")
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        m_tbEdit.ClearWinName()
        m_wlbReadOnly.ClearWinName()
        Me.m_btnExp.ClearWinName()
    End Sub

    ''' <summary>
    ''' Builds an Obj data type for the context definition's id, using 0 when the context has no
    ''' definition.
    ''' </summary>
    Private ReadOnly Property p_dtcContext() As IXTETO.calc.CDataType
        Get
            Dim idContext As Long = 0
            If p_odContext Is Nothing = False Then
                idContext = p_odContext.p_id
            End If

            Return New IXTETO.calc.CDataType(IXTETO.calc.EDataType.Obj, idContext)
        End Get
    End Property
    Friend ReadOnly Property p_RefObjDef() As IXTETO.calc.IObjDef
        Get
            Dim odRef As IXTETO.calc.IObjDef = Nothing
            If (m_term Is Nothing) = False Then
                Dim ss As String = ""
                Dim dt As IXTETO.calc.CDataType = m_term.GetReturnType(p_dtcContext, ss)
                If dt Is Nothing = False And ss = "" Then
                    ' When the return type's flags share any bit with the fixed mask, the element
                    ' type's definition is looked up in the environment. Otherwise the result
                    ' stays Nothing.
                    If (dt.m_dt And CType(6336, IXTETO.calc.EDataType)) <> 0 Then
                        odRef = m_env.GetObjDef(dt.p_uidElementType, IXTETO.calc.EGhost.No)
                    End If
                End If
            End If
            Return odRef
        End Get
    End Property

    ''' <summary>
    ''' Unlike p_DataType, an error is not turned into none. GetReturnType's message becomes a data
    ''' type built from that text, and a missing term or null type becomes one built from "Syntax
    ''' Error.".
    ''' </summary>
    Friend Function MakeDataType() As IXTETO.calc.CDataType
        Dim dtRet As IXTETO.calc.CDataType = Nothing
        If (m_term Is Nothing) = False Then
            Dim ss As String = ""
            dtRet = m_term.GetReturnType(p_dtcContext, ss)
            If ss <> "" Then
                dtRet = New IXTETO.calc.CDataType(ss)
            End If
        End If
        If dtRet Is Nothing Then
            dtRet = New IXTETO.calc.CDataType("Syntax Error.")
        End If

        Return dtRet

    End Function
    Friend ReadOnly Property p_DataType() As IXTETO.calc.EDataType
        Get
            Dim dtRet As IXTETO.calc.EDataType = IXTETO.calc.EDataType.none
            If (m_term Is Nothing) = False Then

                Dim ss As String = ""
                Dim dt As IXTETO.calc.CDataType = m_term.GetReturnType(p_dtcContext, ss)
                If dt Is Nothing = False And ss = "" Then
                    dtRet = dt.m_dt
                End If
            End If

            Return dtRet
        End Get
    End Property

    Public ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control
        Get
            Return Me
        End Get
    End Property
#If DEBUG Then
    ''' <summary>
    ''' The label must equal the formatted result of resolving the term again. It must be empty when
    ''' resolving fails, and must read "Empty" when there is no term.
    ''' </summary>
    Public Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs)
        Dim odUnusedTemp As Object = Nothing
        If (m_term Is Nothing) = False Then
            Dim erTemp As IXTETO.general.ETryOpenResult
            erTemp = m_term.Resolve_try(m_objContext, New IXTETO.calc.CResAssist(m_objContext), ua, "", odUnusedTemp)
            IXTETO.general.modGeneral.gAssert(erTemp <> IXTETO.general.ETryOpenResult.NoReadableSession, "")
            If erTemp = IXTETO.general.ETryOpenResult.OK Then
                IXTETO.general.modGeneral.gAssert(m_wlbReadOnly.Text = IXTETO.UI_Format.modFormat.Format_ObjectToString(m_env, odUnusedTemp, m_sTypedFormatString), "")
            Else
                IXTETO.general.modGeneral.gAssert(m_wlbReadOnly.Text = "", "")
            End If
        Else
            IXTETO.general.modGeneral.gAssert(m_wlbReadOnly.Text = "Empty", "")
        End If
    End Sub
#End If
    ''' <summary>
    ''' This reads the definition from the context object handed to the constructor.
    ''' </summary>
    Friend ReadOnly Property p_odContext() As IXTETO.calc.IObjDef
        Get
            Return m_objContext.p_ObjDef
        End Get
    End Property

    ''' <summary>
    ''' Only the label is painted, so edit mode is never drawn. With Location offsets the graphics
    ''' are moved to this control's position and moved back afterwards, which leaves the caller's
    ''' transform as it was.
    ''' </summary>
    Friend Overrides Sub Rennder(ByVal g As Drawing.Graphics, ByVal offset As IXTETO.general.EOffset)
        MyBase.Rennder(g, offset)
        If offset = IXTETO.general.EOffset.Location Then
            g.TranslateTransform(Me.Location.X, Me.Location.Y, Drawing.Drawing2D.MatrixOrder.Prepend)
        End If
        m_wlbReadOnly.Rennder(g, offset)
        If offset = IXTETO.general.EOffset.Location Then g.TranslateTransform(-Me.Location.X, -Me.Location.Y, Drawing.Drawing2D.MatrixOrder.Prepend)
    End Sub

    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal Env As IXTETO.calc.IEnv, ByVal objContext As IXTETO.calc.IObj, ByVal bs As BorderStyle)
        m_store = store
        m_env = Env
        ' Store, environment and context are fixed here and used by every parse, resolve and
        ' dialog call later on.
        m_objContext = objContext

        Controls.Add(m_wlbReadOnly)
        Controls.Add(Me.m_btnExp)
        m_wlbReadOnly.ReadOnly = True
        m_wlbReadOnly.BorderStyle = BorderStyle.None
        m_tbEdit.BorderStyle = BorderStyle.None
        Controls.Add(m_tbEdit)

        Me.SetAllMargins(0)
        ' m_EditMode already starts as Read, so this call makes no change; the layout comes from
        ' Reformat when the size changes.
        Me.SetEditMode(ETermEditMode.Read)

    End Sub

    ''' <summary>
    ''' Runs the update with whatever session is open. If no session is readable, it opens a read
    ''' session, runs the update again and ends the session. Failing to end the session reports
    ''' Disconnected, and the result is converted to an EOpenResult.
    ''' </summary>
    Private Function Update_val() As IXTETO.general.EOpenResult
        'this will update ETryOpenResult.NoReadSession if called with no session
        Dim er As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

        Dim idCycle As Integer = IXTETO.calc.modCalc.GetResolveCycleId
        er = Update_try(New IXTETO.calc.CUpdateArgs(p_DB.GetUpdateCycleId(IXTETO.general.EWithRecalculation.Yes),
                                                    m_store.p_UpdateFlagsRecalc_PolicyAndSuspension,
                                                    Nothing))

        If er = IXTETO.general.ETryOpenResult.NoReadableSession Then
            'we need a session 
            Dim sess As Integer = m_store.m_dbs.StartReadSessionNow
            ' The session id is turned into a try result, and the second update runs only when
            ' that result is OK.
            er = IXTETO.general.modSession.idSessionToTor(sess)
            If er = IXTETO.general.ETryOpenResult.OK Then
                er = Update_try(New IXTETO.calc.CUpdateArgs(p_DB.GetUpdateCycleId(IXTETO.general.EWithRecalculation.Yes),
                                                           m_store.p_UpdateFlagsRecalc_PolicyAndSuspension,
                                                           Nothing))
                If m_store.m_dbs.EndReadSession_att(sess) = False Then
                    er = IXTETO.general.ETryOpenResult.Disconnected
                End If
            End If
        End If
        'Else have a session and all should work

        Return IXTETO.general.modGeneral.TorToEor(er)

    End Function
    ''' <summary>
    ''' This is the entry point used by outside update passes. It passes their cycle arguments
    ''' straight to UpdateTermResult_try.
    ''' </summary>
    Public Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs) As general.ETryOpenResult
        Return UpdateTermResult_try(ua)
    End Function


    'when these values are set, they must be validated
    Private Enum ETermEditMode
        Edit = 0
        Read = 1
    End Enum

    Private m_EditMode As ETermEditMode = ETermEditMode.Read
    ''' <summary>
    ''' This guard blocks nested switches while focus and layout change during a switch. Validating
    ''' also checks it, so a focus loss caused by the switch does not reparse the text.
    ''' </summary>
    Private m_bChangingEditMode As Boolean = False
    ''' <summary>
    ''' Does nothing when the mode is already the requested one or a switch is under way. Entering
    ''' Edit loads the term's syntax into the box. With no term it loads the last typed text, which
    ''' may be text that failed to parse, and makes that the baseline. If focus cannot move to the
    ''' box, the mode falls back to Read, and Reformat then places the controls for the final mode.
    ''' </summary>
    Private Sub SetEditMode(ByVal EditMode As ETermEditMode)
        If Me.m_bChangingEditMode = False Then
            If m_EditMode <> EditMode Then
                Me.m_bChangingEditMode = True
                m_EditMode = EditMode
                If EditMode = ETermEditMode.Edit Then
                    IXTETO.general.modGenerlPublic.g_Log.Log("General", IXTETO.general.ell.Verbose, "switch mode to read")
                Else
                    IXTETO.general.modGenerlPublic.g_Log.Log("General", IXTETO.general.ell.Verbose, "switch mode to edit")
                End If
                Select Case EditMode
                    Case ETermEditMode.Edit
                        ' When a term exists the baseline is not reset here, because it was set to
                        ' the same syntax when the term was stored.
                        If m_term Is Nothing = False Then
                            m_tbEdit.Text = m_term.p_syntax
                        Else
                            Me.m_tbEdit.Text = m_sLastEditedSyntax
                            Me.m_sOldEditText = Me.m_tbEdit.Text
                        End If
                        If IXTETO.general.modGeneral.FocusOn(Me.m_tbEdit) = False Then
                            m_EditMode = ETermEditMode.Read
                        End If
                    Case ETermEditMode.Read

                    Case Else
                        IXTETO.general.modGeneral.gStop()
                End Select
                Reformat()
                Me.m_bChangingEditMode = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' With no current result, for example when resolving returned Nothing, the label shows "-"
    ''' instead of formatted text.
    ''' </summary>
    Private Sub UpdateFormattedReadOnlyLabel()
        If m_CurrentResult Is Nothing = False Then
            m_wlbReadOnly.Text = IXTETO.UI_Format.modFormat.Format_ObjectToString(m_env, m_CurrentResult, m_sTypedFormatString)
        Else
            m_wlbReadOnly.Text = "-"
        End If
    End Sub


    Public ReadOnly Property p_term() As IXTETO.calc.CTerm
        Get
            Return m_term
        End Get
    End Property
    ''' <summary>
    ''' Stores the term and picks its format but resolves nothing. With a term, the label keeps its
    ''' old text until an update runs. With no term, the label, the result and the baseline are set
    ''' to "Empty" straight away.
    ''' </summary>
    Friend Sub SetTermAndFormatWithoutRecalc(ByVal term As IXTETO.calc.CTerm, Optional ByVal sFormat As String = "")
        m_term = term
        If (Me.m_term Is Nothing) Then
            m_sTypedFormatString = ""
            Me.m_CurrentResult = "Empty"
            m_wlbReadOnly.Text = "Empty"
            Me.m_sOldEditText = Me.m_tbEdit.Text
        Else
            m_tbEdit.Text = m_term.p_syntax
            m_sOldEditText = m_tbEdit.Text

            ' The format is chosen from the term, the context type, the format in use and the one
            ' requested.
            m_sTypedFormatString = modUICalc.SortOutFormatForTerm(m_term, p_dtcContext, m_sTypedFormatString, sFormat)
        End If

    End Sub
    Public ReadOnly Property p_DB() As IXTETO.Element.CDataBase
        Get
            Return m_store.p_db
        End Get
    End Property
    ''' <summary>
    ''' The database cycle is advanced before the update arguments are built, so the resolve below
    ''' is tagged with a new cycle and not the one of the last result.
    ''' </summary>
    Friend Function SetTermAndFormat_try(ByVal term As IXTETO.calc.CTerm, ByVal sFormat As String) As IXTETO.general.ETryOpenResult
        SetTermAndFormatWithoutRecalc(term, sFormat)
        p_DB.AdvanceIdCycle()
        Return UpdateTermResult_try(New IXTETO.calc.CUpdateArgs(p_DB.GetUpdateCycleId(IXTETO.general.EWithRecalculation.Yes),
                                                                m_store.p_UpdateFlagsRecalc_PolicyAndSuspension, Nothing))

    End Function
    Friend Sub SetTypedFormatString(ByVal sTypedFormat As String)
        m_sTypedFormatString = sTypedFormat
        UpdateFormattedReadOnlyLabel()
    End Sub
    Friend ReadOnly Property p_CalculatedValue() As Object
        Get
            Return Me.m_CurrentResult
        End Get
    End Property

    ''' <summary>
    ''' This holds the resolved value, an error message string, or "Empty", and p_CalculatedValue
    ''' returns it unchanged.
    ''' </summary>
    Private m_CurrentResult As Object

    'this function is called when the user say "Recalculation", part of a variety of mresults from the store. for the term for this site.
    'it may need to const-break the scope
    Private m_idCycleMostRecent As Integer = -1


    ''' <summary>
    ''' With no term, the result fields are set to "Empty" and the cycle is recorded. With a term,
    ''' it resolves only when RequiresRecalc says so. A missing session restores the previous cycle.
    ''' A general failure or a syntax message is written as text to both the result and the label. A
    ''' clean OK result is formatted into the label.
    ''' </summary>
    Friend Function UpdateTermResult_try(ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
        Dim er As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
        If Me.m_term Is Nothing Then
            Me.m_CurrentResult = "Empty"
            m_sTypedFormatString = ""
            m_wlbReadOnly.Text = "Empty"
            m_sOldEditText = "Empty"
            m_idCycleMostRecent = ua.m_idCycle

        Else

            Dim sSyntaxErr As String = ""

            If ua.RequiresRecalc(Me.m_idCycleMostRecent) Then
                Dim idCyclePrevious As Integer = Me.m_idCycleMostRecent
                Me.m_idCycleMostRecent = ua.m_idCycle

                Me.m_CurrentResult = Nothing
                er = Me.m_term.Resolve_try(m_objContext, New IXTETO.calc.CResAssist(m_objContext), ua, sSyntaxErr, Me.m_CurrentResult)
                ' A general failure with no message is shown as "Error", so the label never ends
                ' up blank after a failure.
                If er = IXTETO.general.ETryOpenResult.GeneralFailure And sSyntaxErr = "" Then
                    sSyntaxErr = "Error"
                End If
                If er = IXTETO.general.ETryOpenResult.NoReadableSession Then
                    ' The previous cycle is put back so that the retry in Update_val, which runs
                    ' with new arguments, is not skipped as already done.
                    m_idCycleMostRecent = idCyclePrevious
                ElseIf er = IXTETO.general.ETryOpenResult.GeneralFailure Then
                    m_CurrentResult = sSyntaxErr
                    m_sTypedFormatString = ""
                    m_wlbReadOnly.Text = sSyntaxErr
                    ' A failure that is shown as text is reported as OK, so callers such as
                    ' Validating still leave edit mode.
                    er = IXTETO.general.ETryOpenResult.OK

                ElseIf sSyntaxErr <> "" Then
                    m_CurrentResult = sSyntaxErr
                    m_sTypedFormatString = ""
                    m_wlbReadOnly.Text = sSyntaxErr
                Else
                    ' Other results leave the label showing the previous text.
                    If er = IXTETO.general.ETryOpenResult.OK Then
                        'smethign passis readibale
                        UpdateFormattedReadOnlyLabel()
                    End If
                End If
            End If
        End If
        Return er
    End Function

    ''' <summary>
    ''' Hidden controls are moved to left 10000 rather than made invisible. The label takes the full
    ''' inner width, while the edit box leaves room for the button and a 4 pixel gap. Each child is
    ''' centred vertically, and VB's "/" gives a Double that rounds to even on assignment: a gap of
    ''' 25 and height 20 give 2.5, which becomes 2.
    ''' </summary>
    Friend Overrides Sub Reformat()
        MyBase.Reformat()
        Dim iSpace As Integer = 4
        Me.m_wlbReadOnly.Width = Me.p_HGap
        Me.m_wlbReadOnly.Height = Me.m_wlbReadOnly.PreferredHeight

        Me.m_wlbReadOnly.Top = Me.p_TopEdge + (Me.p_VGap - Me.m_wlbReadOnly.Height) / 2

        If m_EditMode = ETermEditMode.Read Then
            m_wlbReadOnly.Left = Me.p_LeftEdge
        Else
            m_wlbReadOnly.Left = 10000
        End If

        m_tbEdit.Top = Me.p_TopEdge + (Me.p_VGap - Me.m_tbEdit.Height) / 2
        m_tbEdit.Width = Me.p_HGap - (m_btnExp.Width + iSpace)

        m_btnExp.Top = Me.p_TopEdge + (Me.p_VGap - Me.m_btnExp.Height) / 2

        If m_EditMode = ETermEditMode.Edit Then
            Me.m_tbEdit.Left = Me.p_LeftEdge
            m_btnExp.Left = p_RightEdge - m_btnExp.Width
        Else
            Me.m_tbEdit.Left = 10000

            m_btnExp.Left = 10000
        End If

    End Sub

    ''' <summary>
    ''' Layout runs before the base raises SizeChanged, so handlers see the children already placed
    ''' for the new size.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        Reformat()
        MyBase.OnSizeChanged(e)
    End Sub

    ''' <summary>
    ''' A click on the control itself goes straight to edit mode. A double-click on the label does
    ''' so only if focus succeeds, and a single press on the label only focuses.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        MyBase.OnClick(e)
        SetEditMode(ETermEditMode.Edit)
    End Sub
    Private Sub m_wlbReadOnly_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_wlbReadOnly.DoubleClick
        If IXTETO.general.modGeneral.FocusOn(Me) Then
            SetEditMode(ETermEditMode.Edit)
        End If
    End Sub

    Private Sub m_wlbReadOnly_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_wlbReadOnly.MouseDown
        IXTETO.general.modGeneral.FocusOn(Me)
    End Sub


    Public ReadOnly Property p_bIsVallid() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The store first recalculates according to the user's policy. This control refreshes its own
    ''' result only if that returns OK and needs no dialog.
    ''' </summary>
    Friend Function RecalcInlineWithUserPolicy_val() As IXTETO.general.EOpenResult
        Dim bDialogNeeded As Boolean
        Dim eor As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK
        bDialogNeeded = False
        eor = m_store.RecalculateAccordingToUserPolicy_val(bDialogNeeded)
        If bDialogNeeded = False And eor = IXTETO.general.EOpenResult.OK And p_bIsVallid Then

            eor = Update_val()
        End If
        Return eor
    End Function

    ''' <summary>
    ''' Skipped while the expression dialog is open or a mode switch is under way. Changed text is
    ''' kept as the last typed syntax and parsed as mathematical syntax in the context's type. A
    ''' good term is stored and recalculated. A bad one clears the term and shows the message. Edit
    ''' mode ends unless the recalculation failed or validation was cancelled.
    ''' </summary>
    Private Sub m_tbEdit_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_tbEdit.Validating
        If m_EditExpression Is Nothing And Me.m_bChangingEditMode = False Then
            Dim eIgnore As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK
            If m_tbEdit.Text <> Me.m_sOldEditText Then

                Dim sError As String = ""
                m_sLastEditedSyntax = m_tbEdit.Text
                Dim term As IXTETO.calc.CTerm = modUICalc.gMakeTermFromString(m_env, m_tbEdit.Text, p_dtcContext, IXTETO.Parser.ESyntaxType.Mathematical, sError, Nothing, New IXTETO.calc.CDataType(IXTETO.calc.EDataType.Simple), p_dtcContext.p_uidElementType)
                ' A parser that returns no term and no message is still treated as a syntax error.
                If sError = "" And term Is Nothing Then sError = "Syntax Error"
                If sError = "" Then
                    SetTermAndFormatWithoutRecalc(term)
                    eIgnore = RecalcInlineWithUserPolicy_val()
                Else
                    ' Clearing the term writes "Empty" to the label, which the line below replaces
                    ' with the parse message.
                    SetTermAndFormatWithoutRecalc(Nothing)
                    m_wlbReadOnly.Text = sError

                End If
            End If

            If eIgnore = IXTETO.general.EOpenResult.OK And e.Cancel = False Then
                'if formatting is canceled or an error occurs during fromatting, no more edit
                SetEditMode(ETermEditMode.Read)

            End If
        End If
    End Sub
    ''' <summary>
    ''' Handlers report through m_eor on the shared arguments, so with no handlers the arguments'
    ''' starting value is returned.
    ''' </summary>
    Protected Function OnCalcInvallidated_val() As IXTETO.general.EOpenResult
        Dim eArgs As New IXTETO.general.CEventArgs_val
        RaiseEvent Event_CalculationInvalidated(Me, eArgs)
        Return eArgs.m_eor
    End Function

    Private Sub m_tbEdit_Event_Navigate(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_Navigate) Handles m_tbEdit.Event_Navigate
        ' The edit box is marked as the source, and the event is then raised again with this
        ' control as sender.
        e.m_NavSource = IXTETO.UI_General.ENavSource.EditControl
        OnNavigate(e)
    End Sub
    Public Sub OnNavigate(ByVal e As IXTETO.UI_General.CEventArgs_Navigate)
        RaiseEvent Event_Navigate(Me, e)
    End Sub


    Public ReadOnly Property p_control() As Control Implements IXTETO.UI_General.IHeightControled.p_control
        Get
            Return Me
        End Get
    End Property

    Public Event Event_PreferredHeightChanged As IXTETO.general.EventType_NoArgs Implements IXTETO.UI_General.IHeightControled.Event_PreferredHeightChanged

    Public ReadOnly Property p_bIsResizeAvailable() As Boolean Implements IXTETO.UI_General.IHeightControled.p_bIsResizeAvailable
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The preferred height is the tallest of the edit box, the button and the label's preferred
    ''' height, plus the vertical overhead. Heights of 20, 22 and 18 with an overhead of 4 give 26.
    ''' </summary>
    Public ReadOnly Property p_iPreferredHeight() As Integer Implements IXTETO.UI_General.IHeightControled.p_iPreferredHeight
        Get
            Dim iH As Integer

            iH = Me.m_tbEdit.Height
            If iH < Me.m_btnExp.Height Then
                iH = m_btnExp.Height
            End If

            If iH < m_wlbReadOnly.PreferredHeight Then
                iH = m_wlbReadOnly.PreferredHeight
            End If

            Return iH + Me.p_VOverhead
        End Get
    End Property

    Private ReadOnly Property p_dtcRequired() As IXTETO.calc.CDataType
        Get
            Return New IXTETO.calc.CDataType(IXTETO.calc.EDataType.AnyCalcType)
        End Get
    End Property

    ''' <summary>
    ''' Does nothing without a context. While the dialog is open, m_EditExpression is set, so
    ''' Validating does nothing when focus leaves the edit box. The old term goes to the dialog and
    ''' is put back on cancel. OK stores and recalculates the new term and resets the last typed
    ''' syntax to "Empty". The dialog is disposed afterwards, which lets Validating run again.
    ''' </summary>
    Private Sub m_btnExp_Evant_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnExp.Evant_Clicked

        If m_objContext Is Nothing Then Exit Sub
        Dim temp As IXTETO.calc.CTerm = Me.m_term
        m_term = Nothing
        Me.m_EditExpression = New WGenericDlg_EditExpression(m_store, m_env, "TermDisplay", temp, p_odContext, p_odContext.p_id, p_dtcRequired, "", EForceSymbolic.No)
        m_EditExpression.ShowDialog(Me)
        If m_EditExpression.p_Result = IXTETO.UI_General.EGenericDlgResult.OK Then
            Me.m_sLastEditedSyntax = "Empty"
            Dim tm As IXTETO.calc.CTerm = Me.m_EditExpression.p_term

            SetTermAndFormatWithoutRecalc(tm)
            RecalcInlineWithUserPolicy_val()
        Else
            m_term = temp
        End If
        Me.m_EditExpression.Dispose()
        Me.m_EditExpression = Nothing
    End Sub
End Class
End Namespace
