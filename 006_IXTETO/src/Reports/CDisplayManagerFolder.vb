' Caches what a folder element in the store holds: display managers, keyed by the string id of the
' element type they serve, and named location shortcuts. BringUpToDate_AR rebuilds both caches
' from the element's 'managers' and 'Locations' fields. It also records the element's local update
' version, which EnsureUptoDate_AssumeRead compares to decide whether to reload. The Att_ methods
' change the stored locations inside write sessions and report an EOpenResult, refreshing and
' re-checking the cache once a session is open.
Imports IXTETO.General
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.UI_General
Namespace Reports

Class CDisplayManagerFolder
    Private m_eiidDisplayManagerFolder As CEIID
    Private m_store As CStore
    Private m_Globality As EGlobality = EGlobality.Ambiguous
    ''' <summary>
    ''' Version of the folder element seen at the last reload; a mismatch triggers the next reload.
    ''' </summary>
    Private m_iLocalUpdateVersion As Integer
    ''' <summary>
    ''' Keyed by the idElementType text of each manager element. CHashtable.Add takes the value
    ''' first and the key second.
    ''' </summary>
    Private m_zDisplayManagers As New CHashtable
    Private m_zLocations As New CHashtable

    Friend ReadOnly Property p_iLocalUpdateVersion() As Integer
        Get
            Return m_iLocalUpdateVersion
        End Get
    End Property

    ''' <summary>
    ''' BringUpToDate_AR swaps in a new table on each reload, so a reference kept from here goes
    ''' stale after one.
    ''' </summary>
    Friend ReadOnly Property p_zLocations() As CHashtable
        Get
            Return m_zLocations
        End Get
    End Property

#Disable Warning BC42105, BC42107 'Function doesn't return a value on all code paths
    Public Sub New(ByVal store As CStore, ByVal eiidDisplayManagerFolder As CEIID, ByVal globality As EGlobality)
        m_store = store
        m_eiidDisplayManagerFolder = eiidDisplayManagerFolder
        m_Globality = globality
        ' Both caches are filled here, before the object is first used.
        BringUpToDate_AR()

    End Sub

#Enable Warning BC42105, BC42107 'Function doesn't return a value on all code paths


    Friend Function Att_EnsureClear() As EOpenResult
        Dim eor As EOpenResult = EOpenResult.OK
        If m_zLocations.Count > 0 Then
            Dim itrans As Integer
            Dim l As CLocation
            ' Names are copied out first because each deletion refreshes the cache, which can
            ' replace m_zLocations while it would still be enumerated.
            Dim zToBeRemovedList As New Collection
            Dim sName As String
            Dim ie As IDictionaryEnumerator

            ie = m_zLocations.GetEnumerator
            While ie.MoveNext
                l = DirectCast(ie.Current, CLocation)
                zToBeRemovedList.Add(l.m_sName)
            End While

            ' One write session wraps every deletion, and each inner call opens its own session as
            ' well. A positive id means the session opened; anything else is turned into the
            ' result. A Disconnected deletion stops the loop, but the session is still ended.
            itrans = Me.m_store.m_dbs.StartWriteSession(True)
            If itrans > 0 Then
                For Each sName In zToBeRemovedList
                    eor = Att_EnsureEiidIsNotInLocationsList_Val(sName)
                    If eor = EOpenResult.Disconnected Then
                        Exit For
                    End If
                Next
                If Not Me.m_store.m_dbs.EndWriteSession(itrans) Then
                    eor = EOpenResult.Disconnected
                End If
            Else
                eor = modSession.idSessionToEor(itrans)
            End If
        End If
        Return eor
    End Function
    Friend Function Att_EnsureEiidIsNotInLocationsList_Val(ByVal sLocation As String) As EOpenResult
        Dim eor As EOpenResult = EOpenResult.OK
        ' The cached table is checked first, so an absent name costs no write session.
        If Me.m_zLocations.ContainsKey(sLocation) Then

            Dim itrans As Integer
            itrans = m_store.m_dbs.StartWriteSession(True)
            eor = modSession.idSessionToEor(itrans)
            If eor = EOpenResult.OK Then
                If m_eiidDisplayManagerFolder.p_bIsOccupied Then
                    EnsureUptoDate_AssumeRead()
                    ' Checked again after refreshing, since the stored locations may differ from
                    ' what the cache held. If the name is gone, or no child matches it, the result
                    ' stays OK.
                    If m_zLocations.ContainsKey(sLocation) Then
                        Dim fLocations As CField
                        gAssert(m_eiidDisplayManagerFolder.p_bIsOccupied)
                        If m_eiidDisplayManagerFolder.p_bIsOccupied Then
                            fLocations = m_eiidDisplayManagerFolder.p_e.p_field("Locations")
                            gAssert(fLocations IsNot Nothing)
                            If fLocations IsNot Nothing Then
                                gAssert(fLocations.m_bOpen)
                                fLocations.EnsureOpen_try(False)
                                ' The child is found by its stored name field, and its deletion
                                ' result becomes the method's result.
                                Dim eLocation As CElement = fLocations.GetChild(sLocation, m_store.p_fidLocation_Name)
                                If eLocation IsNot Nothing Then
                                    eor = eLocation.Delete_AW()
                                End If
                            End If
                        End If
                    End If
                Else
                    eor = EOpenResult.GeneralFailure
                End If
                If Not Me.m_store.m_dbs.EndWriteSession(itrans) Then
                    eor = EOpenResult.Disconnected
                End If
            End If
        End If
        Return eor
    End Function

    Friend Function Att_EnsureEiidIsInLocationsList_Val(ByVal eiid As CEIID, ByVal sName As String) As EOpenResult
        Dim sMsg As String = ""
        ' The tree address is computed from eiid, used as both target and root, before any check.
        ' It is later stored in the new location's Address field.
        Dim sTreeAddress As String = EiidTargetAndSubFieldDefAndEiidRootToTreeAddress(eiid, Nothing, eiid)
        Dim tor As ETryOpenResult

        '-----------------------------------------
        'What we are doing here is seeing if the eiid is not already in the list

        If Me.m_zLocations.ContainsKey(sName) Then
            tor = ETryOpenResult.GeneralFailure
            sMsg = "That location is already in the Shortcuts list"
        Else
            Dim itrans As Integer
            itrans = m_store.m_dbs.StartWriteSession(True)
            tor = modSession.idSessionToTor(itrans)
            If tor = ETryOpenResult.OK Then
                If m_eiidDisplayManagerFolder.p_bIsOccupied Then
                    EnsureUptoDate_AssumeRead()
                    ' Duplicates are rejected twice: against the cache, and again after refreshing
                    ' inside the session.
                    If m_zLocations.ContainsKey(sName) Then
                        tor = ETryOpenResult.GeneralFailure
                        sMsg = "That Shortcut is already in the Locations list."
                    Else
                        If m_eiidDisplayManagerFolder.p_bIsOccupied Then
                            ' The new child is not added to m_zLocations here; it shows up only
                            ' after a later reload.
                            Dim eLocation As CElement = m_eiidDisplayManagerFolder.p_e.CreateNewChildElement_AW(m_store.p_etLocation, "Locations", -999)
                            If eLocation IsNot Nothing Then
                                eLocation.p_fval_str("Name") = sName
                                eLocation.p_fval_str("Address") = sTreeAddress
                            Else
                                tor = ETryOpenResult.GeneralFailure
                                sMsg = "Unknown problem."
                            End If
                        Else
                            tor = ETryOpenResult.GeneralFailure
                            sMsg = "Unknown problem."
                        End If
                    End If
                Else
                    tor = ETryOpenResult.GeneralFailure
                    sMsg = "Display manager element unloaded unexpectedly."
                End If
                If Not Me.m_store.m_dbs.EndWriteSession(itrans) Then
                    tor = ETryOpenResult.GeneralFailure
                    sMsg = "Disk access error."
                End If
            Else
                sMsg = "Disk access error."
            End If
        End If
        ' A message box appears only for failures that set a message, and the result is converted
        ' with TorToEor.
        If sMsg <> "" And tor = ETryOpenResult.GeneralFailure Then
            MyMsgBox(sMsg, MsgBoxStyle.OkOnly, "Unable to add Shortcut to the locations list.", Nothing)
        End If
        Return TorToEor(tor)
    End Function

    ''' <summary>
    ''' Reloads only when the element is present and its version differs from the one last recorded.
    ''' </summary>
    Friend Sub EnsureUptoDate_AssumeRead()
        If m_eiidDisplayManagerFolder.p_bIsOccupied Then
            If m_eiidDisplayManagerFolder.p_e.p_iLocalUpdateVersion <> m_iLocalUpdateVersion Then
                BringUpToDate_AR()
            End If
        End If
    End Sub

    Private Sub BringUpToDate_AR()
        Dim vDisplayManangerRemovalList As Collection
        Dim dm As CDisplayManager

        Dim tor As ETryOpenResult = ETryOpenResult.OK
        m_iLocalUpdateVersion = m_eiidDisplayManagerFolder.p_e.p_iLocalUpdateVersion
        If m_eiidDisplayManagerFolder.p_bIsOccupied Then
            Dim fManagers As CField
            fManagers = m_eiidDisplayManagerFolder.p_e.p_field("managers")
            gAssert(fManagers IsNot Nothing)
            If fManagers IsNot Nothing Then
                tor = fManagers.EnsureOpen_try(True)


                Dim eiidManager As CEIID
                Dim sidElementType As String
                Dim dm1 As CDisplayManager
                If tor = ETryOpenResult.OK Then
                    ' Managers already cached are refreshed. New ones are added only when Init
                    ' succeeds, so a failed one is tried again on the next reload.
                    For Each eiidManager In fManagers.m_zeiidList
                        sidElementType = eiidManager.p_e.p_fval_str("idElementType")
                        If Not m_zDisplayManagers.ContainsKey(sidElementType) Then
                            dm1 = New CDisplayManager(m_store, m_Globality)
                            If dm1.Init(eiidManager) Then
                                m_zDisplayManagers.Add(dm1, sidElementType)
                            End If
                        Else
                            dm = DirectCast(m_zDisplayManagers.Item(sidElementType), CDisplayManager)
                            dm.BringUpToDate_AR()
                        End If
                    Next
                End If
            Else
                tor = ETryOpenResult.GeneralFailure
            End If

            Dim fLocationss As CField
            fLocationss = m_eiidDisplayManagerFolder.p_e.p_field("Locations")
            gAssert(fLocationss IsNot Nothing)
            If fLocationss IsNot Nothing Then
                tor = fLocationss.EnsureOpen_try(True)

                If tor = ETryOpenResult.OK Then

                    Dim eiid As CEIID
                    Dim l As CLocation
                    ' Locations are rebuilt from scratch each time, unlike managers, so removed
                    ' shortcuts disappear from the cache.
                    m_zLocations = New CHashtable
                    For Each eiid In fLocationss.m_zeiidList
                        l = New CLocation(eiid)
                        m_zLocations.Add(l, l.m_sName)
                    Next
                End If
            Else
                tor = ETryOpenResult.GeneralFailure
            End If
        Else
            tor = ETryOpenResult.GeneralFailure
        End If


        ' Invalid managers are gathered first and removed after the loop, so the table isn't
        ' changed while it is enumerated. Removal uses each manager's own key.
        vDisplayManangerRemovalList = New Collection
        Dim ie As IDictionaryEnumerator = m_zDisplayManagers.GetEnumerator
        While ie.MoveNext
            dm = DirectCast(ie.Current, CDisplayManager)
            If dm.p_bIsVallid Then
                dm.BringUpToDate_AR()
            Else
                vDisplayManangerRemovalList.Add(dm)
            End If
        End While
        For Each dm In vDisplayManangerRemovalList
            m_zDisplayManagers.Remove(dm.p_skey)
        Next

    End Sub

    Friend Function GetDisplayManager(ByVal etContext As CElementType, ByVal tme As ETypeMagangerEnsurance) As CDisplayManager
        ' Uses the same uid string that EnsureDisplayManager_AssumeWrite writes as idElementType,
        ' so both find the same entry.
        Dim dm As CDisplayManager = DirectCast(m_zDisplayManagers.Item(etContext.m_uid.ToString), CDisplayManager)
        Return dm
    End Function

    Friend Sub EnsureDisplayManager_AssumeWrite(ByVal etContext As CElementType, ByVal tme As ETypeMagangerEnsurance, ByRef Ret As CDisplayManager)
        Dim eor As EOpenResult = EOpenResult.OK
        Dim dm As CDisplayManager

        dm = DirectCast(m_zDisplayManagers.Item(etContext.m_uid.ToString), CDisplayManager)
        ' A manager element is created only when none is cached and tme asks for creation. Writing
        ' idElementType keeps the key stable for the reload in BringUpToDate_AR. No write session
        ' is opened here, unlike the Att_ methods.
        If dm Is Nothing And tme = ETypeMagangerEnsurance.Create Then
            Dim etManagerType As CElementType = m_store.p_etDisplayManager
            Dim eManager As CElement = m_eiidDisplayManagerFolder.p_e.CreateNewChildElement_AW(etManagerType, "managers", -999)
            If eManager IsNot Nothing Then
                eManager.p_fval_str("idElementType") = etContext.m_uid.ToString
                dm = New CDisplayManager(m_store, m_Globality)
                If dm.Init(eManager.p_Eiid) Then
                    m_zDisplayManagers.Add(dm, dm.p_skey)
                End If
            End If
        End If
        If eor = EOpenResult.OK Then
            Ret = dm
        End If
    End Sub

End Class
End Namespace
