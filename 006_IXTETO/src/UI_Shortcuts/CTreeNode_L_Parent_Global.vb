Namespace UI_Shortcuts
''' <summary>
''' Global shortcuts live in the global display manager folder. Adds and deletes change that folder,
''' and Update_try rebuilds the nodes from it.
''' </summary>
Friend Class CTreeNode_L_Parent_Global
    Inherits CTreeNode_L_Parent
    ''' <summary>
    ''' Clears only the shortcuts held under the global scope.
    ''' </summary>
    Public Overrides Function ClearLocations_val() As Boolean
        DeleteAllLocations(Reports.EGlobality.Global)
    End Function

    ''' <summary>
    ''' Stores the target in the global scope and returns the Boolean from AddLocationToDatabase
    ''' unchanged.
    ''' </summary>
    Public Overrides Function AddShortCut(ByVal eiidTarget As Element.CEIID) As Boolean
        Return AddLocationToDatabase(eiidTarget, Reports.EGlobality.Global)
    End Function

    Friend Overrides ReadOnly Property p_sType() As String
        Get
            Return "Global"
        End Get
    End Property

    Sub New(ByVal store As Store.CStore, ByVal locationtreeParent As CTreeView_LocationTree)
        MyBase.New(store, locationtreeParent)
        Me.Text = "Global Shortcuts"

    End Sub

    ''' <summary>
    ''' Rebuilds the child nodes from the global scope; the update arguments are not read and OK is
    ''' always returned.
    ''' </summary>
    Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
        UpdateLocationSubList(Reports.EGlobality.Global)
        Return general.ETryOpenResult.OK
    End Function

    Public Overrides Sub DeleteLocation(ByVal sLocationName As String)

        ' Resolves to the two-argument base overload with the scope fixed to global, so this call
        ' does not recurse.
        Me.DeleteLocation(sLocationName, Reports.EGlobality.Global)

    End Sub

    ''' <summary>
    ''' Same store as AddShortCut, but the Boolean from AddLocationToDatabase is dropped.
    ''' </summary>
    Public Overrides Sub NewLocation(ByVal eiidTarget As Element.CEIID)
        AddLocationToDatabase(eiidTarget, Reports.EGlobality.Global)
    End Sub

End Class
End Namespace
