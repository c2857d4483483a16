Imports IXTETO.Element

Namespace GenericUI
#Region "Type specific eventargs"
    ''' <summary>
    ''' Takes CFields_EventArgs from IXTETO.UI_Page, not a grid-specific args class.
    ''' </summary>
    Friend Delegate Sub GridItemChangingHandler(ByVal sender As Object, ByVal e As IXTETO.UI_Page.CFields_EventArgs)

#End Region
End Namespace
