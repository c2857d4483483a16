Imports System.Collections.ObjectModel
Imports IXTETO.general
Imports IXTETO.Store.CStore

Namespace UI_DataDesign
Partial Friend Class CBluePrint

#Region "        ========================================================================================================> io"

    ''' <summary>
    ''' Layout: Int64 -1 marker, Int64 length, then enum images, element type images and views, each
    ''' item preceded by True and each list closed by False, then a root flag and, if True, the root
    ''' image. EnsurePopulated reads back in exactly this order.
    ''' </summary>
    Public Sub WriteToBw_io(ByVal store As IXTETO.Store.CStore, ByVal bw As System.IO.BinaryWriter)
        'we should write here are the Container B stuff that makes up the intellegence and not the data 
        ' we write Container A as well so that it can be captured quicky
        ' then we write container B in a Filtered fasion. 
        ' on load container B is materiazed in a filtered fasion.
        ' but if you execute 'all' data is available

        '--- identify
        bw.Write(-1L)
        '--- reserve Length and remember Position
        'write the undefined length here:
        Dim posLen As Long = bw.BaseStream.Position
        ' Placeholder patched at the end, so the base stream must support Seek.
        bw.Write(0L)

        'write all enum types
        Dim id As CEnumTypeId_Img 'Container B 
        For Each id In m_zEnumTypeImgs
            bw.Write(True)
            id.WriteToBw_io(bw)
        Next

        bw.Write(False)

        'write all element type major components
        Dim it As CElementTypeImg 'Container B 
        For Each it In m_zElementTypeImgs
            bw.Write(True)
            it.WriteToBw_io(bw)
        Next

        'write a View manager for each type in the dictionary, includes Dynst pseudo Et
        bw.Write(False)

        For Each cv As CElementView In m_zElementViews
            bw.Write(True)
            cv.WriteToBw_io(bw)
        Next

        bw.Write(False)

        If m_eimgRoot Is Nothing Then
            bw.Write(False)
        Else
            bw.Write(True)
            store.WriteElementImgToBwFile(m_eimgRoot, bw)
        End If

        '--- fill-in Length
        Dim posLenRet As Long = bw.BaseStream.Position
        'how long was it really
        Dim lenRet As Long = bw.BaseStream.Position - posLen
        ' The length counts from the start of its own 8-byte slot: a 100-byte body gives 108. Seek
        ' back, patch it, then return to the end so later writes append.
        bw.BaseStream.Seek(posLen, System.IO.SeekOrigin.Begin)
        bw.Write(lenRet)
        bw.BaseStream.Seek(posLenRet, System.IO.SeekOrigin.Begin)
    End Sub

#Region "            ========================================================================================================> Load "
    Public Function Load(ByVal br As System.IO.BinaryReader) As Boolean
        Dim bOk As Boolean = True
        Dim len As Long
        Try
            '--- identify
            len = br.ReadInt64
            ' A non-negative first value is itself the length of a block with no root section; -1
            ' marks the Extended layout, whose length follows.
            If len >= 0 Then
                m_buffer = ReadBlock(br, len)
                m_BufferType = EBufferType.JustTypesEnumsAndViews
                If m_buffer Is Nothing Then bOk = False
            Else
                Select Case len
                    Case -1
                        m_BufferType = EBufferType.Extended
                        len = br.ReadInt64
                        ' The stored length includes its own 8-byte slot.
                        m_buffer = ReadBlock(br, len - 8)
                        If m_buffer Is Nothing Then bOk = False
                    Case Else
                        bOk = False
                End Select
            End If
        Catch ex As System.IO.IOException
            bOk = False
        End Try
        Return bOk
    End Function

    ''' <summary>
    ''' Negative lengths give Nothing. On a seekable stream the length is clamped to what remains,
    ''' so a stated 500 with 200 bytes left reads 200. ReadBytes takes an Int32, hence the upper
    ''' limit.
    ''' </summary>
    Private Shared Function ReadBlock(ByVal br As System.IO.BinaryReader, ByVal len As Long) As Byte()
        If len < 0 Then Return Nothing
        If br.BaseStream.CanSeek Then
            Dim remaining As Long = Math.Max(br.BaseStream.Length - br.BaseStream.Position, 0L)
            If len > remaining Then len = remaining
        End If
        If len > Int32.MaxValue Then Return Nothing
        Return br.ReadBytes(CInt(len))
    End Function

    Public Function Load(ByVal sfile As String, ByRef sError As String) As Boolean
        Dim bOk As Boolean = True
        ' FileShare.None keeps others from opening the file while it is read.
        Dim fs As System.IO.FileStream = SafeOpenFileStream(sfile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None, sError)
        ' A non-empty sError on entry is treated as a failed open.
        If sError = "" And fs IsNot Nothing Then
            Dim br As New System.IO.BinaryReader(fs)
            Try
                bOk = Load(br)
            Catch ex As System.IO.IOException
                sError = SafeExMsg(ex, "Internal Error.")
                bOk = False
            End Try
            ' A failed close fails the load even though the block was read.
            If Not SafeCloseFileStream(fs) Then
                bOk = False
            End If
        Else
            bOk = False
        End If
        If Not bOk And sError = "" Then
            sError = "File access error."
        End If
        Return bOk
    End Function

    ''' <summary>
    ''' Needs m_buffer from a successful Load; a Nothing buffer makes the MemoryStream constructor
    ''' throw. Rebuilds all of Container B, discarding earlier contents.
    ''' </summary>
    Public Sub EnsurePopulated(ByVal store As Store.CStore)

        Dim bwms As New System.IO.MemoryStream(m_buffer)
        Dim br As New System.IO.BinaryReader(bwms)
        'moving to container B
        m_zEnumTypeImgs = New Collection '(Of CEnumTypeId_Img)
        m_zElementTypeImgs = New Collection '(Of CElementTypeImg)
        m_zElementViews = New List(Of CElementView)
        ' Reset so a buffer without a root section leaves no root from earlier state.
        m_eimgRoot = Nothing 'default non in scope

        While br.ReadBoolean
            m_zEnumTypeImgs.Add(New CEnumTypeId_Img(Nothing, br))
        End While

        While br.ReadBoolean
            m_zElementTypeImgs.Add(New CElementTypeImg(store, Nothing, br))
        End While

        While br.ReadBoolean
            m_zElementViews.Add(New CElementView(br))
        End While

        If m_BufferType = EBufferType.Extended Then
            'EBufferType.Extended means we save data definition information also
            If br.ReadBoolean Then
                m_eimgRoot = store.ReadElementImgFromBrFile(br, IXTETO.Store.CStore.ELocalityPolicy.LeaveAsItIs)
            End If
        End If

    End Sub
#End Region


#End Region


#Region "        ========================================================================================================> CBluePrint - Init "
    ''' <summary>
    ''' Captures the non-system enum and element types, a view entry per type still in the data
    ''' dictionary, and the root image only when zfdInclude is given.
    ''' </summary>
    Public Function Init_val(ByVal store As Store.CStore, ByVal zfdInclude As Collection(Of Element.CFieldDef)) As General.EOpenResult
        Dim eor As EOpenResult = EOpenResult.OK
        Dim dd As New CDataDictionaryImg(store.p_dd, store.m_dbs) 'Container C
        m_zEnumTypeImgs = New Collection '(Of CEnumTypeId_Img) 'Container B 
        m_zElementTypeImgs = New Collection '(Of CElemenTypeId_Img) 'Container B 
        dd.GetNonSystemComponents(m_zElementTypeImgs, m_zEnumTypeImgs)

		Dim det As Element.CDataBase = store.m_dbs
		Dim dataD As Element.CDataDictionary = det.m_DataDictionary
		Dim et As Element.CElementType

        'take all element types in this BluePr
        For Each ids As CElementTypeImg In m_zElementTypeImgs

            et = dataD.GetElementType(ids.m_uid)
            If et IsNot Nothing Then
                m_zElementViews.Add(New CElementView(store, et))
            End If

        Next ' ids As CElementTypeImg In m_zElementTypeImgs

        If zfdInclude IsNot Nothing Then
            eor = CreateImageOfRootTables_val(store, zfdInclude, m_eimgRoot)
        End If

        '--- OK
        Init_val = eor
    End Function

    ''' <summary>
    ''' Tries without a session first; on NoReadableSession it opens a read session, retries only
    ''' when fully connected, and always ends the session, a failed end turning the result into
    ''' GeneralFailure.
    ''' </summary>
    Public Function CreateImageOfRootTables_val(ByVal store As Store.CStore _
            , ByVal zfdInclude As Collection(Of Element.CFieldDef) _
            , ByRef eimgRootRet As Element.CElementImg) _
        As EOpenResult

        '--- try
        Dim tor As ETryOpenResult = CreateImageOfRootTables_try(store, zfdInclude, eimgRootRet)

        '--- If need be make a TS DB session, and try again
        If tor = ETryOpenResult.NoReadableSession Then
            Dim sid As Int32 = store.p_db.StartReadSession_att
            tor = idSessionToTor(sid)
            If tor = ETryOpenResult.OK Then
                If store.p_bFullyConnected Then
                    tor = CreateImageOfRootTables_try(store, zfdInclude, eimgRootRet)
                Else
                    tor = ETryOpenResult.Disconnected
                End If
                If Not store.p_db.EndReadSession_att(sid) Then
                    tor = ETryOpenResult.GeneralFailure
                End If
            End If
        End If

        '--- OK
        Return TorToEor(tor)

    End Function


    ''' <summary>
    ''' Opens each included field of the loaded root element, stopping at the first failure; the
    ''' image is built only if all opens succeeded, otherwise eimgRootRet is left as it was.
    ''' zfdInclude must not be Nothing.
    ''' </summary>
    Public Function CreateImageOfRootTables_try(ByVal store As Store.CStore _
            , ByVal zfdInclude As Collection(Of Element.CFieldDef) _
            , ByRef eimgRootRet As Element.CElementImg) _
        As ETryOpenResult
        Dim tor As ETryOpenResult = ETryOpenResult.OK

		If store.p_eUserObjectRoot IsNot Nothing Then
			Dim eiid As Element.CEIID = store.p_eUserObjectRoot.p_Eiid
			If eiid IsNot Nothing Then
				If eiid.p_bIsLoaded Then
					'--- load all root table chilren fields
					'    NOTE: we could make this more effecent by just making sure they we have the UID sets loaded (or one vector depending on what we load next)
					For Each rfd As Element.CFieldDef In zfdInclude
                        Dim fld As Element.CField = eiid.p_e.p_field(rfd.p_id)
                        If fld IsNot Nothing Then
                            tor = fld.EnsureOpen_try(True)
                            If tor <> ETryOpenResult.OK Then Exit For
                        End If
                    Next
                End If
            End If
        End If

        '--- make sure that we have all of the field images (if fields exist)
        If tor = ETryOpenResult.OK Then
            Dim zstr As New Collection
            For Each fd As Element.CFieldDef In zfdInclude
                ' Names are keys: a duplicate field name makes Collection.Add throw
                ' ArgumentException.
                zstr.Add(fd.p_sName, fd.p_sName)
            Next
            eimgRootRet = New Element.CElementImg(store.p_eUserObjectRoot, Element.EImgDepth.Deep, Element.EImgStength.Stronge, zstr)
        End If

        '--- ok
        Return tor

    End Function

#End Region

#Region "        ========================================================================================================> Lock and apply blue print to DB schema, ET.Description elements"
    '*** We need to sync with other stuff calling EnsureTypesAreBededIn_AW and store.EnumTypes
    Friend Function LockAndApply_val(ByVal store As Store.CStore, _
            ByRef sError As String, _
            ByVal LockDuringChange As ELockDuringChange, _
            ByRef ErrorDisplayedToUser As EErrorDisplayedToUser, _
            ByVal zCreatedImgs As Collection(Of Element.CCreatedImg)) As EOpenResult

        '--- tmp class
        Dim dd As New CDataDictionaryImg(store.p_dd, store.m_dbs) 'Container C 

        ' Stages run in order: merge components, apply schema changes, apply views in one write
        ' session, prune stale enum children, apply the root image. Each runs only while sError is
        ' empty; the caller holds the lock.
        Dim eor As EOpenResult = EOpenResult.OK
        '--- try
        If sError = "" Then
            '--- lock - first thing in every procedure (or somewhere before anything is done.)
            ' Done in CDataDesign_frm.mnu_ApplyChanges_Clk

            '--- merge and apply - the actual merge
            If sError = "" Then sError = dd.MergeComponents(m_zElementTypeImgs, m_zEnumTypeImgs)
            If sError = "" Then
                '--- apply components (sep out the jsut apply component above) - the actual appling of the changes
                If dd.ApplyChanges_Att_Vali(store, store.p_dd, Element.EVolume.Load, ErrorDisplayedToUser) <> EOpenResult.OK Then
                    '--- change compination object has already done its error reporting.
                    sError = "Error During Merge" 'select what kind of error is to be report to caller
                End If
            End If
            If sError = "" Then
                '--- apply View change - the actual applying of the changes
                '--- for each change set
                '--- make a transaction just to make sure nothing really bad happens in the diplsayt shema
                Dim sid As Int32 = store.m_dbs.StartWriteSession(True) 'ignoring tor for now
                eor = idSessionToEor(sid)
                If eor = EOpenResult.OK Then

                    '--- make sure all of the types needed are in the views database
                    store.EnsureTypesAreBededIn_AW()

                    '--- update the tables in the DB to represent the Container B, not reflected into the display data base
                    For Each cet As CElementView In m_zElementViews
                        '--- parsing error for which the display management opject has dissed about, so declare a FAIL
                        eor = cet.Apply_AW(store, sError)
                        ' The first failing view stops the rest; the write session is still ended.
                        If eor <> EOpenResult.OK Then
                            Exit For
                        End If
                    Next '  As cet As CElementView In m_zElementViews

                    '--- done with transaction
                    If Not store.m_dbs.EndWriteSession(sid) Then eor = EOpenResult.Disconnected ' just ignore

                End If 'eor = EOpenResult.OK then

                '--- Add new data elements
                If eor = EOpenResult.OK AndAlso m_eimgRoot IsNot Nothing Then
                    '/--- this originally was put in place for exceptionally orphanded imgs
                    ' but has incidently also prevent enum entries that would fail to load on materiealization
                    For Each efi As Element.CFieldImg In m_eimgRoot.m_zFieldImgs
                        ' Only component reference fields hold child images that can be
                        ' enumeration entries.
                        If efi.p_st = Element.EStorageType.EiidCompRef Then
                            ' Removals are collected and done after the loop, since removing from
                            ' m_zChildren while iterating it would break the For Each.
                            Dim zNotThereAnyMore As New Collection(Of Element.CElementImg)
                            For Each eimg As Element.CElementImg In efi.m_zChildren
                                Dim et As Element.CElementType = store.p_db.GetElememtType(eimg.m_uidElementType)
                                If et.p_Flags And Calc.EObjDefFlags.Enumeration Then
                                    Dim fin As Element.CFieldImg = eimg(Element.ECompFieldIds.ShortName)
                                    Dim fix As Element.CFieldImg = eimg(Element.ECompFieldIds.XId)
                                    If fin IsNot Nothing And fix IsNot Nothing Then
                                        Dim mr As Calc.IObj = store.GetEnumRef(eimg.m_uidElementType, CInt(fix.m_i64), fin.m_s)
                                        ' The entry no longer resolves in the store by type, XId
                                        ' and name, so it is dropped rather than created and
                                        ' failing to load.
                                        If mr Is Nothing Then
                                            zNotThereAnyMore.Add(eimg)
                                        End If
                                    End If
                                End If
                            Next
                            For Each eimg As Element.CElementImg In zNotThereAnyMore
                                efi.m_zChildren.Remove(eimg)
                            Next
                        End If
                    Next
                    eor = store.ApplyImageChilrenToRootAndEnsureCalcs(m_eimgRoot, zCreatedImgs)
                End If
            End If
        End If

        '--- ok
        If eor <> EOpenResult.OK And sError = "" Then
            ' A failure always carries a message and a message always forces GeneralFailure; a
            ' non-empty sError on entry skips every stage.
            sError = "Disk Error"
        ElseIf eor = EOpenResult.OK And sError <> "" Then
            eor = EOpenResult.GeneralFailure
        End If

        '--- ok
        Return eor

    End Function
#End Region

End Class

End Namespace
