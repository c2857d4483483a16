' Converts between element identities and the text addresses used in links, and turns a target
' into a tree expansion path. An element address is "typeUid,rec,uniqueId". A display address adds
' "/" and an optional "typeId,fieldId" sub-target, and a tree address may append "+" and a root
' element address. A link puts a command such as open and a colon in front. The builders join
' these pieces and the parsers split them apart again with SplitAtChar, returning Nothing when a
' piece does not resolve.
Option Strict Off
Option Explicit On
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.Storage
Imports IXTETO.UI_NodeTree
Imports VB = Microsoft.VisualBasic
Namespace Store
Module modLink
    Public Enum ELinkType
        AsRoot = 0
        WithExistingRoot = 1
    End Enum

    Friend Const k_sLink_Open As String = "open"
    Friend Const k_sLink_Help As String = "help"
    Friend Const k_sLink_Cmd As String = "cmd"
    Friend k_cLink_CommandSeparator As Char = ":"
    Friend k_cAddress_Separator As Char = ","

    ''' <summary>
    ''' Builds an open link. With AsRoot the element is also its own tree root, so element 12,3,45
    ''' gives "open:12,3,45/+12,3,45", while WithExistingRoot gives "open:12,3,45/".
    ''' </summary>
    Friend Function EiidToLink(ByVal eiid As CEIID, ByVal LinkType As ELinkType) As String
        Dim eTreeRoot As CEIID = Nothing
        If LinkType = ELinkType.AsRoot Then
            eTreeRoot = eiid
        End If
        Dim sTreeAddress As String = EiidTargetAndSubFieldDefAndEiidRootToTreeAddress(eiid, Nothing, eTreeRoot)
        Return CommandAndArgIntoLink(k_sLink_Open, sTreeAddress)

    End Function


    ''' <summary>
    ''' Uses the function name as the running result. A load failure is returned as it is, an
    ''' unoccupied target gives GeneralFailure, and Target_Tre_Ret is set only on success.
    ''' </summary>
    Friend Function MakeTreTargetFromTarget_try(ByVal store As CStore, ByVal target As CTarget, ByRef Target_Tre_Ret As CTarget_Tre) As ETryOpenResult 'Return true if succeeds and TreTarget contains coherent target tree.
        MakeTreTargetFromTarget_try = ETryOpenResult.OK
        Dim Target_Tre As New CTarget_Tre


        Dim eiid As CEIID = target.m_eiidTarget
        If MakeTreTargetFromTarget_try = ETryOpenResult.OK Then
            MakeTreTargetFromTarget_try = eiid.EnsureLoaded_try(ECacheOlderSiblngs.No, Nothing, Nothing)
        End If

        If MakeTreTargetFromTarget_try = ETryOpenResult.OK Then
            If (target.m_eiidTarget.p_bIsOccupied) Then
                Target_Tre.m_eiidTarget = target.m_eiidTarget
                Dim zPath As New Collection
                Dim e As CElement


                e = target.m_eiidTarget.p_e
                ' Climbs through the parents from the target, recording each visited element as
                ' the root. The climb stops at the target's own root or at the store's user object
                ' root, which stays as the root and is not added to the path.
                Do While e IsNot Nothing
                    Target_Tre.m_eiidRoot = e.p_Eiid
                    If e Is target.m_eiidRoot.p_e Or e Is store.p_eUserObjectRoot Then Exit Do
                    ' Inserting at position 1 puts each ancestor ahead of its descendants, so the
                    ' path runs from just below the root down to the target.
                    If zPath.Count = 0 Then
                        zPath.Add(e)
                    Else
                        zPath.Add(e, , 1)
                    End If

                    e = e.p_eParent
                Loop

                Target_Tre.m_treTarget = New CTreeExpansionRec(EiidToNodeID(Target_Tre.m_eiidRoot), False)
                Dim tre As CTreeExpansionRec = Target_Tre.m_treTarget

                'Set contents of treTarget to eiid path including target root and target EIID.
                For Each e In zPath
                    If e.p_fContainer IsNot Nothing Then
                        tre = tre.AddSubNode(FieldToNodeID(e.p_fContainer), False)
                    End If
                    tre = tre.AddSubNode(EiidToNodeID(e.p_Eiid), False)
                Next e

                'Set treTarget within contents of treTarget to target within target eiid
                If target.m_fdSubTarget IsNot Nothing Then
                    tre = tre.AddSubNode(target.m_fdSubTarget.p_id.ToString, False)
                    tre.m_bSelected = True
                Else
                    tre.m_bSelected = True
                End If
                Target_Tre_Ret = Target_Tre
            Else
                MakeTreTargetFromTarget_try = ETryOpenResult.GeneralFailure
            End If
        End If
    End Function


    Friend Function EiidToNodeID(ByVal eiid As CEIID) As String
        Return eiid.p_sLocalInstKey
    End Function

    Friend Function FieldToNodeID(ByVal f As CField) As String
        Return f.m_pd.m_fid.ToString
    End Function

    Friend Function EiidAndFieldDefToDisplayAddress(ByVal eiidTarget As CEIID, ByVal fdSubTarget As IPropDef) As String
        Dim s As String = EiidToEiidAddress(eiidTarget)
        s &= "/"
        ' The sub-target part is added only for a given field definition on a non-empty element;
        ' otherwise the address ends with a bare "/".
        If (fdSubTarget IsNot Nothing) And (Not IsEiidEmptyOrNothing(eiidTarget)) Then
            s &= FieldDefToFieldDefAddress(eiidTarget.p_et, fdSubTarget)
        End If
        Return s
    End Function

    Friend Function DisplayAddressAndEiidRootToTreeAddress(ByVal sDisplayAddress As String, ByVal eiidRoot As CEIID) As String
        If eiidRoot IsNot Nothing Then Return sDisplayAddress & "+" & EiidToEiidAddress(eiidRoot)
        Return sDisplayAddress
    End Function

    Friend Function EiidTargetAndSubFieldDefAndEiidRootToTreeAddress(ByVal eiidTarget As CEIID, ByVal fdSubTarget As IPropDef, ByVal eiidTreeRoot As CEIID) As String
        Dim sDisplayAddress As String = EiidAndFieldDefToDisplayAddress(eiidTarget, fdSubTarget)
        Return DisplayAddressAndEiidRootToTreeAddress(sDisplayAddress, eiidTreeRoot)
    End Function

    Friend Function TargetToTreeAddress(ByVal target As CTarget) As String
        Return EiidTargetAndSubFieldDefAndEiidRootToTreeAddress(target.m_eiidTarget, target.m_fdSubTarget, target.m_eiidRoot)
    End Function

    ''' <summary>
    ''' Reverses TargetToTreeAddress: splits at the first "+" for the root address, then at the
    ''' first "/" for the sub-target. Returns Nothing when the element address does not resolve; the
    ''' root and sub-target stay Nothing when their separators are absent.
    ''' </summary>
    Friend Function TreeAddressToTarget(ByVal db As CDataBase, ByVal sTreeAddress As String) As CTarget
        'break down sAddress in EiidAddress and sSubTargetDefAddress
        Dim sDisplayAddress As String
        Dim sRootEiidAddress As String = Nothing
        sTreeAddress = sTreeAddress.Trim
        sDisplayAddress = SplitAtChar(sTreeAddress, "+"c, sRootEiidAddress)
        Dim sEiidAddress As String
        Dim sSubTargetDefAddress As String = Nothing
        sEiidAddress = SplitAtChar(sDisplayAddress, "/"c, sSubTargetDefAddress).Trim
        Dim target As New CTarget
        target.m_eiidTarget = EiidAddressToEiid(db, sEiidAddress)
        If target.m_eiidTarget IsNot Nothing Then
            If sSubTargetDefAddress IsNot Nothing Then target.m_fdSubTarget = FieldDefAddressToFieldDef(target.m_eiidTarget.p_et, sSubTargetDefAddress)
            If sRootEiidAddress IsNot Nothing Then target.m_eiidRoot = EiidAddressToEiid(db, sRootEiidAddress)
            Return target
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gives "typeId,fieldId", or an empty string when either definition is Nothing.
    ''' </summary>
    Friend Function FieldDefToFieldDefAddress(ByVal odParent As IObjDef, ByVal fdSubTarget As IPropDef) As String
        If (odParent IsNot Nothing) And (fdSubTarget IsNot Nothing) Then
            Return odParent.p_id.ToString & "," & fdSubTarget.p_id.ToString
        End If
        Return ""
    End Function

    Friend Function RcldToRcldAddress(ByVal rcld As CRecursiveCompListDef) As String
        Return rcld.p_uidRefType.ToString & "," & rcld.p_sNodeId
    End Function

    ''' <summary>
    ''' Reads "typeId,fieldId": the type must exist in the data dictionary, and a field id that
    ''' converts to 0 gives Nothing.
    ''' </summary>
    Friend Function FieldDefAddressToFieldDef(ByVal etHost As CElementType, ByVal sFieldDefAddress As String) As IPropDef
        Dim sRemainder As String = sFieldDefAddress
        Dim sEtId As String = SplitAtChar(sFieldDefAddress, ","c, sRemainder)
        Dim uidEt As Long = StrToLong(sEtId)
        Dim et As CElementType = etHost.p_db.m_DataDictionary.GetElementType(uidEt)
        If et Is Nothing Then Return Nothing

        Dim iFid As Integer = SafeCint(sRemainder)

        If iFid = 0 Then Return Nothing
        Return et.p_fielddef(iFid)
    End Function

    ''' <summary>
    ''' Reads "typeId,fid1,fid2,..." as a chain of fields. Each field before the last must be an
    ''' EiidCompRef, and its reference type becomes the host for the next id. For "100,4,7", field 4
    ''' is looked up on etHost and must be a composite reference, and field 7 is then looked up on
    ''' its reference type. Any missing type, field or reference gives Nothing.
    ''' </summary>
    Friend Function RcldAddressToRcld(ByVal etHost As CElementType, ByVal sRcld As String) As CRecursiveCompListDef
        Dim zFields As New Collection
        Dim sRemainder As String = sRcld
        Dim sEtId As String = SplitAtChar(sRcld, ","c, sRemainder)
        Dim uidEt As Long = StrToLong(sEtId)
        Dim et As CElementType = etHost.p_db.m_DataDictionary.GetElementType(uidEt)
        If et Is Nothing Then Return Nothing

        Dim iFid As Integer
        Dim fd As CFieldDef
        Do While sRemainder IsNot Nothing
            iFid = StrToInt(SplitAtChar(sRemainder, ","c, sRemainder))
            fd = etHost.p_fielddef(iFid)
            If fd Is Nothing Then Return Nothing
            zFields.Add(fd)
            If sRemainder IsNot Nothing Then
                gAssert(fd.p_st = EStorageType.EiidCompRef, "")
                If fd.p_st = EStorageType.EiidCompRef Then
                    etHost = fd.p_etRefType
                    If etHost Is Nothing Then Return Nothing
                Else
                    Return Nothing
                End If
            End If
        Loop
        If zFields.Count < 1 Then Return Nothing
        Return New CRecursiveCompListDef(etHost.p_db, zFields, -1)
    End Function

    ''' <summary>
    ''' With Option Strict Off the string converts implicitly; a failed conversion is caught and the
    ''' function returns the default 0.
    ''' </summary>
    Friend Function StrToInt(ByVal sInt As String) As Integer
        Try
            Return sInt
        Catch ex As Exception

        End Try
    End Function
    Friend Function StrToLong(ByVal sInt As String) As Long
        Try
            Return sInt
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Gives "typeUid,rec,uniqueId" joined by k_cAddress_Separator, or an empty string for an empty
    ''' element id.
    ''' </summary>
    Friend Function EiidToEiidAddress(ByVal eiid As CEIID) As String
        If Not eiid.p_bEmpty Then
            Return eiid.p_et.m_uid.ToString & k_cAddress_Separator & eiid.p_iRec.ToString & k_cAddress_Separator & eiid.p_iUniqueID.ToString
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Returns the text before the first c and puts the text after it in sRemainder; when c is
    ''' absent the whole string comes back and sRemainder is Nothing. For example, "a,b,c" gives "a"
    ''' with remainder "b,c".
    ''' </summary>
    Friend Function SplitAtChar(ByVal s As String, ByVal c As Char, ByRef sRemainder As String) As String
        Dim i As Integer = s.IndexOf(c)
        Dim o As String = s
        If i < 0 Then
            sRemainder = Nothing
            Return s
        End If
        sRemainder = s.Substring(i + 1)
        Return s.Substring(0, i)
    End Function
    ''' <summary>
    ''' Needs both separators, and everything after the second one is taken as the unique id.
    ''' </summary>
    Friend Function EiidAddressToEiid(ByVal db As CDataBase, ByVal sAddress As String) As CEIID
        If db Is Nothing Then Return Nothing

        Dim sEtId As String
        Dim sRec As String
        Dim sUnique As String
        Dim et As CElementType
        Dim i As Integer = sAddress.IndexOf(k_cAddress_Separator)
        If i < 0 Then Return Nothing
        sEtId = sAddress.Substring(0, i)
        sAddress = sAddress.Substring(i + 1)
        i = sAddress.IndexOf(k_cAddress_Separator)
        If i < 0 Then Return Nothing
        sRec = sAddress.Substring(0, i)
        sUnique = sAddress.Substring(i + 1)
        ' These implicit conversions have no guard, so a non-numeric part throws instead of
        ' returning Nothing.
        Dim iRec As Integer = sRec
        Dim iUnique As Integer = sUnique
        Dim uidEt As Long = sEtId
        et = db.m_DataDictionary.GetElementType(uidEt)
        If et IsNot Nothing Then Return et.GetEIID(iRec, iUnique, CElementType.EIfNone.Create)

        Return Nothing

    End Function

    ''' <summary>
    ''' Splits at the first colon, so "open:12,3,45/" gives command "open" and argument "12,3,45/";
    ''' without a colon it returns False and leaves both outputs unchanged.
    ''' </summary>
    Friend Function LinkIntoCommandAndLinkArg(ByVal slink As String, ByRef sCmd As String, ByRef sLinkArg As String) As Boolean
        Dim i As Integer = slink.IndexOf(k_cLink_CommandSeparator)
        If i < 0 Then Return False
        sCmd = Left(slink, i)
        sLinkArg = slink.Substring(i + 1)
        Return True
    End Function

    Friend Function CommandAndArgIntoLink(ByVal sCmd As String, ByVal sTreeAddress As String) As String
        Return sCmd & k_cLink_CommandSeparator & sTreeAddress
    End Function



End Module
End Namespace
