' Sets up a popup-style, auto-sized button with a light gray ring and the expression bitmap.
Namespace UI_calc
Friend Class CBtn_Expression
    Inherits general.CBtn

    Public Sub New()
        p_BitmapList = g_bmlExpBtn
        p_ImageIndex = g_iBm_ExpBtn
        p_style = FlatStyle.Popup
        p_bIsRinged = True
        p_bIsAutoSized = True
        p_colorRing = Color.LightGray
    End Sub
End Class
End Namespace
