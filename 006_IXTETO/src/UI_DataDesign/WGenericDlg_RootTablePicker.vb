' Wraps a WSelectRootTables panel in a generic dialog so the user can choose root data to save
' with a template, and exposes the chosen field definitions. The constructor builds the panel from
' the store and fills the dialog with it. It then sets the OK, Cancel and Hide buttons, the title,
' a 500 by 400 resizable size, and the window name. Window-name changes are forwarded to the panel
' with a suffix, and closing the dialog clears both names.
Namespace UI_DataDesign
    Friend Class WGenericDlg_RootTablePicker
        Inherits IXTETO.Store.WGenericDlg_SafeFromGarbageCollection


#Region " Construct destruct "
        Public Sub New(ByVal store As IXTETO.Store.CStore)
            MyBase.New(store)

            ' Created before SetWinName is called below, because the overridden SetWinName
            ' forwards to this panel.
            Me.c_RootTablePicker = New WSelectRootTables(store)

            'Add the root table picker panel 
            Me.SetPanel(Me.c_RootTablePicker, IXTETO.UI_General.EAutoPosition.Fill)

            Me.SetButtons(IXTETO.UI_Page.EButtons.OK, IXTETO.UI_Page.EButtons.Cancel, IXTETO.UI_Page.EButtons.Hide)

            Me.SetButtonEnableState(True, True, False, False)
            Me.SetNameAndHint("Select root data to save with template.", "")

            Me.SetDlgSizeAndPosition(500, 400, IXTETO.UI_General.ESizingPolicy.Resisable, 0, -1)

            Me.SetWinName("RootTablePicker")
        End Sub

#End Region
#Region " Set As Win Control "
        Friend Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)

            ' For example, naming the dialog "RootTablePicker" names the panel
            ' "RootTablePicker.c_RootTablePicker".
            Me.c_RootTablePicker.SetWinName(sWinName + ".c_RootTablePicker")
        End Sub

        Friend Overrides Sub ClearWinName()
            MyBase.ClearWinName()

            Me.c_RootTablePicker.ClearWinName()
        End Sub
#End Region

        Protected WithEvents c_RootTablePicker As WSelectRootTables

        Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
            MyBase.OnClosed(e)
            Me.ClearWinName()
        End Sub


        ''' <summary>
        ''' Reads straight through to the panel on every call, giving whatever selection the panel
        ''' holds at that moment.
        ''' </summary>
        Public ReadOnly Property p_zfdSelectedRootTables() As System.Collections.ObjectModel.Collection(Of IXTETO.Element.CFieldDef)
            Get
                Return Me.c_RootTablePicker.p_zfdSelectedRootTables
            End Get
        End Property



        Public Sub ClearItems()

        End Sub


    End Class
End Namespace
