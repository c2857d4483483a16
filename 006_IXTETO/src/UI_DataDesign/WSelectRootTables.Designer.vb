Namespace UI_DataDesign
Partial Friend Class WSelectRootTables
    Inherits IXTETO.UI_Page.CMargined

    Friend WithEvents c_lbRootTables As New IXTETO.general.CListBox 'CRootTableDesc

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'c_lbRootTables
        '
        Me.c_lbRootTables.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.c_lbRootTables.Location = New System.Drawing.Point(5, 60)
        Me.c_lbRootTables.Name = "c_lbRootTables"
        Me.c_lbRootTables.SelectionMode = IXTETO.general.ESelectionMode.Multiple
        Me.c_lbRootTables.Size = New System.Drawing.Size(412, 164)
        Me.c_lbRootTables.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(413, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Data from enumeration tables can be included with the template."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 34)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(389, 16)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Select the enumeration tables you want to include data from."
        '
        'WSelectRootTables
        '
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.c_lbRootTables)
        Me.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Name = "WSelectRootTables"
        Me.Size = New System.Drawing.Size(425, 232)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As New IXTETO.general.CLabel
    Friend WithEvents Label2 As New IXTETO.general.CLabel

End Class
End Namespace
