' Shared blue link brush and pen; LayoutText recreates the pen per width.
Namespace general
Module mod_CTextLayout_static


   Friend g_brushLink As New SolidBrush(Color.Blue)
   Friend g_penLink As New Pen(Color.Blue, 1)
   Friend g_bLink As New SolidBrush(Color.Blue)

End Module

End Namespace
