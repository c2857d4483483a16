Imports IXTETO.UI_General, IXTETO.calc, IXTETO.general, IXTETO.UI_Shortcuts
Imports IXTETO.UI_Page
Namespace UI_Tabbed
    ''' <summary>
    ''' Inplemeted when tab can receive erpeated control key strokes.  It must pass an acknowledgement that it has
    '''  consumed the key stroke in order to avoid mutilple simulteous instances when the same control key stroke is acted upon by
    '''   many tbbed views that are open. Currentlt implimented for refresh, new context ot, new global view, new instance and similar commands so that orepaet keys
    '''  can be used to expand the window for complex operations. Implemeted by Tabbed View
    '''</summary>
    Friend Interface IProcessCmdKey
        ''' <summary>
        ''' key is a Windows Forms Keys value carrying modifier bits with the key code, so Control+R
        ''' arrives as one value, Keys.Control Or Keys.R.
        ''' </summary>
        Function ProcessCmdKey_FromForm(ByVal key As System.Windows.Forms.Keys) As Boolean
    End Interface
End Namespace
