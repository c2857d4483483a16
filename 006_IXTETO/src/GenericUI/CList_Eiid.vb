' Two containers of CEIID that both use p_sLocalInstKey as the key. CList_Eiid keeps insertion
' order and also allows lookup by key. CHashtable_Eiid is a Hashtable whose overloads take the
' element and work out the key from it.
Option Explicit On
Option Strict On

Imports IXTETO.Element
Imports System.Collections.ObjectModel

Namespace GenericUI
Friend Class CList_Eiid
    Inherits KeyedCollection(Of String, CEIID)

    Public Sub New()
    End Sub


    ''' <summary>
    ''' The key is read when an item is added, so p_sLocalInstKey must not change while the item is
    ''' in the list, or lookups by key will miss it.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(item As CEIID) As String

        Return item.p_sLocalInstKey
    End Function
End Class

Friend Class CHashtable_Eiid
    Inherits Hashtable

    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Throws ArgumentException if an element with the same local instance key is already present.
    ''' </summary>
    Public Overloads Sub Add(eiid As CEIID)
        MyBase.Add(eiid.p_sLocalInstKey, eiid)
    End Sub
    Public Overloads Function Contains(eiid As CEIID) As Boolean
        Return MyBase.ContainsKey(eiid.p_sLocalInstKey)
    End Function

    Public Overloads Sub Remove(eiid As CEIID)
        MyBase.Remove(eiid.p_sLocalInstKey)
    End Sub



End Class
End Namespace
