Namespace UI_IntegralDd
''' <summary>
''' Tabbed dialog holding the property pages of one view item, whether it is being created or
''' edited.
''' </summary>
Friend Class WGenericDlg_EPContainer_ViewItem
    Inherits UI_Page.WGenericDlg_EPContainer_EditProperties

    Friend Enum EPropertyDlgMode
        Create
        Edit
    End Enum

    Public Sub New(ByVal store As Store.CStore, ByVal env As calc.IEnv, ByVal vip As CViewItemProperties, ByVal sWinName As String, ByVal PropertyDlgMode As EPropertyDlgMode)
        MyBase.New(store, vip, sWinName)
    End Sub

    ''' <summary>
    ''' The item learns its container before its pages are added.
    ''' </summary>
    Protected Overrides Sub SetHost(ByVal epHost As UI_Page.IEditableProperties)
        MyBase.SetHost(epHost)
        epHost.DoPropertyPageWork(Me, UI_Page.EEPStringRequests.SetParrent, "")
    End Sub
End Class
End Namespace
