' Collects registration details in a dialog and passes them to Register when OK is pressed. The
' constructor fills the referral list from RegVerLib.CReferedFroms and three survey combo boxes
' with fixed choices, each starting on a placeholder entry. OK_Button_Click reads the selections,
' joins the survey answers into one string, calls Register, then closes with DialogResult.OK.
' Cancel closes with DialogResult.Cancel.
Imports RegVerLib.Registration

Namespace Registration
Friend Class WRegisterNow

    Friend m_sProductName As String = ""

    Friend m_idProduct As Integer = 0

    Friend m_sVersion As String = ""

    Public Sub New(ByVal idProduct As Integer, ByVal sProductName As String, ByVal sVersion As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.m_sProductName = sProductName
        Me.m_idProduct = idProduct
        Me.m_sVersion = sVersion

        ' The label text is built from the product name passed in, so m_sProductName must be set
        ' before this line runs.
        Me.c_lblWhereHear.Text = "Where did you hear about " & Me.m_sProductName

        Dim referedFroms As New RegVerLib.CReferedFroms()
        Dim referedFrom As RegVerLib.CReferedFrom
        For Each referedFrom In referedFroms.m_zReferedFroms
            c_cbReferredFrom.Items.Add(referedFrom)
        Next
        ' Items(0) is indexed directly, so CReferedFroms must supply at least one entry or the
        ' constructor throws.
        Me.c_cbReferredFrom.SelectedItem = Me.c_cbReferredFrom.Items(0)

        ' Index 0 in each survey list is a prompt that stays selected unless the user picks
        ' another entry, and its text then goes into the submitted string.
        c_cbHowManyPeople.Items.Add("Please Select One")
        c_cbHowManyPeople.Items.Add("1")
        c_cbHowManyPeople.Items.Add("2-5")
        c_cbHowManyPeople.Items.Add("6-10")
        c_cbHowManyPeople.Items.Add("10-20")
        c_cbHowManyPeople.Items.Add("20-50")
        c_cbHowManyPeople.Items.Add("50-100")
        c_cbHowManyPeople.Items.Add("100+")
        c_cbHowManyPeople.SelectedItem = c_cbHowManyPeople.Items(0)

        c_cbHowManyRows.Items.Add("Please Select One")
        c_cbHowManyRows.Items.Add("1-100")
        c_cbHowManyRows.Items.Add("100-500")
        c_cbHowManyRows.Items.Add("500-1000")
        c_cbHowManyRows.Items.Add("1000-2,000")
        c_cbHowManyRows.Items.Add("2,000-4000")
        c_cbHowManyRows.Items.Add("4,000-10,000")
        c_cbHowManyRows.Items.Add("10,000-50,000")
        c_cbHowManyRows.Items.Add("50,000+")
        c_cbHowManyRows.SelectedItem = c_cbHowManyRows.Items(0)

        c_cbDownloadReasons.Items.Add("Please select one.")
        c_cbDownloadReasons.Items.Add("Too complicated.")
        c_cbDownloadReasons.Items.Add("Too slow to develop solutions with.")
        c_cbDownloadReasons.Items.Add("Too expensive.")
        c_cbDownloadReasons.Items.Add("Not powerful enough.")
        c_cbDownloadReasons.Items.Add("No particular disatisfaction.")
        c_cbDownloadReasons.Items.Add("I was just browsing around different free software in general.")
        c_cbDownloadReasons.SelectedItem = c_cbDownloadReasons.Items(0)


    End Sub


    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' This stays 0 when no referral item is selected, because CType of Nothing gives Nothing
        ' and the If skips the assignment.
        Dim ReferredFrom As RegVerLib.EReferedFrom = 0
        Dim referedFrom As RegVerLib.CReferedFrom = CType(c_cbReferredFrom.SelectedItem(), RegVerLib.CReferedFrom)
        If referedFrom IsNot Nothing Then ReferredFrom = referedFrom.p_ReferedFrom
        ' The answers are joined with " : " in a fixed order, for example "2-5 : 100-500 : testing
        ' : Too expensive."
        Dim sMisc As String = c_cbHowManyPeople.Text & " : " & c_cbHowManyRows.Text & " : " & c_tbPurpose.Text & " : " & c_cbDownloadReasons.Text
        Register(Me, 1, "2.0.1", Me.c_tbEmail.Text, ReferredFrom, sMisc)
        ' The OK result lets the caller tell a submitted registration from a cancelled one.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Label4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_lblWhereHear.Click

    End Sub

    Private Sub WRegisterNow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub c_cbAllowEmails_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
End Class
End Namespace
