Namespace GenericUI
    Partial Class WListPicker
        Inherits UI_Page.CMargined

        Friend WithEvents Label1 As New general.CLabel
        Friend WithEvents c_lbList As New general.CListBox
        Friend WithEvents c_rbExisting As New UI_General.CRadioButton
        Friend WithEvents c_rbNew As New UI_General.CRadioButton
        Friend WithEvents c_tbNew As New UI_General.CText

        Private Sub InitializeComponent()
            Me.SuspendLayout()
            '
            'c_lbList
            '
            Me.c_lbList.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
            Me.c_lbList.Location = New System.Drawing.Point(144, 16)
            Me.c_lbList.Name = "c_lbList"
            Me.c_lbList.Size = New System.Drawing.Size(168, 190)
            Me.c_lbList.TabIndex = 0
            Me.c_lbList.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            '
            'c_rbExisisting
            '
            Me.c_rbExisting.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
            Me.c_rbExisting.Name = "c_rbExisisting"
            Me.c_rbExisting.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.c_rbExisting.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.c_rbExisting.Width = 75
            Me.c_rbExisting.Location = New System.Drawing.Point(c_lbList.Left - (Me.c_rbExisting.Width + 4), c_lbList.Bottom - Me.c_rbExisting.Height)
            Me.c_rbExisting.TabIndex = 1
            Me.c_rbExisting.Text = "Existing"
            '
            'c_rbNew
            '
            Me.c_rbNew.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left
            Me.c_rbNew.Name = "c_rbNew"
            Me.c_rbNew.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.c_rbNew.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            Me.c_rbNew.Size = Me.c_rbExisting.Size
            Me.c_rbNew.Location = New System.Drawing.Point(c_lbList.Left - (Me.c_rbExisting.Width + 4), c_lbList.Bottom + 4)
            Me.c_rbNew.TabIndex = 2
            Me.c_rbNew.Text = "New"
            '
            'c_tbNew
            '
            Me.c_tbNew.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
            Me.c_tbNew.Name = "c_tbNew"
            Me.c_tbNew.Width = Me.c_lbList.Width
            Me.c_tbNew.Location = New System.Drawing.Point(c_lbList.Left, c_rbNew.Top)
            Me.c_tbNew.TabIndex = 3
            Me.c_tbNew.Text = ""
            Me.c_tbNew.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            '
            'Label1
            '
            Me.Label1.Location = New System.Drawing.Point(16, 16)
            Me.Label1.Name = "Label1"
            Me.Label1.Size = New System.Drawing.Size(104, 24)
            Me.Label1.TabIndex = 4
            Me.Label1.Text = "Select an item from the list"
            '
            'WTypePicker
            '
            Me.Controls.Add(Me.Label1)
            Me.Controls.Add(Me.c_lbList)
            Me.Controls.Add(Me.c_rbExisting)
            Me.Controls.Add(Me.c_rbNew)
            Me.Controls.Add(Me.c_tbNew)
            Me.Name = "WTypePicker"
            Me.Size = New System.Drawing.Size(328, 240)
            Me.ResumeLayout(False)

        End Sub
    End Class
End Namespace
