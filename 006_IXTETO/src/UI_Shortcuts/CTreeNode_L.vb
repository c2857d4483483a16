' Provides the common base for every node in the shortcut location tree: a drop target for
' "EiidDescriptor" drag data, a command-flag property that subclasses widen with Or, and a
' reference to the owning location tree view. Folder nodes and location nodes both build on it.
Namespace UI_Shortcuts
Friend MustInherit Class CTreeNode_L

    Inherits UI_NodeTree.CTreeNode

    ''' <summary>
    ''' Returns the location commands this node allows; the base allows none, and each override Ors
    ''' its own flags onto MyBase's result.
    ''' </summary>
    Public Overridable ReadOnly Property p_LocationCmdsEnabled() As mod_Locations.ELocationCmds
        Get
            Return mod_Locations.ELocationCmds.None
        End Get
    End Property


    ''' <summary>
    ''' Accepts a drag only if some offered format is exactly "EiidDescriptor". When it is, the drag
    ''' shows Link and the hovered node becomes selected, so the target is visible during the drag.
    ''' </summary>
    Public Overrides Sub Event_DragOver(ByVal drgevent As System.Windows.Forms.DragEventArgs)
        Dim aStrs() As String = drgevent.Data.GetFormats()

        Dim iStr As Integer
        Dim bEiidFormat As Boolean = False

        For iStr = 0 To aStrs.Length - 1
            If aStrs(iStr) = "EiidDescriptor" Then
                bEiidFormat = True
            End If
        Next

        If bEiidFormat Then
            drgevent.Effect = DragDropEffects.Link
            p_treeParent.SelectedNode = Me
        Else
            drgevent.Effect = DragDropEffects.None
        End If
    End Sub


    Sub New(ByVal store As Store.CStore, ByVal locationtreeParent As CTreeView_LocationTree)
        ' Location nodes are built with an empty node id.
        MyBase.new(store, locationtreeParent, "")

        m_locationtreeParent = locationtreeParent
    End Sub

    Protected m_locationtreeParent As CTreeView_LocationTree


End Class
End Namespace
