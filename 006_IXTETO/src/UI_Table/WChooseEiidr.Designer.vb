Namespace UI_Table
    Partial Class WChooseEiidr
        Inherits UI_Page.CMargined

        'UserControl overrides dispose to clean up the component list.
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

        ' Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        ' NOTE: The following procedure is required by the Windows Form Designer
        ' It can be modified using the Windows Form Designer.  
        ' Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            SuspendLayout()
            '
            'c_lbEiids
            '
            Me.c_lbEiids.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.c_lbEiids.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
            Me.c_lbEiids.Location = New System.Drawing.Point(3, 10)
            Me.c_lbEiids.Name = "c_lbEiids"
            Me.c_lbEiids.Size = New System.Drawing.Size(276, 202)
            Me.c_lbEiids.TabIndex = 0
            Me.c_lbEiids.SetBorder(1, System.Drawing.Color.Black)
            '
            'c_lblSelected
            '
            Me.c_lblSelected.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.c_lblSelected.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
            Me.c_lblSelected.Location = New System.Drawing.Point(3, 230)
            Me.c_lblSelected.Name = "c_lblSelected"
            Me.c_lblSelected.Size = New System.Drawing.Size(276, 30)
            Me.c_lblSelected.TabIndex = 2
            '
            'WChooseEiidr
            '
            Me.Controls.Add(Me.c_lblSelected)
            Me.Controls.Add(Me.c_lbEiids)
            Me.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
            Me.Name = "WChooseEiidr"
            Me.Size = New System.Drawing.Size(282, 260)
            ResumeLayout(False)

        End Sub

        Friend WithEvents c_lbEiids As New general.CListBox
        Friend WithEvents c_lblSelected As New general.CLabel

    End Class
End Namespace
