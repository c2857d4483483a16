' Stands in for RegVerLib's TransImage control: shows its image over a transparent background.

Public Class TransImage
    Inherits UserControl

    Private m_image As Image

    Public Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
    End Sub

    Public Property Image() As Image
        Get
            Return m_image
        End Get
        Set(ByVal value As Image)
            m_image = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If m_image IsNot Nothing Then
            e.Graphics.DrawImage(m_image, ClientRectangle)
        End If
    End Sub
End Class
