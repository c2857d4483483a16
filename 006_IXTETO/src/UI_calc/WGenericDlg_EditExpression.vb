' Modal dialog that edits a clone of a given term in a WExpression panel filling the dialog, and
' offers the result through ITermEdit. OK is refused with Retry while the panel's p_bIsTermVallid
' string is non-empty, and also when the user declines to lose unused symbols. The window name
' goes to the panel with an ".Exp" suffix. m_bWinNameSet records whether this dialog set that
' name, so closing clears only a name it set. DoAct answers test-script state checks.
Option Strict Off
Option Explicit On

Imports IXTETO.UI_General
Imports IXTETO.Store
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Macro
Imports IXTETO.UI_Page
Imports IXTETO.UI_Help

Namespace UI_calc
Friend Class WGenericDlg_EditExpression
    Inherits WGenericDlg_SafeFromGarbageCollection
    Implements ITermEdit

    Friend m_bWinNameSet As Boolean = False
    Private WithEvents m_Term_Expression As WExpression

    Protected Overrides Function Event_OK() As EEventBtnResult
        Dim eResultBtn As EEventBtnResult = EEventBtnResult.OK

        If m_Term_Expression.p_bIsTermVallid <> "" Then
            eResultBtn = EEventBtnResult.Retry
        ElseIf m_Term_Expression.p_bUnusedSymbols Then
            ' Answering No keeps the dialog open so the symbols can still be used; Yes lets OK go
            ' ahead and drop them.
            If MyMsgBox("Some sybols (A,B etc ) are not used in the expression and will be lost. Do you wish to discard them?", MsgBoxStyle.YesNo, "Unused symbols.", Nothing) = MsgBoxResult.No Then
                eResultBtn = EEventBtnResult.Retry
            End If
        End If
        Return eResultBtn
    End Function

    Public ReadOnly Property p_term() As CTerm
        Get
            If (m_Term_Expression.p_bIsTermVallid = "") Then
                Return m_Term_Expression.GetTerm
            End If
            Return Nothing
        End Get
    End Property

    Private Sub SetTerExpWinName()
        ' VB compares a string with Nothing as with "", so an empty window name also leaves the
        ' panel unnamed.
        If m_Term_Expression IsNot Nothing And m_sWinName <> Nothing Then
            m_Term_Expression.SetWinName(m_sWinName + ".Exp")
        End If
    End Sub


    Friend Overrides Sub SetWinName(ByVal sWinName As String)
        ' If the name is already registered, nothing is set and m_bWinNameSet stays False.
        If g_MacroManager.IsWinRegistered(sWinName) Then

        Else
            MyBase.SetWinName(sWinName)
            SetTerExpWinName()
            m_bWinNameSet = True
        End If
    End Sub

    Friend Overrides Sub ClearWinName()
        If m_bWinNameSet Then
            MyBase.ClearWinName()
            m_Term_Expression.ClearWinName()
            m_bWinNameSet = False
        End If
    End Sub

    Public Sub New(ByVal store As CStore, ByVal Env As IEnv, ByVal sWinName As String, ByVal term As CTerm, ByVal odContext As IObjDef, ByVal uidThis As Long, ByVal dtRequired As CDataType, ByVal sHint As String, ByVal FS As EForceSymbolic)
        MyBase.New(store)

        If term IsNot Nothing Then
            ' The panel works on this clone rather than on the passed term, and the result comes
            ' back through p_term.
            term = term.Clone
        End If
        SetNameAndHint("Expression Editor", "")
        p_IsHintVisible = False
        p_IsNameVisible = False

        m_Term_Expression = New WExpression(store, Env, term, odContext, dtRequired, sHint, FS, uidThis)
        SetPanel(m_Term_Expression, EAutoPosition.Fill)
        SetButtons(EButtons.OK, EButtons.Cancel, EButtons.Hide)

        AddHelpLink(k_linkdescHelpLink_General_TermEdditing)
        SetDlgSizeAndPosition(400, 310, ESizingPolicy.Resisable, 700, 450)
        ' Called only after the panel exists, because SetTerExpWinName skips naming while
        ' m_Term_Expression is Nothing.
        SetWinName(sWinName)

        p_bReturnIsOK = False

    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)

        ClearWinName()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        ' The panel is reformatted and its selection cleared before the base OnLoad raises the
        ' Load event, so handlers see the prepared panel.
        m_Term_Expression.Reformat()
        m_Term_Expression.EnableFormat(True)
        m_Term_Expression.ClearSelection()
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
        m_Term_Expression.ClearSelection()
        MyBase.OnVisibleChanged(e)
    End Sub

    Public Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
        Dim sError As String = ""
        Select Case idAct
            ' "CheckState" with the text "StandardCalcPage" returns the panel's check-state buffer
            ' in bufferAck. Any other text yields an error string, and other actions go to the
            ' base dialog.
            Case "CheckState"
                With DirectCast(arg, TestScript.CActArg_Text)
                    Select Case .p_sText0
                        Case "StandardCalcPage"
                            bufferAck = m_Term_Expression.MakeCheckState.MakeBuffer
                        Case Else
                            sError = "Check state '" & .p_sText0 & "' not recognized"
                    End Select
                End With
            Case Else
                sError = MyBase.DoAct(idAct, arg, bufferAck)
        End Select
        Return sError
    End Function

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' Keys the base dialog handles are consumed here; anything else, Enter included, falls
        ' through to the default False so normal key processing continues.
        If MyBase.ProcessCmdKey(msg, keyData) Then

            Return True
        End If
        Select Case keyData
            Case Keys.Enter


        End Select

    End Function

    Public Sub Dispose_() Implements ITermEdit.Dispose_
        Dispose()
    End Sub

    Public ReadOnly Property GetTerm() As CTerm Implements ITermEdit.GetTerm
        Get
            ' The ITermEdit members forward to this dialog's own members, so GetTerm is Nothing
            ' whenever the term is invalid.
            Return p_term
        End Get
    End Property

    Public ReadOnly Property p_Result() As EGenericDlgResult Implements ITermEdit.p_Result
        Get
            Return MyBase.p_Result
        End Get
    End Property

    Public Overloads Sub ShowDialog(ByVal owner As Control) Implements ITermEdit.ShowDialog
        MyBase.ShowDialog(owner)
    End Sub

    Public Sub SetRequiredReturnType(ByVal dt As CDataType) Implements ITermEdit.SetRequiredReturnType

    End Sub
End Class
End Namespace
