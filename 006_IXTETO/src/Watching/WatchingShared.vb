Imports IXTETO.general
Namespace Watching
    '''<summary>A change has occured that can only be listened to change at the "All" list</summary>
    Friend Delegate Sub EndOfSessionEventHandler(ByVal zced As Collection)
    '''<summary>A change has occured that can only be listened to change at the "All" list</summary>
    Friend Delegate Sub EndOfWatchSessionHandler(ByVal sender As Object, ByVal e As CEventArgs_EndOfWatchSession)

    ''' <summary>
    ''' Each member is its own bit, so several changes can be reported in one value with Or and
    ''' tested with And. There is no Flags attribute, so ToString of a combined value gives the
    ''' number, e.g. ElementCreation Or ChildChanged shows 257.
    ''' </summary>
    Friend Enum EChageType
        None = &H0 'no changes exist
        ElementCreation = &H1 'a new element has been addeded to the environment 
        ElementDeletion = &H2 'element deleted (signe of element type deleted)
        ElementFieldValuesChanged = &H4 'a field value has changed (also signs of field addition/deletion/rebinding/recalculation/redefinition)
        TypeRedefinition = &H8 'Element type has changed (a MUCH more unusual event)
        TypeDeletion = &H10 'Element type deleted (an extremely  unusual event)
        ElementUnloaded = &H20 'Element unloaded (most elements can go in or out of memory - and therefore unload state - many times per set of element.  For instance sorting a list can achive this, which would NOT be a significant change, these a very different from element deletions, etc.)
        ElementArrivedInList = &H40
        ElementDepartedFromList = &H80
        ChildChanged = &H100
    End Enum

End Namespace
