' Stands in for RegVerLib.Questionaire (the maker's feature-use flags and the questionnaire offered
' when a product is uninstalled): the answer is kept in the user's settings; nothing is sent.

Namespace Questionaire
    <Flags()> Public Enum FWaspPadFeatureFlags
        Zoom = 1
        font = 2
        alternateoss = 4
        clip = 8
        ImagePaste = 16
        InsertCheckBox = 32
        SortByList = 64
        MoveNodesUpAndDown = 128
        FindAndFind = 256
        FocusOnNode = 512
        _3WayNoteMergingImprovement = 1024
    End Enum

    Public Class CRejectionReasons_BrabeVik
        Public m_zRejectionReasons As New Collection()

        Public Sub New()
            m_zRejectionReasons.Add("Please select one.")
            m_zRejectionReasons.Add("It was too complicated.")
            m_zRejectionReasons.Add("It was too slow to develop solutions with.")
            m_zRejectionReasons.Add("It was too expensive.")
            m_zRejectionReasons.Add("It was not powerful enough.")
            m_zRejectionReasons.Add("I was just trying it out.")
        End Sub
    End Class

    Public Module modQuestionaire
        Public g_FeatureFlags As FWaspPadFeatureFlags = 0

        ''' <summary>
        ''' Offered once: a user who has answered it is not asked again.
        ''' </summary>
        Public Sub DealWithTerminalQuestionaireOportunity(ByVal formParent As Form, ByVal RejectionReasons As CRejectionReasons_BrabeVik, ByVal idProduct As Integer, ByVal sProductName As String, ByVal sVersion As String)
            If g_RegVerLibReg.ReadSetting_int32(ERegVerLib.iTerminalQuestionaireReason, -1) >= 0 Then Exit Sub
            TestTerminalQuestionaireOportunity(formParent, RejectionReasons, idProduct, sProductName, sVersion)
        End Sub

        Public Sub TestTerminalQuestionaireOportunity(ByVal formParent As Form, ByVal RejectionReasons As CRejectionReasons_BrabeVik, ByVal idProduct As Integer, ByVal sProductName As String, ByVal sVersion As String)
            Dim wQuestionaire As New Form
            wQuestionaire.Text = sProductName & " " & sVersion & " questionnaire"
            wQuestionaire.FormBorderStyle = FormBorderStyle.FixedDialog
            wQuestionaire.StartPosition = FormStartPosition.CenterScreen
            wQuestionaire.ClientSize = New Size(420, 200)

            Dim lbl As New Label
            lbl.Text = "Why are you uninstalling " & sProductName & "?"
            lbl.SetBounds(10, 10, 400, 20)
            Dim cbReason As New ComboBox
            cbReason.DropDownStyle = ComboBoxStyle.DropDownList
            For Each sReason As String In RejectionReasons.m_zRejectionReasons
                cbReason.Items.Add(sReason)
            Next
            cbReason.SelectedIndex = 0
            cbReason.SetBounds(10, 35, 400, 20)
            Dim tbComment As New TextBox
            tbComment.Multiline = True
            tbComment.SetBounds(10, 65, 400, 90)
            Dim btnOK As New Button
            btnOK.Text = "OK"
            btnOK.DialogResult = DialogResult.OK
            btnOK.SetBounds(250, 165, 75, 25)
            Dim btnCancel As New Button
            btnCancel.Text = "Cancel"
            btnCancel.DialogResult = DialogResult.Cancel
            btnCancel.SetBounds(335, 165, 75, 25)
            wQuestionaire.Controls.AddRange(New Control() {lbl, cbReason, tbComment, btnOK, btnCancel})
            wQuestionaire.AcceptButton = btnOK
            wQuestionaire.CancelButton = btnCancel

            If wQuestionaire.ShowDialog(formParent) = DialogResult.OK Then
                g_RegVerLibReg.WriteSetting(ERegVerLib.iTerminalQuestionaireReason, cbReason.SelectedIndex)
                g_RegVerLibReg.WriteSetting(ERegVerLib.sTerminalQuestionaireComment, tbComment.Text)
            End If
            wQuestionaire.Dispose()
        End Sub
    End Module
End Namespace
