' Shared UI settings: the browse-history limit, heading font-size multipliers, colours for
' disabled controls with the pens and brush built from them, the registry settings accessor, and
' helpers that classify an element as a document or a folder.
Namespace UI_General
Friend Module [global]
    Friend Const k_iMaxBrowseHistory As Int32 = 100
    ''' <summary>
    ''' Scales a base font size. For example, 10 pt becomes 17 pt for a heading and 13 pt for a
    ''' subheading.
    ''' </summary>
    Friend Const k_nHeadingFontSizeMultiplier As Double = 1.7
    Friend Const k_nSubHeadingFontSizeMultiplier As Double = 1.3
    Friend g_colorDissabledBorder As System.Drawing.Color = System.Drawing.Color.LightGray
    Friend g_colorDissabledForeground As System.Drawing.Color = System.Drawing.Color.LightGray
    Friend g_colorDissabledBackground As System.Drawing.Color = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Control)
    ''' <summary>
    ''' The pens and brush are built once from the colour values at module initialisation.
    ''' Reassigning a colour later does not update them.
    ''' </summary>
    Friend g_penDisabled_Border As New System.Drawing.Pen(g_colorDissabledBorder)
    Friend g_penDisabled_Backround As New System.Drawing.Pen(g_colorDissabledBackground)
    Friend g_brushDisabled_Backround As New System.Drawing.SolidBrush(g_colorDissabledBackground)
    Friend g_penDisabled_Foreground As New System.Drawing.Pen(g_colorDissabledForeground)

    ''' <summary>
    ''' The program's own settings, one registry value per EReg member.
    ''' </summary>
    Friend g_reg As New IXTETO.MyRtf.TRegAccess(Of IXTETO.general.EReg)

    Friend Function gIsElementADocument(ByVal eiid As IXTETO.Element.CEIID) As Boolean
        ' Returns True for every node type other than Folder.
        Return Not (gGetElementNodeType(eiid) = EElementNodeType.Folder)
    End Function
    Friend Function gGetElementNodeType(ByVal eiid As IXTETO.Element.CEIID) As EElementNodeType
        Dim bIsDocument As Boolean = False
        If bIsDocument Then Return EElementNodeType.Document
        Return EElementNodeType.Folder
    End Function
End Module
End Namespace
