Imports IXTETO.Element
Imports IXTETO.general

Namespace Store
    ''' <summary>
    ''' CManageAction keeps the elements of a managed field in step with the entries of its feeder
    ''' fields, holding one element per feeder combination, keyed by the unique ids its A and B
    ''' reference fields point to.
    ''' </summary>
    Friend Class CManageAction
        ''' <summary>
        ''' Keeps, under their keys and across calls on this instance, the images of elements that
        ''' Review_AW deleted. A combination that reappears later is recreated from its old image
        ''' instead of a blank one.
        ''' </summary>
        Private m_zDeletedImgs As New Collection
        Private m_fParent As IXTETO.Element.CField
        Private m_store As CStore

        Public Sub New(ByVal store As CStore, ByVal fParent As IXTETO.Element.CField)
            m_fParent = fParent
            m_store = store
        End Sub

        ''' <summary>
        ''' Returns True when the field is not valid, when nothing needs to change, or when every
        ''' step succeeds. It returns False as soon as opening the field or a feeder, deleting an
        ''' element, or creating one fails.
        ''' </summary>
        Public Function Review_AW() As Boolean
            Dim bOk As Boolean = True
            Dim eRoot As CElement = m_store.p_eUserObjectRoot
            If m_fParent.p_bIsVallid() Then
                Dim etRef As CElementType = m_fParent.p_FieldDef.p_etRefType
                bOk = m_fParent.EnsureOpen_try(False) = ETryOpenResult.OK
                If bOk Then
                    Dim eiidParent As CEIID = m_fParent.p_eiidParent
                    If modElement.IsEiidOccupied(eiidParent) Then
                        Dim eParent As CElement = eiidParent.p_e
                        Dim fFeederX, fFeederY As CField
                        Dim fdesc As CFieldDesc = m_fParent.p_FieldDef.m_fielddesc
                        fFeederX = Nothing
                        fFeederY = Nothing
                        ' A feeder is read from the user-object root when its axis is absolute and
                        ' from the element that owns the managed field otherwise, as
                        ' CManDesc.MakeManDescFromFd does with markers.
                        If fdesc.m_fidFeederX <> 0 Then
                            If fdesc.m_ManProp.m_bFeederXAbs Then
                                fFeederX = eRoot.p_field(fdesc.m_fidFeederX)
                            Else
                                fFeederX = eParent.p_field(fdesc.m_fidFeederX)
                            End If
                        End If
                        If fdesc.m_fidFeederY <> 0 Then
                            If fdesc.m_ManProp.m_bFeederYAbs Then
                                fFeederY = eRoot.p_field(fdesc.m_fidFeederY)
                            Else
                                fFeederY = eParent.p_field(fdesc.m_fidFeederY)
                            End If
                        End If
                        If fFeederX IsNot Nothing Then
                            bOk = fFeederX.EnsureOpen_try(False) = ETryOpenResult.OK
                        End If
                        ' The Y feeder is opened only if X opened or was absent, so a failure on X
                        ' is not overwritten by a later success.
                        If Not (fFeederY Is Nothing) And bOk Then
                            bOk = fFeederY.EnsureOpen_try(False) = ETryOpenResult.OK
                        End If
                        If bOk Then

                        Dim sKey As String
                        Dim zNew, zExist As Collection
                        Dim zToDelete As New Collection
                        zExist = New Collection
                        Dim eiid As CEIID
                        ' Each existing element is keyed from its MngdRefA and MngdRefB values,
                        ' for example "12.40"; the key "." means both references are empty. The
                        ' first element with a key is kept in zExist, and later elements with the
                        ' same key, as well as elements keyed ".", go to zToDelete.
                        For Each eiid In m_fParent.m_zeiidList
                            sKey = MakeKey(eiid, fdesc.m_fidMngdRefA, fdesc.m_fidMngdRefB)
                            If sKey <> "." Then
                                If Not zExist.Contains(sKey) Then
                                    zExist.Add(New CExists(eiid, sKey), sKey)
                                Else
                                    zToDelete.Add(eiid)
                                End If
                            Else
                                zToDelete.Add(eiid)
                            End If
                        Next

                        zNew = New Collection
                        Dim eiidOnlyB, eiidA, eiidB As CEIID
                        ' Combinations are generated only when a Y feeder exists. With no X
                        ' feeder, each Y entry is paired with Nothing, giving keys such as ".40";
                        ' with both feeders, every X entry is paired with every Y entry, so 3 X
                        ' entries and 2 Y entries give 6 pairs. With no Y feeder, zNew stays empty
                        ' and every keyed element remains in zExist.
                        If fFeederY IsNot Nothing Then
                            If fFeederX Is Nothing Then
                                For Each eiidOnlyB In fFeederY.m_zeiidAparantList
                                    Process(Nothing, eiidOnlyB, zExist, zNew)
                                Next
                            Else
                                For Each eiidA In fFeederX.m_zeiidAparantList
                                    For Each eiidB In fFeederY.m_zeiidAparantList
                                        Process(eiidA, eiidB, zExist, zNew)
                                    Next
                                Next
                            End If
                        End If

                        Dim eiidDel As CEIID
                        Dim exists As CExists
                        Dim img As CElementImg
                        Dim imgDeleted As CElementImg = Nothing
                        Dim pair As CPair
                        Dim fimgA, fimgB As CFieldImg
                        ' Duplicate and unkeyed elements are deleted without keeping their images.
                        For Each eiidDel In zToDelete
                            CActionElement.DeleteEiidWithImage_val(eiidDel, 0, Nothing, Nothing)
                        Next
                        ' After Process has run, zExist holds only elements whose combination no
                        ' longer occurs. Each one is deleted and its image is stored under its
                        ' key, replacing any older image for that key; the first failed deletion
                        ' stops the loop.
                        For Each exists In zExist
                            If m_zDeletedImgs.Contains(exists.m_sKey) Then
                                m_zDeletedImgs.Remove(exists.m_sKey)
                            End If
                            bOk = CActionElement.DeleteEiidWithImage_val(exists.m_eiid, 0, imgDeleted, Nothing) = EOpenResult.OK
                            If Not bOk Then
                                Exit For
                            End If
                            m_zDeletedImgs.Add(imgDeleted, exists.m_sKey)
                        Next

                        ' Sparse fields only have elements removed here, never added. For each new
                        ' pair, an image cached from an earlier deletion is reused; otherwise a
                        ' fresh image of the reference type is built, with the A and B fields set
                        ' to whichever sides of the pair are not empty.
                        If Not fdesc.m_ManProp.m_bSparse Then
                            For Each pair In zNew
                                sKey = MakeKey(pair.m_eiidA, pair.m_eiidB)
                                img = Nothing
                                If m_zDeletedImgs.Contains(sKey) Then
                                    img = CType(m_zDeletedImgs(sKey), CElementImg)
                                Else
                                    img = New CElementImg(etRef)
                                    fimgA = Nothing
                                    If fdesc.m_fidMngdRefA <> 0 Then
                                        fimgA = img(fdesc.m_fidMngdRefA)
                                    End If
                                    fimgB = Nothing
                                    If fdesc.m_fidMngdRefB <> 0 Then
                                        fimgB = img(fdesc.m_fidMngdRefB)
                                    End If
                                    If Not (fimgA Is Nothing) And Not modElement.IsEiidEmptyOrNothing(pair.m_eiidA) Then
                                        fimgA.SetAgrRef(pair.m_eiidA)
                                    End If
                                    If Not (fimgB Is Nothing) And Not modElement.IsEiidEmptyOrNothing(pair.m_eiidB) Then
                                        fimgB.SetAgrRef(pair.m_eiidB)
                                    End If
                                End If
                                If img IsNot Nothing Then
                                    ' If creating an element fails, the loop stops and Review_AW
                                    ' returns False.
                                    If CActionElement_New.CreateNewElement_AW_ex(img, eiidParent, m_fParent.p_fid, -999, Nothing, Nothing, 0) Is Nothing Then
                                        bOk = False
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        End If
                    End If
                End If
            End If
            Return bOk
        End Function

        ''' <summary>
        ''' Removing a pair's key from zExist marks the matching existing element as still wanted; a
        ''' key that no element has is queued in zNew. A pair whose key is "." leads to a call to
        ''' modGeneral.gStop.
        ''' </summary>
        Public Sub Process(ByVal eiidA As CEIID, ByVal eiidB As CEIID, ByVal zExist As Collection, ByVal zNew As Collection)
            Dim sKey As String = MakeKey(eiidA, eiidB)
            If sKey <> "." Then
                If zExist.Contains(sKey) Then
                    zExist.Remove(sKey)
                Else
                    zNew.Add(New CPair(eiidA, eiidB), sKey)
                End If
            Else
                modGeneral.gStop()
            End If
        End Sub

        ''' <summary>
        ''' Reads the aggregate references held in fields fidA and fidB of the element; an id of 0
        ''' leaves that side Nothing.
        ''' </summary>
        Private Function MakeKey(ByVal eiid As CEIID, ByVal fidA As Integer, ByVal fidB As Integer) As String
            Dim eiidA As CEIID = Nothing
            If fidA <> 0 Then
                eiidA = eiid.p_e.p_fval_AgrRef(fidA)
            End If
            Dim eiidB As CEIID = Nothing
            If fidB <> 0 Then
                eiidB = eiid.p_e.p_fval_AgrRef(fidB)
            End If
            Return MakeKey(eiidA, eiidB)
        End Function

        ''' <summary>
        ''' Builds the key as the unique id of A, a dot, then the unique id of B, leaving an empty
        ''' side blank: A=12 with B=Nothing gives "12.".
        ''' </summary>
        Private Function MakeKey(ByVal eiidA As CEIID, ByVal eiidB As CEIID) As String
            Dim sKey As String = ""
            If modElement.IsEiidNotEmpty(eiidA) Then
                sKey &= eiidA.p_iUniqueID.ToString()
            End If
            sKey &= "."
            If modElement.IsEiidNotEmpty(eiidB) Then
                sKey &= eiidB.p_iUniqueID.ToString()
            End If
            Return sKey
        End Function

        ''' <summary>
        ''' A feeder combination that is waiting for a new element; either side may be Nothing.
        ''' </summary>
        Private Class CPair
            Friend m_eiidA As CEIID
            Friend m_eiidB As CEIID

            Public Sub New(ByVal eiidA As CEIID, ByVal eiidB As CEIID)
                m_eiidA = eiidA
                m_eiidB = eiidB
            End Sub
        End Class

        ''' <summary>
        ''' An existing element together with its key, so that after deletion its image can be
        ''' stored under that key.
        ''' </summary>
        Friend Class CExists
            Friend m_eiid As CEIID
            Friend m_sKey As String

            Public Sub New(ByVal eiid As CEIID, ByVal sKey As String)
                m_eiid = eiid
                m_sKey = sKey
            End Sub
        End Class
    End Class
End Namespace
