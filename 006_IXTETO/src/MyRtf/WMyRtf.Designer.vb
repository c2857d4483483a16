Namespace MyRtf
Partial Friend Class WMyRtf

#Region "Dispose"
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
#End Region

#Region " Windows Form Designer generated code "

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WMyRtf))
        Me.c_CaretFlasher = New System.Windows.Forms.Timer(Me.components)
        Me.c_timerAutoScroll = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'c_CaretFlasher
        '
        Me.c_CaretFlasher.Enabled = True
        Me.c_CaretFlasher.Interval = 600
        '
        'Main
        '
        Me.ClientSize = New System.Drawing.Size(649, 444)
        Me.Name = "Main"
        Me.Text = "Main"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents c_CaretFlasher As System.Windows.Forms.Timer
    Friend WithEvents c_timerAutoScroll As System.Windows.Forms.Timer

#End Region

End Class
End Namespace
