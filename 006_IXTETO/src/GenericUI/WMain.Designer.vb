Namespace GenericUI
    Partial Class WMain
        Inherits System.Windows.Forms.Form

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private components As System.ComponentModel.IContainer

        Friend WithEvents OpenFileDialog1 As New COpenFileDialog
        Friend WithEvents m_timerGarbageColleciton As System.Windows.Forms.Timer
        Friend WithEvents c_RecTimer As System.Windows.Forms.Timer
        Friend WithEvents c_tnrDelayedUcdate As System.Windows.Forms.Timer

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container()
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WMain))
            Me.m_timerGarbageColleciton = New System.Windows.Forms.Timer(Me.components)
            Me.c_RecTimer = New System.Windows.Forms.Timer(Me.components)
            Me.c_tnrDelayedUcdate = New System.Windows.Forms.Timer(Me.components)
            Me.SuspendLayout()
            '
            'm_timerGarbageColleciton
            '
            Me.m_timerGarbageColleciton.Enabled = True
            Me.m_timerGarbageColleciton.Interval = 30 * 60 * 1000
            '
            'c_tnrDelayedUcdate
            '
            Me.c_tnrDelayedUcdate.Interval = 1
            '
            'WMain
            '
            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.BackColor = System.Drawing.SystemColors.Control
            Me.ClientSize = New System.Drawing.Size(486, 309)
            Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
            Me.Name = "WMain"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
            Me.Text = "Form3"
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
