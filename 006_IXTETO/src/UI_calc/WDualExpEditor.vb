' A control that shows a calc term's syntax in a label and lets the user replace the term through
' one of two modal dialogs, an expression editor or a list/summary wizard. Each button handler
' builds its dialog into m_EditExpression and then calls CompleteEdit. On OK, CompleteEdit raises
' EditFinsihed twice: first as Validating so listeners can accept or reject the term, then as
' Final or Abort. An accepted term goes through SetValue, which stores it and refreshes the label.
' Several read-only members judge the term by its return type, evaluated against an Obj type that
' carries the context object definition's id.
Imports System.Management
Imports System.ComponentModel

Imports IXTETO.calc
Imports IXTETO.Utils
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.UI_Help

Namespace UI_calc
    Partial Friend Class WDualExpEditor

        Private m_store As IXTETO.Store.CStore
        Private m_env As calc.IEnv
        Private m_odContext As calc.IObjDef
        Private m_term As CTerm
        Private m_sLastEditedSyntax As String = ""
        Private m_sOldEditText As String = ""
        Private m_odThis As calc.IObjDef = Nothing
        ''' <summary>
        ''' Starts as AnyCalcType; p_IsTermValid checks that the term's return type can be cast to
        ''' this value.
        ''' </summary>
        Private m_dtRequired As CDataType = New CDataType(EDataType.AnyCalcType)
        Private m_ListWizardStatus As EListWizardStatus = EListWizardStatus.Both_OnlySummary

        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_btnExpressionEditor.SetWinName(sWinName & ".btnExpressionEditor")
            c_btnListSummaryWizard.SetWinName(sWinName & ".btnListSummaryWizard")
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_btnExpressionEditor.ClearWinName()
            c_btnListSummaryWizard.ClearWinName()
        End Sub

        Public Event EditFinsihed(ByVal sender As Object, ByVal e As CEventArgs_EditFinished)
        Public Event EditStarted(ByVal sender As Object, ByVal e As System.EventArgs)

        Public Event Event_CalculationInvalidated1(ByVal sender As Object, ByVal e As general.CEventArgs_val)
        Public Event Event_EditValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Public Event Event_QueryText(ByVal sender As Object, ByVal e As CEventArgs_QueryText)

        Public Function GetTerm() As CTerm
            Return m_term
        End Function

        Public Property p_ListWizardStatus() As EListWizardStatus
            Get
                Return m_ListWizardStatus
            End Get
            Set(ByVal Value As EListWizardStatus)
                m_ListWizardStatus = Value
                ' The setter re-applies button enabling straight away, so the buttons always match
                ' the current status.
                ReviewControlEnabling()
            End Set
        End Property

        Public Sub ReviewControlEnabling()
            ' The expression editor is enabled only in Both_OnlySummary, while the wizard button
            ' is enabled in every status.
            c_btnExpressionEditor.Enabled = (m_ListWizardStatus = EListWizardStatus.Both_OnlySummary)
            c_btnListSummaryWizard.Enabled = True
        End Sub

        Friend Sub SetEnv(ByVal env As calc.IEnv)
            If m_env IsNot env Then
                m_env = env
            End If
        End Sub

        Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
            MyBase.OnParentChanged(e)
            If Parent IsNot Nothing Then
                ' Copies the parent's Enabled value once, at the moment a parent is set.
                Enabled = Parent.Enabled
            End If
        End Sub

        Public Property p_dtRequired() As CDataType
            Get
                Return m_dtRequired
            End Get
            Set(ByVal Value As CDataType)
                m_dtRequired = Value
                ' A term that no longer fits the new required type is dropped, which clears both
                ' m_term and the label. p_IsTermValid is also False when there is no context, so
                ' setting this property without a context clears the term too.
                If Not p_IsTermValid Then
                    SetTermAndFormatWithoutRecalc(Nothing)
                End If
            End Set
        End Property

        Public ReadOnly Property p_IsTermValid() As Boolean
            Get
                Dim bValid As Boolean = False
                ' The term is valid only if the term, the required type and the context are all
                ' present, evaluation reports no error, and the result can be cast to the required
                ' type. Any text in sError makes the result False.
                If Not (m_term Is Nothing) And Not (m_dtRequired Is Nothing) And Not (m_odContext Is Nothing) Then
                    Dim dtReturn As CDataType
                    Dim sError As String = ""
                    dtReturn = m_term.GetReturnType(New CDataType(EDataType.Obj, m_odContext.p_id), sError)
                    If Not (dtReturn Is Nothing) And sError = "" Then
                        bValid = dtReturn.CanBeCastToAnyOf(m_dtRequired)
                    End If
                End If
                Return bValid
            End Get
        End Property

        Protected Overrides Sub OnBackColorChanged(ByVal e As System.EventArgs)
            MyBase.OnBackColorChanged(e)
            c_lblTerm.BackColor = BackColor
        End Sub

        Public ReadOnly Property p_sCheckStateText() As String
            Get
                Return c_lblTerm.Text
            End Get
        End Property

        Protected Overridable Sub OnEditFinished(ByVal e As CEventArgs_EditFinished)
            RaiseEvent EditFinsihed(Me, e)
        End Sub

        Private ReadOnly Property p_dtcContext() As CDataType
            Get
                ' Without a context, id 0 is used instead, so evaluation still runs.
                ' p_IsTermValid, by contrast, requires a context.
                Dim lId As Long = 0
                If p_odContext IsNot Nothing Then
                    lId = p_odContext.p_id
                End If
                Return New CDataType(EDataType.Obj, lId)
            End Get
        End Property

        Friend ReadOnly Property p_RefObjDef() As calc.IObjDef
            Get
                Dim od As calc.IObjDef = Nothing
                If m_term IsNot Nothing Then
                    Dim dtReturn As CDataType
                    Dim sError As String = ""
                    dtReturn = m_term.GetReturnType(p_dtcContext, sError)
                    ' The element type's object definition is looked up in m_env only when m_dt
                    ' shares a bit with the fixed mask 6336. In every other case the property
                    ' returns Nothing.
                    If Not (dtReturn Is Nothing) And sError = "" AndAlso (dtReturn.m_dt And CType(6336, EDataType)) <> 0 Then
                        od = m_env.GetObjDef(dtReturn.p_uidElementType, EGhost.No)
                    End If
                End If
                Return od
            End Get
        End Property

        ''' <summary>
        ''' Never returns Nothing. An evaluation error becomes a CDataType built from the error
        ''' text, and a missing term or a Nothing result becomes one built from "Syntax Error.".
        ''' </summary>
        Friend Function MakeDataType() As CDataType
            Dim dt As CDataType = Nothing
            If m_term IsNot Nothing Then
                Dim sError As String = ""
                dt = m_term.GetReturnType(p_dtcContext, sError)
                If sError <> "" Then
                    dt = New CDataType(sError)
                End If
            End If
            If dt Is Nothing Then
                dt = New CDataType("Syntax Error.")
            End If
            Return dt
        End Function

        Friend ReadOnly Property p_DataType() As EDataType
            Get
                ' Returns EDataType.none when there is no term, when evaluation reports an error,
                ' or when the result is Nothing.
                Dim eDt As EDataType = EDataType.none
                If m_term IsNot Nothing Then
                    Dim dtReturn As CDataType
                    Dim sError As String = ""
                    dtReturn = m_term.GetReturnType(p_dtcContext, sError)
                    If Not (dtReturn Is Nothing) And sError = "" Then
                        eDt = dtReturn.m_dt
                    End If
                End If
                Return eDt
            End Get
        End Property

        Public Sub Test_Validate(ByVal ua As CUpdateArgs)
        End Sub

        Friend Property p_odContext() As calc.IObjDef
            Get
                Return m_odContext
            End Get
            Set(ByVal Value As calc.IObjDef)
                m_odContext = Value
            End Set
        End Property

        Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal Env As calc.IEnv, ByVal odContext As calc.IObjDef _
            , ByVal bs As System.Windows.Forms.BorderStyle)
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call
            m_store = store
            ' The store and context are assigned before MyInitializeControls, which passes m_store
            ' to the help buttons.
            m_env = Env
            m_odContext = odContext

            MyInitializeControls()
        End Sub


        Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
            MyBase.OnLayout(levent)
        End Sub

        Public Sub MyInitializeControls()
            ' Each action button gets its own help button, tied to a separate help link.
            Controls.Add(New CHelpBtn(m_store, k_linkdescDualExpEditor_Exp, c_btnExpressionEditor, 2))
            Controls.Add(New CHelpBtn(m_store, k_linkdescDualExpEditor_List, c_btnListSummaryWizard, 2))
        End Sub
        Public ReadOnly Property p_term() As CTerm
            Get
                Return m_term
            End Get
        End Property
        Friend Sub SetTermAndFormatWithoutRecalc(ByVal term As CTerm, Optional ByVal sFormat As String = "")
            ' Only stores the term and refreshes the label, raising no events. CompleteEdit raises
            ' the invalidation event itself after calling this.
            SetValue(term)
        End Sub
        Private Sub RelaodTextFromTerm()

            If m_term Is Nothing Then
                c_lblTerm.Text = ""
            Else
                c_lblTerm.Text = m_term.p_syntax
            End If
        End Sub

        Protected Function OnCalcInvallidated_val() As general.EOpenResult
            Dim ea As New general.CEventArgs_val
            RaiseEvent Event_CalculationInvalidated1(Me, ea)
            ' Returns whatever a listener wrote into m_eor. If there is no handler, it returns the
            ' value the arguments object holds from its constructor.
            Return ea.m_eor
        End Function
        Private ReadOnly Property p_dtcRequired() As CDataType
            Get
                Return m_dtRequired
            End Get
        End Property
        Public Property p_odThis() As calc.IObjDef
            Get
                ' Falls back to the context when no object definition was set explicitly. Its id
                ' is passed to the expression dialog.
                If m_odThis IsNot Nothing Then Return m_odThis
                Return m_odContext
            End Get
            Set(ByVal Value As calc.IObjDef)
                m_odThis = Value
            End Set
        End Property
        Private m_EditExpression As ITermEdit
        Private Sub c_btnExpressionEditor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnExpressionEditor.Click
            ' The expression editor needs a context; without one, the click does nothing.
            If p_odContext Is Nothing Then Exit Sub
            m_EditExpression = New WGenericDlg_EditExpression(m_store, m_env, "TermEdit", _
            m_term, p_odContext, p_odThis.p_id, _
            p_dtcRequired, "", EForceSymbolic.No)
            CompleteEdit()
        End Sub
        Private Sub c_btnListSummaryWizard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnListSummaryWizard.Click
            Dim eWithSummary As WGenericDlg_Wizard_ListExp.EWithSummary
            eWithSummary = WGenericDlg_Wizard_ListExp.EWithSummary.No
            ' The wizard offers a summary only in Both_OnlySummary.
            If m_ListWizardStatus = EListWizardStatus.Both_OnlySummary Then
                eWithSummary = WGenericDlg_Wizard_ListExp.EWithSummary.Yes
            End If

            m_EditExpression = New WGenericDlg_Wizard_ListExp(m_store, m_env, p_odContext, eWithSummary, m_term)

            ' The required return type is passed to the wizard only when it maps to the ObjList
            ' calc type. In every other case the wizard gets no return type constraint.
            If m_dtRequired IsNot Nothing AndAlso ToCalcType(m_dtRequired.m_dt) = modCalc.ECalcDataType.ObjList Then
                m_EditExpression.SetRequiredReturnType(m_dtRequired)
            End If
            CompleteEdit()
        End Sub
        Public Sub CompleteEdit()
            ' Expects m_EditExpression to have been set by one of the button handlers. ShowDialog
            ' is modal and blocks until the dialog closes.
            m_EditExpression.ShowDialog(Me)


            If m_EditExpression.p_Result = EGenericDlgResult.OK Then
                m_sLastEditedSyntax = ""

                Dim eaFinish As CEventArgs_EditFinished
                Dim newtermedittomake As CTerm = m_EditExpression.GetTerm
                ' First phase: listeners receive the new term as Validating and report their
                ' verdict through m_bOK and m_sError on the same arguments object.
                eaFinish = New CEventArgs_EditFinished(EFinality.Validating, newtermedittomake)
                OnEditFinished(eaFinish)
                If eaFinish.m_bOK Then
                    ' If accepted, the term is stored, invalidation is raised, and the same
                    ' arguments go out again as Final. If rejected, the error is shown, the old
                    ' term stays, and the arguments go out as Abort.
                    SetTermAndFormatWithoutRecalc(newtermedittomake)
                    OnCalcInvallidated_val()
                    eaFinish.m_Finality = EFinality.Final
                Else
                    MyMsgBox(eaFinish.m_sError, MsgBoxStyle.OkOnly, "Error", Nothing)
                    eaFinish.m_Finality = EFinality.Abort
                End If
                OnEditFinished(eaFinish)
            End If

            ' The dialog is disposed and released for every outcome, Cancel included, so the next
            ' edit needs a new dialog from a button handler.
            m_EditExpression.Dispose_()
            m_EditExpression = Nothing


        End Sub
        Private Sub SetTextBoxText(ByVal sText As String)
            c_lblTerm.Text = sText
            ' Keeps a copy of the last text written to the label.
            m_sOldEditText = sText
        End Sub

        Private Sub SetTextBoxTextFromTerm()
            If m_term Is Nothing Then
                SetTextBoxText("")
            Else
                SetTextBoxText(m_term.p_syntax)
            End If
        End Sub

        Public Sub SetValue(ByVal value As Object)
            ' The value must be a CTerm or Nothing; any other type makes DirectCast throw
            ' InvalidCastException.
            m_term = DirectCast(value, CTerm)
            SetTextBoxTextFromTerm()

        End Sub

        Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
            MyBase.OnFontChanged(e)
            ' The font is passed on to the label and both buttons so the whole control stays
            ' consistent.
            c_lblTerm.Font = Font
            c_btnExpressionEditor.Font = Font
            c_btnListSummaryWizard.Font = Font
        End Sub

    End Class
End Namespace
