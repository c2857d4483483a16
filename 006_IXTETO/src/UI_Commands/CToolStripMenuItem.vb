' Tool-strip menu item whose text is set at construction or through Setup. Through ITsiControlled
' it always reports itself as neither enabled nor visible, whatever its own Enabled and Visible
' properties hold.
Option Explicit On
Option Strict On

Imports System.Windows.Forms

Namespace UI_Commands
Friend Class CToolStripMenuItem
    Inherits ToolStripMenuItem
    Implements ITsiControlled

    Public Sub Setup(sText As String)
        Me.Text = sText
    End Sub

    Public Sub New(sText As String)
        Me.Text = sText
    End Sub

    Public ReadOnly Property p_bIsEnabeld As Boolean Implements ITsiControlled.p_bIsEnabeld
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property p_bIsVisible As Boolean Implements ITsiControlled.p_bIsVisible
        Get
            Return False
        End Get
    End Property

End Class
End Namespace
