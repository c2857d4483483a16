' Keeps a list of element ids in step with a resolved source and tells registered observers what
' changed. Update_try asks ResolveTermToZObj_try for the current ids and diffs them against the
' held list into added and removed sets. It makes each new id and its apparent id occupied, swaps
' in the new list and notifies the observers. If an observer reports NoReadableSession, the old
' list is restored and the cycle is not recorded. MarkNonGarbage passes a garbage-collection cycle
' mark to every held id, once per cycle.
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.calc


Namespace UI_Table
Friend Class CUpdatingList
    Protected m_store As Store.CStore
    Private m_idGarbageCollectionCycle As Integer = 0
    Private m_idUpdateCycleCache As Integer = 0
    Protected m_env As calc.IEnv
    ''' <summary>
    ''' Replaced wholesale rather than edited on each successful update, so a reference taken
    ''' earlier through p_azEiids keeps its older contents.
    ''' </summary>
    Private m_azEiids As New GenericUI.CList_Eiid
    ''' <summary>
    ''' Keyed by each observer's p_sFlattenedObserverKey; Collection.Add raises an error for a key
    ''' already present.
    ''' </summary>
    Private m_zObservers As New Collection

    Protected Sub ResetUpdateCacheId()
        m_idUpdateCycleCache = 0
    End Sub

    Protected Sub ResetEiidList()
        m_azEiids = New GenericUI.CList_Eiid
        ' Also clears the cycle id handed to RequiresRecalc in Update_try.
        ResetUpdateCacheId()
    End Sub
    Public Sub New(ByVal env As calc.IEnv, ByVal store As Store.CStore)
        m_env = env
        m_store = store
    End Sub
    Friend Function IsEiidInList(ByVal eiidTarget As CEIID) As Boolean
        For Each eiid As CEIID In m_azEiids
            ' The comparison is by identity, so an equal but distinct CEIID object is not found.
            If eiid Is eiidTarget Then Return True
        Next
        Return False
    End Function

    Friend Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As CUpdateArgs)
        ' Repeated calls within one cycle return at once, so this list marks each id at most once
        ' per cycle.
        If m_idGarbageCollectionCycle = idGarbageCollectionCycle.m_idCycle Then Exit Sub
        m_idGarbageCollectionCycle = idGarbageCollectionCycle.m_idCycle
        For Each eiid As CEIID In m_azEiids
            eiid.MarkAsNonGarbage(idGarbageCollectionCycle)
        Next
    End Sub

    ' Public storage tells of global reference. is assigned directly. agressive cache (temporarily shares real list)
    Public ReadOnly Property p_azEiids() As GenericUI.CList_Eiid
        Get
            Return m_azEiids
        End Get
    End Property

    Friend Overridable ReadOnly Property p_bAbleToGenerateList() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overridable Function ResolveTermToZObj_try(ByVal ua As calc.CUpdateArgs, ByRef zEiids As calc.ZObj) As general.ETryOpenResult
        Return general.ETryOpenResult.OK
    End Function
    Public Overridable Function p_bCacheNeedsUpdate() As Boolean
        Return True
    End Function
    Public Overridable Sub Event_CacheUpdated()

    End Sub

    Public Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
        Dim tr As general.ETryOpenResult = general.ETryOpenResult.OK

        If tr = ETryOpenResult.OK Then
            If tr = ETryOpenResult.OK And ua.RequiresRecalc(m_idUpdateCycleCache) And p_bCacheNeedsUpdate() Then
                Dim zEiids As ZObj = Nothing
                ' When no list can be generated, zEiids stays Nothing and the else branch below
                ' empties the list, reporting every held id as removed.
                If p_bAbleToGenerateList Then
                    If tr = ETryOpenResult.OK Then tr = ResolveTermToZObj_try(ua, zEiids)
                End If
                If tr = ETryOpenResult.OK Then

                    Dim zAddedEiids As New GenericUI.CList_Eiid
                    Dim hsRemovedEiids As New GenericUI.CHashtable_Eiid
                    Dim zeiidsNew As GenericUI.CList_Eiid = m_azEiids
                    Dim eiid As CEIID
                    If zEiids IsNot Nothing Then
                        Dim zNewEiids As New GenericUI.CHashtable_Eiid
                        ' First every held id is assumed removed; ids that appear again in the
                        ' source are taken back out below.
                        For Each eiid In m_azEiids
                            hsRemovedEiids.Add(eiid)
                        Next
                        zeiidsNew = New GenericUI.CList_Eiid

                        For Each eiid In zEiids
                            ' zNewEiids drops repeats in the source. For example, source A,B,A
                            ' over held B,C gives added A, removed C and new set A,B.
                            If Not zNewEiids.Contains(eiid) Then
                                zNewEiids.Add(eiid)
                                If hsRemovedEiids.Contains(eiid) Then
                                    hsRemovedEiids.Remove(eiid)
                                Else
                                    zAddedEiids.Add(eiid)
                                End If
                            End If
                        Next
                        ' The new list follows the hashtable's enumeration order, not the source
                        ' order. The first id that cannot be made occupied, itself or its apparent
                        ' eiid, stops the loop and aborts the update.
                        For Each de As DictionaryEntry In zNewEiids
                            eiid = CType(de.Value, CEIID)
                            tr = eiid.EnsureOccupied_try()
                            If tr = ETryOpenResult.OK Then tr = eiid.p_eiidAparant.EnsureOccupied_try()
                            ' do we need to ensure open it ?
                            If tr = ETryOpenResult.OK Then
                                zeiidsNew.Add(eiid)
                            End If
                            If tr <> ETryOpenResult.OK Then Exit For
                        Next
                    Else
                        zeiidsNew = New GenericUI.CList_Eiid
                        For Each eiid In m_azEiids
                            hsRemovedEiids.Add(eiid)
                        Next
                    End If
                    ' A failure anywhere above leaves the held list and the cycle id unchanged.
                    If tr = ETryOpenResult.OK Then
                        Dim zeiidsOld As GenericUI.CList_Eiid = m_azEiids
                        m_azEiids = zeiidsNew

                        ' Observers run after the swap, so they see the new list through
                        ' p_azEiids.
                        tr = OnEndOfFlattenedSession_Try(New GenericUI.CEventArgs_EndOfFlattenedSession(New GenericUI.CChangeEventDescription_Flattened(GenericUI.EFlattendListChange.ElementsAddedAndOrRemoved, zAddedEiids, hsRemovedEiids)), ua)
                        If tr <> ETryOpenResult.OK Then
                            ' NoReadableSession is the only non-OK result
                            ' OnEndOfFlattenedSession_Try returns; on it the old list is put back
                            ' and the cycle id is not updated.
                            m_azEiids = zeiidsOld
                        Else
                            m_idUpdateCycleCache = ua.m_idCycle
                            Event_CacheUpdated()

                        End If

                    End If
                End If

            End If
        End If
        Return tr
    End Function
    Public Shared Function GetNextObserverKey() As String
        ' only use of this is to make the key reuseable so we dont trip some kind of memory leek error on hashtables
        ' that is a guess
        Static id As Integer
        id += 1
        Return id.ToString
    End Function

    Protected Function OnEndOfFlattenedSession_Try(ByVal e As GenericUI.CEventArgs_EndOfFlattenedSession, ByVal ua As calc.CUpdateArgs) As ETryOpenResult
        Dim tr As ETryOpenResult = ETryOpenResult.OK
        ' Stops at the first observer that reports NoReadableSession, and later observers are not
        ' told; other non-OK results are ignored.
        For Each fo As GenericUI.IFlattenedListObserver In m_zObservers
            If fo.Event_EndOfFlattenedSession_try(Me, e, ua) = ETryOpenResult.NoReadableSession Then
                tr = ETryOpenResult.NoReadableSession
                Exit For
            End If
        Next
        Return tr
    End Function
    Friend Sub RegisterObserver(ByVal fo As GenericUI.IFlattenedListObserver)
        m_zObservers.Add(fo, fo.p_sFlattenedObserverKey)
    End Sub
    Friend Sub UnRegisterObserver(ByVal fo As GenericUI.IFlattenedListObserver)
        ' Removal is by key, so Collection.Remove raises an error when the key was never
        ' registered.
        m_zObservers.Remove(fo.p_sFlattenedObserverKey)
    End Sub
End Class
End Namespace
