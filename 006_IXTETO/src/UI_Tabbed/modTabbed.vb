Namespace UI_Tabbed
    Module modTabbed
        Friend Const k_sCheckType_WholeTab As String = "WholeTab"
        Friend Const k_sCheckType_Tablet_Left As String = "Tablet_Left"
        Friend Const k_sCheckType_Tablet_Right As String = "Tablet_Right"

        ''' <summary>
        ''' Tab images of a manual-recalculation view: 0 selected, 1 selected with a missed
        ''' recalculation, 2 not selected.
        ''' </summary>
        Friend g_bmlManualRecalc(2) As Image
        ''' <summary>
        ''' Tablet expander button: 0 while the right side is open, 1 while it is closed.
        ''' </summary>
        Friend g_bmlTabletExpander As New general.CBitmapList(2)

        ''' <summary>
        ''' Runs once, on first use of the module; a missing icon file throws.
        ''' </summary>
        Sub New()
            Dim sPath As String = general.modGeneral.g_sIconPath()
            g_bmlManualRecalc(0) = Image.FromFile(sPath & "/ManualRecalc.ico")
            g_bmlManualRecalc(1) = Image.FromFile(sPath & "/ManualRecalc_Missed.ico")
            g_bmlManualRecalc(2) = Image.FromFile(sPath & "/ManualRecalc_Unselected.ico")
            g_bmlTabletExpander.AddBitmapFromFile(0, sPath & "/TabletExpander_Open.ico")
            g_bmlTabletExpander.AddBitmapFromFile(1, sPath & "/TabletExpander_Closed.ico")
        End Sub
    End Module
End Namespace
