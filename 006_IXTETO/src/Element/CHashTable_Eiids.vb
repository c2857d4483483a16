Option Strict Off
Option Explicit On
Imports System.Collections


Namespace Element
'provides a hashtable that has been refined for CEIIDs
Friend Class CHashTable_Eiids
    Inherits IXTETO.general.CHashtable
	
    'adds the specified eiid to this hashtable
    Public Overloads Sub Add(ByVal eiid As CEIID)
        ' Entries are keyed by the CEIID's unique id.
        MyBase.Add((eiid.p_iUniqueID), eiid)
    End Sub
	
	
	'retreives the eiid with the specified uid
    Public Shadows Function Item(ByVal id As Integer) As CEIID
        ' An unknown id returns Nothing rather than raising an error.
        If Contains(id) Then
            Item = MyBase.Item(id)
        End If
    End Function
	
End Class
End Namespace
