' Shows the value of a calculation term, evaluated against a context object, as read-only
' formatted text in an embedded text box, and opens an expression editor on double-click. A term
' and its format are set first, then resolved through UpdateTermResult_try. That method stores the
' result in m_CurrentResult and records the update cycle in m_idCycleMostRecent, so later calls
' only re-resolve when the cycle requires it. Update_val opens a temporary read session when none
' is available. Focus, layout, rendering and preferred-height queries are all forwarded to the
' inner text box.
Imports IXTETO.calc
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.UI_General
Imports System.ComponentModel
Imports TestScript

Namespace UI_calc
    Friend Class CTermDisplay
        Inherits UI_Page.CMargined
        Implements IHeightControled, IFocusable

        Public Event Event_CalculationInvalidated(ByVal sender As Object, ByVal e As general.CEventArgs_val)
        Friend Event Event_Navigate As EventType_Navigate

        ''' <summary>
        ''' Inner read-only text box that holds the formatted result, or "Empty", "-" or an error
        ''' message; its Multiline flag also decides layout and resizability.
        ''' </summary>
        Private WithEvents m_wlbReadOnly As New CText

        Private m_store As Store.CStore
        Private m_env As calc.IEnv
        Private m_objContext As calc.IObj
        ''' <summary>
        ''' Nothing means no term is set, and the display shows "Empty".
        ''' </summary>
        Private m_term As calc.CTerm
        ''' <summary>
        ''' Holds the last resolved value, "Empty" when there is no term, or the error text after a
        ''' failed resolve; Nothing means no value is available and is shown as "-".
        ''' </summary>
        Private m_CurrentResult As Object

        Public Sub ClearHost()
            m_objContext = Nothing
        End Sub

        Protected Overrides Sub OnBackColorChanged(ByVal e As System.EventArgs)
            MyBase.OnBackColorChanged(e)
            ' Color.Empty makes the inner box take its back colour from this control instead of
            ' keeping a fixed colour of its own.
            m_wlbReadOnly.BackColor = System.Drawing.Color.Empty
        End Sub

        Public ReadOnly Property p_dtReturn() As calc.EDataType
            Get
                If m_term IsNot Nothing Then
                    Dim sError As String : sError = ""
                    Dim dt As calc.CDataType = m_term.GetReturnType(p_dtcContext, sError)
                    ' dt is used without a null check here, unlike p_DataType; any error in the
                    ' return type yields none.
                    If sError = "" Then Return dt.m_dt
                End If
                Return calc.EDataType.none
            End Get
        End Property


        Friend ReadOnly Property p_sTypedFormat() As String
            Get
                Return m_sTypedFormatString
            End Get
        End Property


        Friend ReadOnly Property p_text As String
            Get
                Return m_wlbReadOnly.Text
            End Get
        End Property
        ''' <summary>
        ''' Marks whatever the term reaches from the context object as live for the given collection
        ''' cycle; the resolved value is discarded.
        ''' </summary>
        Public Sub MarkNonGarbage(idGarbageCollectionCycle As calc.CUpdateArgs)
            Dim ValueUnUsed As Object : ValueUnUsed = Nothing
            If m_term IsNot Nothing Then
                m_term.MarkAsNonGarbage_try(m_objContext, New calc.CResAssist(m_objContext), idGarbageCollectionCycle, "", ValueUnUsed)
            End If
        End Sub
        ''' <summary>
        ''' Test-script hook: "Focus" focuses this control, and every other act goes to the base
        ''' class; the returned string is empty on success.
        ''' </summary>
        Friend Overrides Function DoAct(idAct As String, arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
            Dim sError As String : sError = ""
            Select Case idAct
                Case "Focus" : modGeneral.FocusOn(Me)
                Case Else : sError = MyBase.DoAct(idAct, arg, bufferAck)
            End Select
            Return sError
        End Function
        Public Overrides Sub SetWinName(sWinName As String)
            MyBase.SetWinName(sWinName)
            ' The inner box gets a derived name with a fixed suffix, so scripts can address it
            ' separately.
            m_wlbReadOnly.SetWinName(sWinName & ".m_wlbReadOnly")
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            m_wlbReadOnly.ClearWinName()
        End Sub

        Private ReadOnly Property p_dtcContext() As calc.CDataType
            Get
                ' With no context object the element id stays 0, so the type is still Obj but has
                ' no specific element.
                Dim iIdElement As Int64 = 0
                If p_odContext IsNot Nothing Then iIdElement = p_odContext.p_id
                Return New calc.CDataType(calc.EDataType.Obj, iIdElement)
            End Get
        End Property

        Friend ReadOnly Property p_RefObjDef() As calc.IObjDef
            Get
                Dim RefObjDef As calc.IObjDef : RefObjDef = Nothing
                If m_term IsNot Nothing Then
                    Dim sError As String : sError = ""
                    Dim dt As calc.CDataType = m_term.GetReturnType(p_dtcContext, sError)
                    ' Only when the return type shares at least one flag with the fixed mask is
                    ' the element type's object definition looked up; otherwise Nothing is
                    ' returned.
                    If dt IsNot Nothing And sError = "" AndAlso (dt.m_dt And CType(6336, calc.EDataType)) <> 0 Then
                        RefObjDef = m_env.GetObjDef(dt.p_uidElementType, calc.EGhost.No)
                    End If
                End If
                Return RefObjDef
            End Get
        End Property

        Friend Function MakeDataType() As calc.CDataType
            Dim dt As calc.CDataType : dt = Nothing
            If m_term IsNot Nothing Then
                Dim sError As String : sError = ""
                dt = m_term.GetReturnType(p_dtcContext, sError)
                ' Errors are wrapped into a data type built from the message, so callers always
                ' receive an object and never Nothing.
                If sError <> "" Then dt = New calc.CDataType(sError)
            End If
            ' No term at all is reported as a syntax error.
            If dt Is Nothing Then dt = New calc.CDataType("Syntax Error.")
            Return dt
        End Function

        Friend ReadOnly Property p_DataType() As calc.EDataType
            Get
                Dim dType As calc.EDataType : dType = calc.EDataType.none
                If m_term IsNot Nothing Then
                    Dim sError As String : sError = ""
                    Dim dt As calc.CDataType = m_term.GetReturnType(p_dtcContext, sError)
                    If dt IsNot Nothing And sError = "" Then dType = dt.m_dt
                End If
                Return dType
            End Get
        End Property

        Public ReadOnly Property p_controlFocusTarget() As Control
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Assumes a read session is open and checks that the shown text matches a fresh resolve.
        ''' Any non-OK result must leave the text empty; a missing term leaves it empty or "Empty".
        ''' </summary>
        Public Sub Test_Validate(ByVal ua As calc.CUpdateArgs)
            'Resolve term in Obj workspace if possible.
            If m_term IsNot Nothing Then
                Dim sError As String : sError = ""
                Dim Value As Object : Value = Nothing
                ' Uses a fresh resolve assistant on the same context, so the check does not rely
                ' on m_CurrentResult.
                Dim eoor As ETryOpenResult = m_term.Resolve_try(m_objContext, New calc.CResAssist(m_objContext), ua, sError, Value)
                gAssert(eoor <> ETryOpenResult.NoReadableSession, "")
                If eoor = ETryOpenResult.OK Then
                    gAssert(m_wlbReadOnly.Text = UI_Format.modFormat.Format_ObjectToString(m_env, Value, m_sTypedFormatString), "")
                Else
                    gAssert(m_wlbReadOnly.Text = "", "")
                End If
            Else
                gAssert(m_wlbReadOnly.Text = "" OrElse m_wlbReadOnly.Text = "Empty", "")
            End If
        End Sub

        Friend ReadOnly Property p_odContext() As calc.IObjDef
            Get
                If m_objContext IsNot Nothing Then Return m_objContext.p_ObjDef
                Return Nothing
            End Get
        End Property

        Friend Overrides Sub Rennder(ByVal g As Graphics, ByVal offset As general.EOffset)
            MyBase.Rennder(g, offset)
            ' With Location offsets, the graphics origin is moved to this control before drawing
            ' the child and moved back afterwards, so the caller's transform is left unchanged.
            If offset = general.EOffset.Location Then g.TranslateTransform(Location.X, Location.Y, Drawing2D.MatrixOrder.Prepend)
            m_wlbReadOnly.Rennder(g, offset)
            If offset = general.EOffset.Location Then g.TranslateTransform(-Location.X, -Location.Y, Drawing2D.MatrixOrder.Prepend)
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseDown(e)
            ' Focusing a disposed control is skipped, because the base handler may have led to
            ' disposal.
            If Not m_bDisposed Then modGeneral.FocusOn(Me)
        End Sub

        Public Sub New(ByVal store As Store.CStore, ByVal Env As calc.IEnv, ByVal objContext As calc.IObj, ByVal bs As BorderStyle)
            m_store = store
            m_env = Env
            m_objContext = objContext

            Controls.Add(m_wlbReadOnly)
            m_wlbReadOnly.ReadOnly = True
            m_wlbReadOnly.BorderStyle = BorderStyle.None
            SetAllMargins(0)
        End Sub

        Public Shadows ReadOnly Property Focused As Boolean
            Get
                Return p_Focused
            End Get
        End Property

        Public ReadOnly Property p_Focused As Boolean Implements IFocusable.p_Focused
            Get
                ' Focus is judged by the inner text box, since that is what MyFocus gives focus
                ' to.
                Return m_wlbReadOnly IsNot Nothing AndAlso modGeneral.IsFocused(m_wlbReadOnly)
            End Get
        End Property

        Public Function MyFocus() As Boolean Implements IFocusable.MyFocus
            Return modGeneral.FocusOn(m_wlbReadOnly)
        End Function
        Public Shadows Function focus() As Boolean
            Return MyFocus()
        End Function

        Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
            MyBase.OnEnter(e)
            Reformat()
        End Sub


        Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
            MyBase.OnLeave(e)
            Reformat()
        End Sub

        Private m_sLastEditedSyntax As String = "Empty"
        Private m_sTypedFormatString As String = ""
        Private m_bChangingEditMode As Boolean = False
        ''' <summary>
        ''' -1 means no cycle has been recorded yet, so the first update always gets a cycle to
        ''' compare against.
        ''' </summary>
        Private m_idCycleMostRecent As Integer = -1
        ''' <summary>
        ''' When true, p_bIsVallid is false and inline recalculation skips Update_val.
        ''' </summary>
        Private m_bDisplayAsTable As Boolean = False
        Private Function Update_val() As EOpenResult
            'Deciding not to drop current evaluation and resolve term even if needed
            Dim eor As ETryOpenResult = ETryOpenResult.OK
            Dim iIdCycleResult As Integer = calc.modCalc.GetResolveCycleId()

            ' First attempt uses whatever read session is already open.
            eor = Update_try(New calc.CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), m_store.p_UpdateFlagsRecalc_PolicyAndSuspension, Nothing))

            'must only happen if user policy is not "Force all recalculations"
            ' and if it happens the status result will notify user that recalc is required.
            If eor = ETryOpenResult.NoReadableSession Then
                ' Opens a read session just for the retry; its id is converted into an open
                ' result, and only OK proceeds to the second attempt.
                Dim sid As Integer = m_store.m_dbs.StartReadSessionNow()
                eor = modSession.idSessionToTor(sid)
                If eor = ETryOpenResult.OK Then
                    eor = Update_try(New calc.CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), m_store.p_UpdateFlagsRecalc_PolicyAndSuspension, Nothing))
                    ' If the session cannot be closed, the result is reported as Disconnected even
                    ' when the retry succeeded.
                    If Not m_store.m_dbs.EndReadSession_att(sid) Then eor = ETryOpenResult.Disconnected
                End If
            End If
            Return modGeneral.TorToEor(eor)
        End Function

        Public Function Update_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult

            Return UpdateTermResult_try(ua)
        End Function
        Private Sub UpdateFormattedReadOnlyLabel()
            'NB Cache is not cleared here!
            'Update format takes place on any text change, on keyboard covering and on recalculation.
            'Cache up to date unless called for because of new Obj because new Obj involves searching a new or invalid tree.
            If m_CurrentResult IsNot Nothing Then
                m_wlbReadOnly.Text = UI_Format.modFormat.Format_ObjectToString(m_env, m_CurrentResult, m_sTypedFormatString)
            Else
                ' "-" marks that no value is available, as opposed to "Empty", which marks that no
                ' term is set.
                m_wlbReadOnly.Text = "-"
            End If
        End Sub
        Public ReadOnly Property p_term() As calc.CTerm
            Get
                Return m_term
            End Get
        End Property
        ''' <summary>
        ''' Stores the term and works out its format, multiline mode and table mode, but leaves
        ''' m_CurrentResult untouched, so the old value stays shown until the next update.
        ''' </summary>
        Friend Sub SetTermAndFormatWithoutRecalc(ByVal term As calc.CTerm, Optional ByVal sTypedFormat As String = "")
            m_term = term
            If m_term Is Nothing Then
                m_sTypedFormatString = ""
                m_CurrentResult = "Empty"
                m_wlbReadOnly.Text = "Empty"
            Else
                ' The effective format is chosen from the term, its context type, the previous
                ' format and the requested one.
                m_sTypedFormatString = modUICalc.SortOutFormatForTerm(m_term, p_dtcContext, m_sTypedFormatString, sTypedFormat)
                m_wlbReadOnly.Multiline = False
                ' Multiline is switched on only for a String-type format whose remaining part is
                ' exactly "M"; any other format stays single-line.
                If UI_Format.modFormat.FormatString_ToType(m_sTypedFormatString, "") = UI_Format.EFormatType.String Then m_wlbReadOnly.Multiline = UI_Format.modFormat.FormatString_StripType(m_sTypedFormatString) = "M"
                If m_objContext IsNot Nothing Then
                    ' Table mode needs the context object's definition id, so it is always false
                    ' without a context object.
                    m_bDisplayAsTable = UI_Format.modFormat.IsTermTable(m_objContext.p_ObjDef.p_id, m_term, sTypedFormat)
                Else
                    m_bDisplayAsTable = False
                End If

            End If

        End Sub

        Public ReadOnly Property p_db() As Element.CDataBase
            Get
                Return m_store.p_db
            End Get
        End Property

        Friend Function SetTermAndFormat_try(ByVal term As calc.CTerm, ByVal sFormat As String) As ETryOpenResult
            'Similar to update for a spreadsheet cell.
            SetTermAndFormatWithoutRecalc(term, sFormat)
            ' Advancing the cycle before building the update arguments makes the new cycle id
            ' differ from m_idCycleMostRecent, which forces a resolve of the new term.
            p_db.AdvanceIdCycle()

            Return UpdateTermResult_try(New calc.CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), m_store.p_UpdateFlagsRecalc_PolicyAndSuspension, Nothing))
        End Function

        Friend ReadOnly Property p_CalculatedValue() As Object
            Get
                Return m_CurrentResult
            End Get
        End Property


        Friend Function UpdateTermResult_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult
            Dim torResult As ETryOpenResult = ETryOpenResult.OK
            If m_term Is Nothing Then
                ' With no term, the cycle is still recorded, so a later update with the same cycle
                ' leaves the "Empty" display as it is.
                m_CurrentResult = "Empty"
                m_sTypedFormatString = ""
                m_wlbReadOnly.Text = "Empty"
                m_idCycleMostRecent = ua.m_idCycle
            Else
                Dim sSyntaxError As String = ""
                ' The term is resolved only when the cycle requires it and a context object
                ' exists; otherwise the previous value and text stay as they are.
                If ua.RequiresRecalc(m_idCycleMostRecent) And m_objContext IsNot Nothing Then
                    Dim idCycleSave As Integer = m_idCycleMostRecent
                    ' Cleared first, so a resolve that writes nothing cannot leave a stale value
                    ' behind.
                    m_CurrentResult = Nothing
                    torResult = m_term.Resolve_try(m_objContext, New calc.CResAssist(m_objContext), ua, sSyntaxError, m_CurrentResult)
                    ' A general failure without a message still gets visible text.
                    If torResult = ETryOpenResult.GeneralFailure And sSyntaxError = "" Then sSyntaxError = "Error"
                    If torResult = ETryOpenResult.NoReadableSession Then
                        ' Without a readable session the recorded cycle is kept, so the next call
                        ' with a session resolves again; Update_val relies on this result to open
                        ' a session.
                        m_idCycleMostRecent = idCycleSave
                    ElseIf torResult = ETryOpenResult.GeneralFailure Then 'Fix Pr 73 Handled sure success
                        m_CurrentResult = sSyntaxError
                        m_sTypedFormatString = ""
                        m_wlbReadOnly.Text = sSyntaxError
                        ' A general failure is shown as text and then reported as OK, so callers
                        ' do not retry or treat it as a session problem.
                        torResult = ETryOpenResult.OK
                    ElseIf sSyntaxError <> "" Then
                        m_CurrentResult = sSyntaxError
                        m_sTypedFormatString = ""
                        m_wlbReadOnly.Text = sSyntaxError
                    Else
                        If torResult = ETryOpenResult.OK Then UpdateFormattedReadOnlyLabel()
                    End If
                    ' The cycle is recorded only on OK, including a failure converted to OK, so
                    ' any other outcome is retried later.
                    If torResult = ETryOpenResult.OK Then m_idCycleMostRecent = ua.m_idCycle
                End If
            End If
            Return torResult
        End Function
        Friend Overrides Sub Reformat()
            MyBase.Reformat()
            Dim Spacer As Integer = 4

            m_wlbReadOnly.Left = p_LeftEdge
            ' A multiline box fills the whole vertical gap; a single-line box uses its preferred
            ' height and is centred.
            If m_wlbReadOnly.Multiline Then
                m_wlbReadOnly.Height = p_VGap
                m_wlbReadOnly.Top = p_TopEdge
            Else
                m_wlbReadOnly.Height = m_wlbReadOnly.PreferredHeight
                ' Example: gap 25 and height 20 give an offset of CInt(2.5), which is 2 because
                ' CInt rounds halves to even.
                m_wlbReadOnly.Top = p_TopEdge + CInt((p_VGap - m_wlbReadOnly.Height) / 2)
            End If
            m_wlbReadOnly.Width = p_HGap
        End Sub

        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            ' Layout runs before the base raises SizeChanged, so handlers already see the child in
            ' its new position.
            Reformat()
            MyBase.OnSizeChanged(e)
        End Sub


        Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
            MyBase.OnClick(e)
            modGeneral.FocusOn(Me)
        End Sub

        Private Sub m_wlbReadOnly_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_wlbReadOnly.DoubleClick
            ' Double-clicking the result text is the way to open the expression editor.
            EditExpression()
        End Sub

        Private Sub m_wlbReadOnly_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_wlbReadOnly.MouseDown
            modGeneral.FocusOn(Me)
        End Sub


        Public ReadOnly Property p_bIsVallid() As Boolean
            Get
                ' A term displayed as a table is not valid for this single-value display.
                Return Not m_bDisplayAsTable
            End Get
        End Property

        Friend Function RecalcInlineWithUserPolicy_val() As EOpenResult 'Fix Pr 73 Handled
            Dim eor As EOpenResult = EOpenResult.OK
            Dim bUserPolicyPreventsResolve As Boolean : bUserPolicyPreventsResolve = False

            eor = m_store.RecalculateAccordingToUserPolicy_val(bUserPolicyPreventsResolve)
            ' The own value is refreshed only after the store recalculation succeeds, the user
            ' policy allows resolving, and the term is not a table.
            If Not bUserPolicyPreventsResolve And eor = EOpenResult.OK And p_bIsVallid Then eor = Update_val()
            Return eor
        End Function

        Protected Function OnCalcInvallidated_val() As EOpenResult 'Fix Pr 73 Handled
            Dim ea As New general.CEventArgs_val

            RaiseEvent Event_CalculationInvalidated(Me, ea)
            ' Handlers report their outcome by setting m_eor on the shared arguments; with no
            ' handler the default from the argument constructor is returned.
            Return ea.m_eor

        End Function
        Public Sub OnNavigate(ByVal e As CEventArgs_Navigate)
            RaiseEvent Event_Navigate(Me, e)
        End Sub

#Region "IHeightControled"
        Public ReadOnly Property p_control() As System.Windows.Forms.Control Implements IHeightControled.p_control
            Get
                Return Me
            End Get
        End Property
        Public Event Event_PreferredHeightChanged As general.EventType_NoArgs Implements IHeightControled.Event_PreferredHeightChanged
        Public ReadOnly Property p_bIsResizeAvailable As Boolean Implements IHeightControled.p_bIsResizeAvailable
            Get
                ' Only a multiline display can be resized in height.
                Return m_wlbReadOnly.Multiline
            End Get
        End Property
        Public ReadOnly Property p_iPreferredHeight() As Integer Implements IHeightControled.p_iPreferredHeight
            Get
                Dim text_baseline As Integer = Font.Height
                ' Measures the text wrapped to the current width; height 0 leaves the height
                ' unconstrained.
                Dim text_height As Integer = m_wlbReadOnly.GetPreferredSize(New Size(Width, 0)).Height
                If text_baseline < text_height Then text_baseline = text_height
                ' Example: Font.Height 13 and text height 40 give 40 plus p_VOverhead; a shorter
                ' text still reserves at least one font line.
                Return text_baseline + p_VOverhead
            End Get
        End Property

#End Region
        '******** Begin Edit expression PrimaryPath *********
        Private m_EditExpression As WGenericDlg_EditExpression
        Private ReadOnly Property p_dtcRequired() As calc.CDataType
            Get
                ' The editor accepts any calculable type for this display.
                Return New calc.CDataType(calc.EDataType.AnyCalcType)
            End Get
        End Property

        Private Sub EditExpression()
            'Set up or edit expression
            If modGeneral.FocusOn(Me) AndAlso p_odContext IsNot Nothing Then
                Dim termSave As calc.CTerm = m_term
                ' While the dialog is open, the term field is empty, so any update running
                ' meanwhile shows "Empty" rather than the term being edited.
                m_term = Nothing
                m_EditExpression = New WGenericDlg_EditExpression(m_store, m_env, "TermDisplay", termSave, p_odContext, p_odContext.p_id, p_dtcRequired, "", EForceSymbolic.No)
                m_EditExpression.ShowDialog(Me)

                If m_EditExpression.p_Result = EGenericDlgResult.OK Then
                    m_sLastEditedSyntax = "Empty"
                    Dim termEdited As calc.CTerm = m_EditExpression.p_term
                    ' An accepted edit resets the format to the default chosen for the new term.
                    SetTermAndFormatWithoutRecalc(termEdited)
                    p_db.AdvanceIdCycle()
                    ' The store update runs with recalculation forced over the user policy, after
                    ' the cycle advance, so the new term is evaluated right away.
                    m_store.OnUpdate_Val(ERecalculateInstruction.Yes_OverridingUserPolicy, Nothing)
                Else
                    ' On cancel the original term is restored, and nothing is recalculated.
                    m_term = termSave
                End If

                ' The dialog is disposed whether the edit was accepted or cancelled.
                m_EditExpression.Dispose()
                m_EditExpression = Nothing
            End If
        End Sub
        '******** End Edit expression PrimaryPath *********
    End Class

End Namespace
