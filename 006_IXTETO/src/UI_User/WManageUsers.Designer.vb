Namespace UI_User
Partial Class WManageUsers
    Inherits IXTETO.UI_Page.CMargined

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.c_gbPermissions.SuspendLayout()
        Me.SuspendLayout()
        '
        'c_lbUsers
        '
        Me.c_lbUsers.Location = New System.Drawing.Point(3, 3)
        Me.c_lbUsers.Name = "c_lbUsers"
        Me.c_lbUsers.Size = New System.Drawing.Size(143, 186)
        Me.c_lbUsers.TabIndex = 0
        '
        'c_btnAddUser
        '
        Me.c_btnAddUser.Location = New System.Drawing.Point(3, 195)
        Me.c_btnAddUser.Name = "c_btnAddUser"
        Me.c_btnAddUser.Size = New System.Drawing.Size(62, 24)
        Me.c_btnAddUser.TabIndex = 1
        Me.c_btnAddUser.Text = "Add User"
        Me.c_btnAddUser.UseVisualStyleBackColor = True
        '
        'c_btnDeleteUser
        '
        Me.c_btnDeleteUser.Location = New System.Drawing.Point(71, 195)
        Me.c_btnDeleteUser.Name = "c_btnDeleteUser"
        Me.c_btnDeleteUser.Size = New System.Drawing.Size(75, 24)
        Me.c_btnDeleteUser.TabIndex = 1
        Me.c_btnDeleteUser.Text = "Delete User"
        Me.c_btnDeleteUser.UseVisualStyleBackColor = True
        '
        'c_btnSetUserPassword
        '
        Me.c_btnSetUserPassword.Location = New System.Drawing.Point(152, 195)
        Me.c_btnSetUserPassword.Name = "c_btnSetUserPassword"
        Me.c_btnSetUserPassword.Size = New System.Drawing.Size(120, 24)
        Me.c_btnSetUserPassword.TabIndex = 1
        Me.c_btnSetUserPassword.Text = "Set User Password"
        Me.c_btnSetUserPassword.UseVisualStyleBackColor = True
        '
        'c_cbAllowDefaultUserCreation
        '
        Me.c_cbAllowDefaultUserCreation.AutoSize = True
        Me.c_cbAllowDefaultUserCreation.Location = New System.Drawing.Point(277, 199)
        Me.c_cbAllowDefaultUserCreation.Name = "c_cbAllowDefaultUserCreation"
        Me.c_cbAllowDefaultUserCreation.Size = New System.Drawing.Size(300, 17)
        Me.c_cbAllowDefaultUserCreation.TabIndex = 0
        Me.c_cbAllowDefaultUserCreation.Text = "Allow User Creation At Logon"
        '
        'c_gbPermissions
        '
        Me.c_gbPermissions.Controls.Add(Me.c_lblUser)
        Me.c_gbPermissions.Controls.Add(Me.c_lblUncommit)
        Me.c_gbPermissions.Controls.Add(Me.c_lblGlobalViews)
        Me.c_gbPermissions.Controls.Add(Me.c_lblDataDesign)
        Me.c_gbPermissions.Controls.Add(Me.c_lblData)
        Me.c_gbPermissions.Controls.Add(Me.c_cbUsers)
        Me.c_gbPermissions.Controls.Add(Me.c_cbDataDesign)
        Me.c_gbPermissions.Controls.Add(Me.c_cbGlobalViews)
        Me.c_gbPermissions.Controls.Add(Me.c_cbData)
        Me.c_gbPermissions.Controls.Add(Me.c_cbUncommit)
        Me.c_gbPermissions.Location = New System.Drawing.Point(152, 7)
        Me.c_gbPermissions.Name = "c_gbPermissions"
        Me.c_gbPermissions.Size = New System.Drawing.Size(314, 182)
        Me.c_gbPermissions.TabIndex = 2
        Me.c_gbPermissions.TabStop = False
        Me.c_gbPermissions.Text = "Edit Permissions"
        '
        'WUserAccountManager
        '
        Dim iRowTop As Integer = 20
        Dim iRowHeight As Integer = 32
        Dim giTopOffset As Integer = 4
        Dim ciWidth As Integer = 80
        Dim ciLeftOffset As Integer = 25
        '
        'c_lblData
        '
        Me.c_lblData.Location = New System.Drawing.Point(118, iRowTop)
        Me.c_lblData.Name = "c_lblData"
        Me.c_lblData.Size = New System.Drawing.Size(186, 33)
        Me.c_lblData.TabIndex = 1
        Me.c_lblData.Text = "Allows Users to change the data in the database."
        '
        'c_cbData
        '
        Me.c_cbData.AutoSize = True
        Me.c_cbData.Location = New System.Drawing.Point(ciLeftOffset, iRowTop + giTopOffset)
        Me.c_cbData.Name = "c_cbData"
        Me.c_cbData.Size = New System.Drawing.Size(ciWidth, 17)
        Me.c_cbData.TabIndex = 0
        Me.c_cbData.Text = "Data"
        '
        'c_lblUncommit
        '
        iRowTop += iRowHeight
        Me.c_lblUncommit.Location = New System.Drawing.Point(118, iRowTop)
        Me.c_lblUncommit.Name = "c_lblUncommit"
        Me.c_lblUncommit.Size = New System.Drawing.Size(186, 33)
        Me.c_lblUncommit.TabIndex = 1
        Me.c_lblUncommit.Text = "Allows users to unfreeze rows which have been frozen."
        '
        'c_cbUncommit
        '
        Me.c_cbUncommit.AutoSize = True
        Me.c_cbUncommit.Location = New System.Drawing.Point(ciLeftOffset, iRowTop + giTopOffset)
        Me.c_cbUncommit.Name = "c_cbUncommit"
        Me.c_cbUncommit.Size = New System.Drawing.Size(ciWidth, 17)
        Me.c_cbUncommit.TabIndex = 0
        Me.c_cbUncommit.Text = "Unfreeze"
        '
        'c_lblGlobalViews
        '
        iRowTop += iRowHeight
        Me.c_lblGlobalViews.Location = New System.Drawing.Point(118, iRowTop)
        Me.c_lblGlobalViews.Name = "c_lblGlobalViews"
        Me.c_lblGlobalViews.Size = New System.Drawing.Size(186, 33)
        Me.c_lblGlobalViews.TabIndex = 1
        Me.c_lblGlobalViews.Text = "Allows users to create and edit global views (not just Local ones)"
        '
        'c_cbGlobalViews
        '
        Me.c_cbGlobalViews.AutoSize = True
        Me.c_cbGlobalViews.Location = New System.Drawing.Point(ciLeftOffset, iRowTop + giTopOffset)
        Me.c_cbGlobalViews.Name = "c_cbGlobalViews"
        Me.c_cbGlobalViews.Size = New System.Drawing.Size(ciWidth, 17)
        Me.c_cbGlobalViews.TabIndex = 0
        Me.c_cbGlobalViews.Text = "Global Views"
        '
        'c_lblDataDesign
        '
        iRowTop += iRowHeight
        Me.c_lblDataDesign.Location = New System.Drawing.Point(118, iRowTop)
        Me.c_lblDataDesign.Name = "c_lblDataDesign"
        Me.c_lblDataDesign.Size = New System.Drawing.Size(186, 33)
        Me.c_lblDataDesign.TabIndex = 1
        Me.c_lblDataDesign.Text = "Allows users to change the underlying data structure."
        '
        'c_cbDataDesign
        '
        Me.c_cbDataDesign.AutoSize = True
        Me.c_cbDataDesign.Location = New System.Drawing.Point(ciLeftOffset, iRowTop + giTopOffset)
        Me.c_cbDataDesign.Name = "c_cbDataDesign"
        Me.c_cbDataDesign.Size = New System.Drawing.Size(ciWidth, 17)
        Me.c_cbDataDesign.TabIndex = 0
        Me.c_cbDataDesign.Text = "Data Design"
        '
        'c_lblUser
        '
        iRowTop += iRowHeight
        Me.c_lblUser.Location = New System.Drawing.Point(118, iRowTop)
        Me.c_lblUser.Name = "c_lblUser"
        Me.c_lblUser.Size = New System.Drawing.Size(186, 33)
        Me.c_lblUser.TabIndex = 1
        Me.c_lblUser.Text = "Allows users to edit users and user permissions using this dialog"
        '
        'c_cbUsers
        '
        Me.c_cbUsers.AutoSize = True
        Me.c_cbUsers.Location = New System.Drawing.Point(ciLeftOffset, iRowTop + giTopOffset)
        Me.c_cbUsers.Name = "c_cbUsers"
        Me.c_cbUsers.Size = New System.Drawing.Size(ciWidth, 17)
        Me.c_cbUsers.TabIndex = 0
        Me.c_cbUsers.Text = "Users"
        '
        'WUserAccountManager
        '
        Me.Controls.Add(Me.c_gbPermissions)
        Me.Controls.Add(Me.c_btnDeleteUser)
        Me.Controls.Add(Me.c_btnAddUser)
        Me.Controls.Add(Me.c_btnSetUserPassword)
        Me.Controls.Add(Me.c_cbAllowDefaultUserCreation)
        Me.Controls.Add(Me.c_lbUsers)
        Me.Name = "WUserAccountManager"
        Me.Size = New System.Drawing.Size(470, 224)
        Me.c_gbPermissions.ResumeLayout(False)
        Me.c_gbPermissions.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents c_lbUsers As New IXTETO.general.CListBox
    Friend WithEvents c_btnAddUser As New IXTETO.UI_General.CButton
    Friend WithEvents c_btnDeleteUser As New IXTETO.UI_General.CButton
    Friend WithEvents c_gbPermissions As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_lblGlobalViews As New IXTETO.general.CLabel
    Friend WithEvents c_lblDataDesign As New IXTETO.general.CLabel
    Friend WithEvents c_lblData As New IXTETO.general.CLabel
    Friend WithEvents c_lblUncommit As New IXTETO.general.CLabel
    Friend WithEvents c_cbUsers As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbGlobalViews As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbDataDesign As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbData As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbUncommit As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_lblUser As New IXTETO.general.CLabel
    Friend WithEvents c_cbAllowDefaultUserCreation As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_btnSetUserPassword As New IXTETO.UI_General.CButton
End Class
End Namespace
