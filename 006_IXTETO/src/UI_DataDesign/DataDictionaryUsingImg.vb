' The code wraps data-dictionary objects in editable image forms for the data-design UI.
' CEnumTypeId_Img mirrors an enumeration type, keeps a snapshot of the type it was built from, and
' passes value changes up to its parent CDataDictionaryImg; EnsureEnumTypeValuesAreUptoDate pushes
' its values back into a real CEnumType. CFieldDescImg holds a field description plus direct links
' to element-type and enumeration images, and MakeFieldDesc turns it back into a plain CFieldDesc,
' resolving uids by name when they are still zero. CCalculationPropdertDef_img exposes a
' calculated property through IPropDef and IFieldImg and evaluates its term against the parent
' dictionary image, while its nested CFieldCalcEnv splits IEnv calls between a real and a pseudo
' store. A picker dialog lists the dictionary image's enumeration images by name.
Imports System.IO
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.GenericUI

Namespace UI_DataDesign
Friend Class CEnumTypeId_Img
    Inherits CEnumTypeDefId
    ''' <summary>
    ''' Back-reference to the owning dictionary image. It is Nothing for types made by the name
    ''' constructor until SetDdiParent is called, which is why OnEnumTypeImgChanged checks it.
    ''' </summary>
    Friend m_ddiParent As CDataDictionaryImg

    ''' <summary>
    ''' After the base handling, raises the image-level change so that listeners and the parent's
    ''' list notification fire on every value change.
    ''' </summary>
    Public Overrides Sub Event_ValueChanged()
        MyBase.Event_ValueChanged()
        OnEnumTypeImgChanged(New System.EventArgs)
    End Sub
    Friend Event EnumTypeImgChanged As EventType_NoArgs
    ''' <summary>
    ''' Raises EnumTypeImgChanged first and then tells the parent that its enumeration list changed;
    ''' with no parent only the local event fires.
    ''' </summary>
    Friend Overridable Sub OnEnumTypeImgChanged(ByVal e As EventArgs)
        RaiseEvent EnumTypeImgChanged(Me, e)
        If m_ddiParent IsNot Nothing Then
            m_ddiParent.OnEnumTypeImgListChanged(New System.EventArgs)
        End If
    End Sub
    ''' <summary>
    ''' Stream constructor: the parent is assigned before ReadFromBr_io runs. m_entCopyOfOriginal
    ''' stays Nothing and m_bNewCreation stays False.
    ''' </summary>
    Public Sub New(ByVal ddi As CDataDictionaryImg, ByVal br As BinaryReader)
        m_ddiParent = ddi
        ReadFromBr_io(br)
    End Sub
    Public ReadOnly Property p_sType() As String
        Get
            Return "Enuemeration"
        End Get
    End Property

    ''' <summary>
    ''' With no snapshot, as for types created by name or read from a stream, the answer is False.
    ''' Otherwise sVal is checked against the original values as they were when the image was built,
    ''' not against the edited values.
    ''' </summary>
    Friend Overrides Function DoesValueAlreadExistInTheDataDictionary(ByVal sVal As String) As Boolean
        If m_entCopyOfOriginal Is Nothing Then Return False
        Return m_entCopyOfOriginal.IsValidValue(sVal)
    End Function

    Public Function p_Color(ByVal ColorType As IXTETO.Properties.EColorType) As System.Drawing.Color
        Select Case ColorType
            Case Properties.EColorType.BackGround
                ' Background is the fixed light green (200, 255, 200); text is black.
                Return Color.FromArgb(200, 255, 200)
            Case Properties.EColorType.Text
                Return Color.Black
            Case Else
        End Select
    End Function
    ''' <summary>
    ''' NameSize is ignored; m_sName is returned for every size.
    ''' </summary>
    Public Function GetName(Optional ByVal NameSize As Properties.ENameSize = Properties.ENameSize.LastOnly) As String
        Return m_sName
    End Function

    ''' <summary>
    ''' Consistency check: the counts must match, and for each image value the entry in ent with the
    ''' same numeric value (m_iVAl) must carry the same name.
    ''' </summary>
    Friend Sub TestValidate(ByVal ent As CEnumType)
        gAssert(m_zValsByVal.Count = ent.p_zVals.Count)
        For Each enti As CEnumVal In m_zValsByVal
            Dim enti2 As CEnumVal = ent(enti.m_iVAl)
            gAssert(enti.m_sName = enti2.m_sName)
        Next
    End Sub
    ''' <summary>
    ''' Forwards the rename to the parent, so m_ddiParent must be set first.
    ''' </summary>
    Friend Sub Event_EnumTypeImgNameChanged(ByVal sOldName As String, ByVal sNewName As String)
        m_ddiParent.Event_EnumTypeImgNameChanged(sOldName, sNewName)
    End Sub
    Friend Sub SetDdiParent(ByVal ddiParent As CDataDictionaryImg)
        m_ddiParent = ddiParent
    End Sub
    ''' <summary>
    ''' True only for images made by the name constructor; the CEnumType and stream constructors
    ''' leave it False.
    ''' </summary>
    Friend ReadOnly Property p_bIsNewCreation() As Boolean
        Get
            Return m_bNewCreation
        End Get
    End Property
    Dim m_bNewCreation As Boolean = False
    Private Const k_sAddPrompt_Enumeration_AddValue As String = "Add a 'value'"
    Private Const k_sAddPrompt_Enumeration_DeleteValue As String = "Delete Value"
    ''' <summary>
    ''' Name of the source CEnumType when the image was built; set only by the CEnumType
    ''' constructor.
    ''' </summary>
    Friend m_sOldName As String
    ''' <summary>
    ''' Syncs ent with this image by name in three passes. Values missing from ent are copied in,
    ''' values present in both get ent's p_nStandin overwritten when it differs, and values in ent
    ''' with no match here are removed. Example: image {A, B} and ent {B, C} leave ent holding A and
    ''' B, with C removed.
    ''' </summary>
    Public Sub EnsureEnumTypeValuesAreUptoDate(ByVal dd As CDataDictionary, ByVal ent As CEnumType)
        For Each enti As CEnumVal In p_zVals
            Dim entiVal As CEnumVal = ent(enti.m_sName)
            If entiVal Is Nothing Then
                ent.AddCopyVal(enti)
            Else
                If entiVal.p_nStandin <> enti.p_nStandin Then
                    entiVal.p_nStandin = enti.p_nStandin
                End If
            End If
        Next
        ' Removals are gathered first and applied after the loop, so ent.p_zVals is not changed
        ' while the loop walks it.
        Dim zRemove As New Collection
        For Each enti As CEnumVal In ent.p_zVals
            Dim entiVal As CEnumVal = Me(enti.m_sName)
            If entiVal Is Nothing Then
                zRemove.Add(enti)
            End If
        Next
        For Each enti As CEnumVal In zRemove
            ent.RemoveVal(enti.m_sName)
        Next
    End Sub
    ''' <summary>
    ''' Constructor for a brand-new type: it has no parent, is flagged as a new creation, and its
    ''' uid is 0 unless one is given.
    ''' </summary>
    Public Sub New(ByVal sName As String, Optional ByVal uid As Long = 0)
        MyBase.New(sName)
        m_ddiParent = Nothing
        m_bNewCreation = True
        m_uid = uid
    End Sub
    ''' <summary>
    ''' Wraps an existing CEnumType. It copies the type through the base constructor, records its
    ''' name and uid, and keeps a separate CEnumTypeDefId snapshot so that
    ''' DoesValueAlreadExistInTheDataDictionary can test values against the original.
    ''' </summary>
    Public Sub New(ByVal EnumType As CEnumType, ByVal ddiParent As CDataDictionaryImg)
        MyBase.New(EnumType)
        SetDdiParent(ddiParent)

        m_bNewCreation = False
        m_sOldName = EnumType.m_sName
        m_uid = EnumType.m_uid

        m_entCopyOfOriginal = New CEnumTypeDefId(EnumType)
        SetTags(EnumType)
    End Sub
    ''' <summary>
    ''' Snapshot of the source type; Nothing for images not built from a CEnumType.
    ''' </summary>
    Friend m_entCopyOfOriginal As CEnumTypeDefId
End Class
Friend Class WGenericDlg_ListPicker_EnumTypeImgPicker
    Inherits WGenericDlg_ListPicker
    Private m_ddi As CDataDictionaryImg
    ''' <summary>
    ''' Lists the name of every enumeration image in ddi.m_zEnumTypeImgs, in collection order.
    ''' </summary>
    Public Sub New(ByVal store As CStore, ByVal ddi As CDataDictionaryImg)
        MyBase.New(store, "Select a row type to create.", "")
        m_ddi = ddi
        For Each enti As CEnumTypeDef In ddi.m_zEnumTypeImgs
            AddItem(enti.m_sName)
        Next
    End Sub


    ''' <summary>
    ''' Maps the selected name back to its image through the dictionary image's indexer; returns
    ''' Nothing when nothing is selected.
    ''' </summary>
    Public ReadOnly Property p_entiSelected() As CEnumTypeId_Img
        Get
            Dim sName As String = CStr(p_Selected)
            If sName Is Nothing Then Return Nothing
            Return m_ddi(sName)
        End Get
    End Property

End Class
Friend Class CFieldDescImg
    Inherits CFieldDesc
    Private Sub PartialInit(ByVal fdesc As CFieldDesc)
        LoadAllFromDesc(fdesc)
    End Sub
    ''' <summary>
    ''' Image links kept beside the base uid fields m_uidRefElementType, m_uidMetaRef and m_uidEnum.
    ''' A uid can be 0 while its image is set, and MakeFieldDesc then resolves it by name.
    ''' </summary>
    Friend m_etiRef As CElementTypeImg = Nothing
    Friend m_etiMetaRef As CElementTypeImg = Nothing
    Friend m_entiRef As CEnumTypeId_Img = Nothing
    ''' <summary>
    ''' 0 when there is no meta reference.
    ''' </summary>
    Public ReadOnly Property p_uidMetaRef() As Long
        Get
            If m_etiMetaRef IsNot Nothing Then Return m_etiMetaRef.m_uid
            Return 0
        End Get
    End Property
    Friend Sub WriteToBw_io(ByVal bw As BinaryWriter)
        WriteToBw(bw)
    End Sub
    Public Sub New(ByVal env As IEnv, ByVal br As BinaryReader)
        MyBase.New(env, br)
    End Sub

    Public ReadOnly Property p_sRefElementType() As String
        Get
            If m_etiRef Is Nothing Then Return ""
            Return m_etiRef.m_sName
        End Get
    End Property
    ''' <summary>
    ''' For reference-list fields the visible target is the meta reference's element type; otherwise
    ''' it is the direct reference. An empty string means no link.
    ''' </summary>
    Public ReadOnly Property p_sAparantRef() As String
        Get
            If p_bIsRefList Then
                Return p_sMetaRefElementType
            Else
                Return p_sRefElementType
            End If
        End Get
    End Property
    Public ReadOnly Property p_sMetaRefElementType() As String
        Get
            If m_etiMetaRef Is Nothing Then Return ""
            Return m_etiMetaRef.m_sName
        End Get
    End Property
    Public ReadOnly Property p_sEnumType() As String
        Get
            If m_entiRef Is Nothing Then Return ""
            Return m_entiRef.m_sName
        End Get
    End Property
    ''' <summary>
    ''' Compares only what defines the type. m_edt must match; then, by kind, the reference and
    ''' meta-reference uids, the enumeration uid, or the fixed length for Str and Blob. Other types
    ''' match on m_edt alone, and names, hints and flags are never compared.
    ''' </summary>
    Friend Function IsValidMatch(ByVal fdesc As CFieldDesc) As Boolean
        If m_edt <> fdesc.m_edt Then Return False
        Select Case m_edt
            Case EDataType.AggReference, EDataType.CompRefCol, EDataType.CompRefSolo
                If m_uidRefElementType <> fdesc.m_uidRefElementType Then Return False
                If m_uidMetaRef <> fdesc.m_uidMetaRef Then Return False
            Case EDataType.Enumeration
                If m_uidEnum <> fdesc.m_uidEnum Then Return False
            Case EDataType.Str, EDataType.Blob
                If m_iFixedDataLen <> fdesc.m_iFixedDataLen Then Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Enumeration-only constructor. The enum image must exist and already have a non-zero uid, and
    ''' any other edt reaches gStop.
    ''' </summary>
    Public Sub New(ByVal sMarker As String, ByVal edt As EDataType, ByVal entiRef As CEnumTypeId_Img)
        m_sMarker = sMarker
        m_edt = edt
        Select Case edt
            Case EDataType.Enumeration
                gAssert(entiRef IsNot Nothing)
                gAssert(entiRef.m_uid <> 0)
                m_entiRef = entiRef
                m_uidEnum = entiRef.m_uid
            Case Else
                gStop()
        End Select
    End Sub
    ''' <summary>
    ''' Builds a reference-collection field whose direct target is the element type with uid
    ''' k_uidEt_Ref, looked up in ddi, and records etiMetRef as the meta reference.
    ''' </summary>
    Public Sub New(ByVal ddi As CDataDictionaryImg, ByVal sMarker As String, ByVal etiMetRef As CElementTypeImg)
        m_sMarker = sMarker
        m_edt = EDataType.CompRefCol
        m_etiRef = ddi.p_ElementTypeDefImg(k_uidEt_Ref)
        m_uidRefElementType = k_uidEt_Ref
        SetMetRef(etiMetRef)
    End Sub
    ''' <summary>
    ''' Keeps the image and its uid in step; Nothing clears both and sets the uid to 0.
    ''' </summary>
    Public Sub SetMetRef(ByVal etiMetaref As CElementTypeImg)
        m_etiMetaRef = etiMetaref
        If etiMetaref IsNot Nothing Then
            m_uidMetaRef = etiMetaref.m_uid
        Else
            m_uidMetaRef = 0
        End If
    End Sub
    ''' <summary>
    ''' Constructor for the three reference kinds; a Nothing etiRef records uid 0, and any other edt
    ''' reaches gStop.
    ''' </summary>
    Public Sub New(ByVal sMarker As String, ByVal edt As EDataType, ByVal etiRef As CElementTypeImg)
        m_sMarker = sMarker
        m_edt = edt
        Select Case edt
            Case EDataType.AggReference, EDataType.CompRefCol, EDataType.CompRefSolo
                m_etiRef = etiRef
                If etiRef IsNot Nothing Then
                    m_uidRefElementType = etiRef.m_uid
                Else
                    m_uidRefElementType = 0
                End If
            Case Else
                gStop()
        End Select
    End Sub

    ''' <summary>
    ''' Passes straight to the base constructor, unlike the Integer overload below; which one runs
    ''' depends on whether the caller's iMeta is a Long or an Integer.
    ''' </summary>
    Public Sub New(ByVal sName As String, ByVal edt As EDataType, ByVal iMeta As Long)
        MyBase.New(sName, edt, iMeta)
    End Sub
    ''' <summary>
    ''' For Str, iMeta is the fixed data length. For CompRefCol only 0 is accepted and leaves no
    ''' target; every other type stops.
    ''' </summary>
    Public Sub New(ByVal sMarker As String, ByVal edt As EDataType, ByVal iMeta As Integer)
        m_sMarker = sMarker
        m_edt = edt
        Select Case edt
            Case EDataType.Str
                m_iFixedDataLen = iMeta
            Case EDataType.CompRefCol
                If iMeta = 0 Then
                    m_etiRef = Nothing
                    m_uidRefElementType = 0
                Else
                    gStop()
                End If
            Case Else
                gStop()
        End Select
    End Sub
    ''' <summary>
    ''' Accepts the types that need no extra metadata, plus AggReference and CompRefCol, which are
    ''' left with no target.
    ''' </summary>
    Public Sub New(ByVal sMarker As String, ByVal edt As EDataType)
        m_sMarker = sMarker
        m_edt = edt
        Select Case edt
            Case EDataType.Bool, EDataType.D8, EDataType.Float, EDataType.Int, EDataType.Duration, EDataType.AggReference, EDataType.CompRefCol
                'ok
            Case Else
                gStop()
        End Select
    End Sub

    ''' <summary>
    ''' Turns the image into a plain CFieldDesc for dd. Reference kinds use the stored uid, but when
    ''' it is 0 and m_etiRef is set, they take the uid of the element type with that name in dd.
    ''' Example: m_uidRefElementType 0 with m_etiRef named X gives dd's uid for X.
    ''' </summary>
    Friend Function MakeFieldDesc(ByVal dd As CDataDictionary) As CFieldDesc
        Dim fdesc As CFieldDesc
        Select Case m_edt
            Case EDataType.None, EDataType.Bool, EDataType.D8, EDataType.Float, EDataType.Int, EDataType.Duration
                fdesc = New CFieldDesc(m_sName, m_edt)
            Case EDataType.AggReference, EDataType.CompRefCol, EDataType.CompRefSolo
                Dim uidRef As Long = m_uidRefElementType
                If uidRef = 0 And m_etiRef IsNot Nothing Then
                    Dim etiRef As CElementType = dd.GetElementType(m_etiRef.m_sName)
                    gAssert(etiRef IsNot Nothing)
                    gAssert(etiRef.m_uid > 0)
                    If etiRef IsNot Nothing Then uidRef = etiRef.m_uid
                End If
                fdesc = New CFieldDesc(m_sName, m_edt, uidRef)
                ' The meta-reference uid is copied only when a meta image is attached.
                If m_etiMetaRef IsNot Nothing Then fdesc.m_uidMetaRef = p_uidMetaRef
                ' Management properties are carried over only for reference kinds.
                fdesc.m_ManProp.Init(m_ManProp)
            Case EDataType.Str
                fdesc = New CFieldDesc(m_sName, m_edt, m_iFixedDataLen)
            Case EDataType.Enumeration
                ' Enumerations use the same fallback, finding the type by m_entiRef's name through
                ' dd's indexer.
                Dim uid As Long = m_uidEnum
                If uid = 0 Then
                    Dim ent As CEnumType = dd(m_entiRef.m_sName)
                    gAssert(ent IsNot Nothing)
                    If ent IsNot Nothing Then uid = ent.m_uid
                End If
                fdesc = New CFieldDesc(m_sName, m_edt, uid)
            Case EDataType.Blob
                fdesc = New CFieldDesc(m_sName, m_edt, m_iFixedDataLen)
            Case Else
                ' Unlisted types give Nothing and skip the shared copying below.
                fdesc = Nothing
        End Select
        ' Shared descriptive settings are copied to every descriptor produced, and the term helper
        ' is cloned so the two descriptors do not share one instance.
        If fdesc IsNot Nothing Then
            fdesc.m_sTypedFormat = m_sTypedFormat
            fdesc.m_sHint = m_sHint
            fdesc.m_FieldDefFlags = m_FieldDefFlags
            fdesc.m_sMarker = m_sMarker
            If m_termHelper IsNot Nothing Then
                fdesc.m_termHelper = m_termHelper.Clone
            End If
        End If
        Return fdesc
    End Function
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Copy constructor: the image links point to the same images as fdesci's.
    ''' </summary>
    Public Sub New(ByVal fdesci As CFieldDescImg)
        MyBase.New(fdesci)
        m_etiRef = fdesci.m_etiRef
        m_etiMetaRef = fdesci.m_etiMetaRef
        m_entiRef = fdesci.m_entiRef
    End Sub
    ''' <summary>
    ''' Rebuilds the image links from uids through ddi; a zero uid leaves its link Nothing.
    ''' </summary>
    Public Sub New(ByVal fdesc As CFieldDesc, ByVal ddi As CDataDictionaryImg)
        MyBase.New(fdesc)
        Select Case m_edt
            Case EDataType.AggReference, EDataType.CompRefCol, EDataType.CompRefSolo
                If fdesc.m_uidRefElementType <> 0 Then
                    m_etiRef = ddi.p_ElementTypeDefImg(fdesc.m_uidRefElementType)
                End If
                If fdesc.m_uidMetaRef <> 0 Then
                    Me.SetMetRef(ddi.p_ElementTypeDefImg(fdesc.m_uidMetaRef))
                End If
            Case EDataType.Enumeration
                If fdesc.m_uidEnum <> 0 Then
                    m_entiRef = ddi(fdesc.m_uidEnum)
                End If
        End Select
    End Sub
    Public Sub New(ByVal fdesc As CFieldDesc)
        MyBase.New(fdesc)
    End Sub

    ''' <summary>
    ''' Base copy plus a direct enum image link; m_uidEnum comes from fdesc, not from entiRef.
    ''' </summary>
    Public Sub New(ByVal fdesc As CFieldDesc, ByVal entiRef As CEnumTypeId_Img)
        MyBase.New(fdesc)
        m_entiRef = entiRef
    End Sub
End Class

Friend Class CCalculationPropdertDef_img
    Inherits CCalculationPropertyDesc
    Implements IPropDef
    Implements IFieldImg
    ''' <summary>
    ''' Only QueryUserForObjectRefAddress goes to m_storeReal; every other IEnv member is answered
    ''' by m_storePseudo. The constructor sets neither store, so both must be assigned before use.
    ''' </summary>
    Public Class CFieldCalcEnv
        Implements IEnv
        Friend m_storeReal As CStore
        Friend m_storePseudo As CStore
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Both stores are reached through their IEnv implementation.
        ''' </summary>
        Private ReadOnly Property p_envReal() As IEnv
            Get
                Return m_storeReal
            End Get
        End Property


        Private ReadOnly Property p_envPseudo() As IEnv
            Get
                Return m_storePseudo
            End Get
        End Property

        Public Function QueryUserForObjectRefAddress(ByVal formModalParent As System.Windows.Forms.Form) As String Implements calc.IEnv.QueryUserForObjectRefAddress
            Return p_envReal.QueryUserForObjectRefAddress(formModalParent)
        End Function
        Public Function BrGetValue(ByVal br As System.IO.BinaryReader) As Object Implements calc.IEnv.BrGetValue
            Return p_envPseudo.BrGetValue(br)
        End Function
        Public Sub BwPutValue(ByVal bw As System.IO.BinaryWriter, ByVal value As Object) Implements calc.IEnv.BwPutValue
            p_envPseudo.BwPutValue(bw, value)
        End Sub
        Public Function GetEnvProp(ByVal pidEnvProp As Integer) As IXTETO.calc.IPropDef Implements IXTETO.calc.IEnv.GetEnvProp
            Return p_envPseudo.GetEnvProp(pidEnvProp)
        End Function
        Public Function GetEnvProp(ByVal sEnvProp As String) As IXTETO.calc.IPropDef Implements IXTETO.calc.IEnv.GetEnvProp
            Return p_envPseudo.GetEnvProp(sEnvProp)
        End Function
        Public Function GetInstance_try_tr(ByVal uidObjDef As Long, ByVal idInstance As Long _
                        , ByRef objRet As calc.IObj) As ETryOpenResult Implements calc.IEnv.GetInstance_try_tr
            Return p_envPseudo.GetInstance_try_tr(uidObjDef, idInstance, objRet)
        End Function
        Public Function GetEnumRefFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String _
                        , ByRef idOriginal As Integer, ByRef sidDbOriginal As String) As ETryOpenResult Implements calc.IEnv.GetEnumRefFromEnumKey_try_tr
            Return p_envPseudo.GetEnumRefFromEnumKey_try_tr(sObjDef, sKey, idOriginal, sidDbOriginal)
        End Function
        Public Function GetRefAddressFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String _
                        , ByRef sRefAddress As String) As ETryOpenResult Implements calc.IEnv.GetRefAddressFromEnumKey_try_tr
            Return p_envPseudo.GetRefAddressFromEnumKey_try_tr(sObjDef, sKey, sRefAddress)
        End Function
        Public Function GetNextFreeDinamicObjDefIdGroup(Optional ByVal iGroupSize As Integer = 1) As Long Implements calc.IEnv.GetNextFreeDinamicObjDefIdGroup
            Return p_envPseudo.GetNextFreeDinamicObjDefIdGroup(iGroupSize)
        End Function
        Public Function GetObjDef(ByVal id As Long, Optional ByVal Ghost As calc.EGhost = calc.EGhost.No) As calc.IObjDef Implements calc.IEnv.GetObjDef
            Return p_envPseudo.GetObjDef(id, Ghost)
        End Function
        Public Function GetObjDef(ByVal sName As String) As calc.IObjDef Implements calc.IEnv.GetObjDef
            Return p_envPseudo.GetObjDef(sName)
        End Function
        Public Function IsReservedWord(ByVal sLabel As String) As Boolean Implements calc.IEnv.IsReservedWord
            Return p_envPseudo.IsReservedWord(sLabel)
        End Function
        Public Function p_EnumType(ByVal uid As Long) As calc.CEnumTypeDefId Implements calc.IEnv.p_EnumType
            Return p_envPseudo.p_EnumType(uid)
        End Function
        Public Function p_EnumType(ByVal sName As String) As calc.CEnumTypeDefId Implements calc.IEnv.p_EnumType
            Return p_envPseudo.p_EnumType(sName)
        End Function
        Public Function p_EnumTypes() As Microsoft.VisualBasic.Collection Implements calc.IEnv.p_EnumTypes
            Return p_envPseudo.p_EnumTypes
        End Function
        Public Function p_zEnvProps() As Microsoft.VisualBasic.Collection Implements calc.IEnv.p_zEnvProps
            Return p_envPseudo.p_zEnvProps
        End Function
        Public Function GetGetEnvValue_try(ByVal ua As calc.CUpdateArgs, ByVal pid As Integer, ByRef result As Object) As ETryOpenResult Implements calc.IEnv.GetGetEnvValue_try
            Return p_envPseudo.GetGetEnvValue_try(ua, pid, result)
        End Function
        Public Function GetEnumRef(ByVal uidObjDef As Long, ByVal idOriginal As Integer, ByVal sidOriginalDb As String) As calc.IObj Implements calc.IEnv.GetEnumRef
            Return p_envPseudo.GetEnumRef(uidObjDef, idOriginal, sidOriginalDb)
        End Function

    End Class

    ''' <summary>
    ''' Parent element type name; the stream constructor takes it from etiParent, and the others
    ''' take it from the caller.
    ''' </summary>
    Friend m_sParentEt As String = ""
    Friend m_etiParent As CElementTypeImg
    ''' <summary>
    ''' Clone of m_term bound to the dictionary image. p_term builds it on first use and
    ''' Event_TermSet discards it.
    ''' </summary>
    Private m_termIngCache As CTerm
    Friend Sub SetParentEti(ByVal etiParent As CElementTypeImg)
        m_etiParent = etiParent
    End Sub
    Friend Overrides Sub WriteToBw_io(ByVal bw As BinaryWriter)
        MyBase.WriteToBw_io(bw)
    End Sub
    Public Sub New(ByVal env As IEnv, ByVal etiParent As CElementTypeImg, ByVal br As BinaryReader)
        MyBase.New(env, br)
        m_sParentEt = etiParent.m_sName
        m_etiParent = etiParent
    End Sub
    ''' <summary>
    ''' Reached through m_etiParent, which must be set.
    ''' </summary>
    Friend ReadOnly Property m_ddiParent() As CDataDictionaryImg
        Get
            Return m_etiParent.m_ddiParent
        End Get
    End Property
    Public Sub New(ByVal etiParent As CElementTypeImg, ByVal sParentEt As String, ByVal cpdesc As CCalculationPropertyDesc)
        MyBase.New(cpdesc)
        m_etiParent = etiParent
        m_sParentEt = sParentEt
    End Sub
    Public Sub New(ByVal etiParent As CElementTypeImg, ByVal sParentEt As String, _
                        ByVal sName As String, _
                        ByVal sHint As String, ByVal idPropDef As Integer, ByVal term As CTerm, _
                        ByVal sTypedFormat As String, _
                        ByVal FieldDefFlags As FFieldDefFlags, _
                        ByVal fdiCache As Integer)
        MyBase.New(sName, sHint, idPropDef, term, sTypedFormat, FieldDefFlags, fdiCache)
        m_etiParent = etiParent
        m_sParentEt = sParentEt
    End Sub
    Public Sub New(ByVal etiParent As CElementTypeImg, ByVal sParentEt As String, ByVal env As IEnv, ByVal File As CAccessor)
        MyBase.New(env, File)
        m_etiParent = etiParent
        m_sParentEt = sParentEt
    End Sub
    ''' <summary>
    ''' Leaves the base description at its defaults.
    ''' </summary>
    Public Sub New(ByVal etiParent As CElementTypeImg, ByVal sParentEt As String)
        m_etiParent = etiParent
        m_sParentEt = sParentEt
    End Sub
    Public ReadOnly Property p_fid() As Integer Implements IFieldImg.p_fid
        Get
            Return m_idPropDef
        End Get
    End Property
    Public Property p_sMarker() As String Implements IPropDef.p_sMarker, IFieldImg.p_sMarker
        Get
            Return m_sMarker
        End Get
        Set(ByVal value As String)
            m_sMarker = value
        End Set
    End Property
    ''' <summary>
    ''' Return type of the term, with the parent element type as the context object; EDataType.None
    ''' when it cannot be determined.
    ''' </summary>
    Public Function MakeDataType() As CDataType Implements IPropDef.MakeDataType
        Dim datype As CDataType = p_term.GetReturnType(New CDataType(EDataType.Obj, m_etiParent.p_id), "")
        If datype IsNot Nothing Then Return datype
        Return New CDataType(EDataType.None)
    End Function
    Public Function p_bIsVallid() As Boolean Implements IPropDef.p_bIsVallid
        Return True
    End Function
    Public ReadOnly Property p_dt() As EDataType Implements IXTETO.calc.IPropDef.p_dt
        Get
            ' Same evaluation as MakeDataType reduced to its data type; it is worked out again on
            ' every read.
            Dim datype As CDataType = p_term.GetReturnType(New CDataType(EDataType.Obj, m_etiParent.p_id), "")
            If datype IsNot Nothing Then Return datype.m_dt
            Return EDataType.None
        End Get
    End Property
    Public ReadOnly Property p_Flags() As EPropDefFlags Implements IXTETO.calc.IPropDef.p_Flags
        Get
            Return EPropDefFlags.None
        End Get
    End Property
    Public ReadOnly Property p_id() As Integer Implements IXTETO.calc.IPropDef.p_id
        Get
            Return m_idPropDef
        End Get
    End Property
    Public ReadOnly Property p_imgindIcon() As Integer Implements IXTETO.calc.IPropDef.p_imgindIcon
        Get
            Return -1
        End Get
    End Property
    ''' <summary>
    ''' For reference, object and object-collection return types, resolves the object definition
    ''' through the parent dictionary image's env; other types give Nothing.
    ''' </summary>
    Public ReadOnly Property p_RefObjDef() As IXTETO.calc.IObjDef Implements IXTETO.calc.IPropDef.p_RefObjDef
        Get
            Dim dat As CDataType = MakeDataType()
            If dat IsNot Nothing Then
                Select Case dat.m_dt
                    Case EDataType.AggReference, EDataType.CompRefCol, EDataType.CompRefSolo, EDataType.Obj, EDataType.ObjCollection
                        Return m_ddiParent.m_env.GetObjDef(dat.p_uidElementType)
                End Select
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property p_sHint() As String Implements IXTETO.calc.IPropDef.p_sHint
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property p_sName() As String Implements IXTETO.calc.IPropDef.p_sName
        Get
            Return m_sName
        End Get
    End Property
    Public Property p_sTypedFormat() As String Implements IPropDef.p_sTypedFormat
        Get
            Return ""
        End Get
        Set(ByVal value As String)
            MyBase.p_sTypedFormat = value
        End Set
    End Property
    ''' <summary>
    ''' Dropping the cache makes the next p_term read clone the new term.
    ''' </summary>
    Public Overrides Sub Event_TermSet()
        MyBase.Event_TermSet()
        m_termIngCache = Nothing
    End Sub
    ''' <summary>
    ''' Callers get the cached clone rather than m_term itself; SetNewEnv binds the clone to
    ''' m_ddiParent.
    ''' </summary>
    Public ReadOnly Property p_term() As CTerm Implements IPropDef.p_term
        Get
            If m_termIngCache Is Nothing Then
                m_termIngCache = m_term.Clone
                m_termIngCache.SetNewEnv(m_ddiParent)
            End If
            Return m_termIngCache
        End Get
    End Property
    Public ReadOnly Property p_type() As EPropType Implements IXTETO.calc.IPropDef.p_type
        Get
            ' Converts the term's return type into a property kind, defaulting to Simple.
            Dim datype As CDataType = p_term.GetReturnType(New CDataType(EDataType.Obj, m_etiParent.p_id), "")
            If datype IsNot Nothing Then Return ConvertReturnTypeToPropertyType(datype.m_dt)
            Return EPropType.Simple
        End Get
    End Property
    ''' <summary>
    ''' Only calculation properties can match, and two match when their terms are the same by
    ''' IsSameAs, whatever their names or markers.
    ''' </summary>
    Public Function IsFunctionallyIdenticalTo(ByVal fi As IFieldImg) As Boolean Implements IFieldImg.IsFunctionallyIdenticalTo
        If Not IsType(fi, GetType(CCalculationPropdertDef_img)) Then Return False
        Dim pdi As CCalculationPropdertDef_img = fi
        Return pdi.m_term.IsSameAs(m_term)
    End Function
End Class
End Namespace
