' Queues fields whose elements need unique keys, then assigns those keys in one batch. Queuing
' flags the element as not uniquely named and records its container field once. Flushing builds a
' key table per field in two passes, so keys held by unflagged elements win and flagged or empty
' ones fit around them. The queue is then emptied.
Option Strict Off
Option Explicit On
Imports System.Collections

Namespace Element
Friend Class CUniqueKeyHandler
    Private m_zFieldsRequiringUniqueKeys As Collection


    Public Sub New()
        m_zFieldsRequiringUniqueKeys = New Collection
    End Sub

    Public Sub AddToListOfEiidsRequiringUniueKey_AW(ByVal eiid As CEIID)
        'List is used for writing to the db to prevent infinite loops.  
        eiid.p_e.p_bNotUniquelyNamed = True
        Dim f As CField = eiid.p_e.p_fContainer
        ' Field name plus field def name, so many elements of one field queue a single entry.
        Dim key As String = f.p_sName & f.p_FieldDef.p_sName
        If Not (m_zFieldsRequiringUniqueKeys.Contains(key)) Then
            m_zFieldsRequiringUniqueKeys.Add(f, key)
        End If
    End Sub

    Public Sub FlushListOfEiidsRequiringUniueKey_AW()
        Dim eiid As CEIID
        Dim f As CField
        Dim htKeys As Hashtable
        Dim uid As Integer
        Dim sRowPrefix As String
        Dim zColl As Collection

        For Each f In m_zFieldsRequiringUniqueKeys
            htKeys = New Hashtable
            zColl = New Collection

            For Each eiid In f.m_zeiidList
                Dim s As String = eiid.p_e.p_sKey
                ' Flagged or empty keys wait for the second pass so they never displace a key
                ' already in use.
                If eiid.p_e.p_bNotUniquelyNamed Or s = "" Then
                    zColl.Add(eiid)  'These ones must still be added keys but as a secon round.
                Else
                    Try
                        htKeys.Add(s, eiid)
                    Catch ex As Exception
                        ' A duplicate key among unflagged elements makes Hashtable.Add throw, and
                        ' that goes to gStop.
                        IXTETO.general.modGeneral.gStop()
                    End Try
                End If
            Next
            For Each eiid In zColl
                Dim s As String = eiid.p_e.p_sKey
                ' A flagged element keeps its own key when it is non-empty and still free.
                If htKeys.ContainsKey(s) Or (s = "") Then  'spaces at start or end?
                    ' For example, type name "Item" with unique id 7 gives "Item7".
                    s = eiid.p_et.p_sName & eiid.p_iUniqueID.ToString
                    If htKeys.ContainsKey(s) Then
                        sRowPrefix = "Row_"
                        uid = 0
                        ' The counter restarts at 1 for each element, taking the first free of
                        ' Row_1, Row_2 and so on.
                        Do
                            uid += 1
                            s = sRowPrefix & uid.ToString
                        Loop While htKeys.ContainsKey(s)
                    End If
                End If
                eiid.p_e.p_sKey = s
                ' Registering the chosen key makes later elements of the same field avoid it.
                htKeys.Add(s, eiid)
                eiid.p_e.p_bNotUniquelyNamed = False
            Next
        Next
        ' Later flushes see only fields queued after this one.
        m_zFieldsRequiringUniqueKeys = New Collection
    End Sub
End Class

End Namespace
