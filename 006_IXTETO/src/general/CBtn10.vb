' A CBtn set at construction to render its bitmaps at 10 by 10 pixels.
Option Strict Off
Option Explicit On 

Namespace general

    Friend Class CBtn10
        Inherits CBtn

        Public Sub New()
            MyBase.New()
            SetBitmapRenderSize(10, 10)
        End Sub
    End Class
End Namespace
