Option Strict On
Option Explicit On 

Imports IXTETO.calc
Imports IXTETO.general

Namespace Element
''' <summary>
''' When you have managed dependencies and you are inside a field def inside inside the calc schema editor, you can pick one of possibly many feeder fields. For example Funds based calcs can be summed of USD or CAD and the dependencies need to represent all this choicees, but based on package it instantited to only one choice via the feeder fields.
''' </summary>
''' <remarks></remarks>
Friend Class CManagedDependency
	Friend m_zFids As Collection							' flds and flds m_sMarker, not just calc ms

	''' <summary>
	''' The fids are copied into a new Collection, so adding to or removing from the clone leaves
	''' this one unchanged.
	''' </summary>
	Public Function Clone() As CManagedDependency
		Dim md As New CManagedDependency

		For Each fid As Int32 In Me.m_zFids
			md.m_zFids.Add(fid)
		Next fid

		Return md
	End Function

	Public Sub New()
		m_zFids = New Collection
	End Sub

	Public Sub New(ByVal fid As Int32)
		m_zFids = New Collection
		m_zFids.Add(fid)
	End Sub

	Public Sub New(ByVal zFids As Collection)
		m_zFids = New Collection
		For Each fid As Int32 In zFids
			m_zFids.Add(fid)
		Next fid
	End Sub

	Public Function IsDifferentTo(ByVal md As CManagedDependency) As Boolean
		' Counts are compared first, so the enumerator over md never has to step past its end in
		' the loop below.
		If md.m_zFids.Count <> Me.m_zFids.Count Then
			Return True
		End If

		Dim mde As System.Collections.IEnumerator = md.m_zFids.GetEnumerator()

		' The comparison is order sensitive, so {1,2} and {2,1} count as different.
		For Each fid As Int32 In Me.m_zFids
			mde.MoveNext()

			If fid <> CInt(mde.Current) Then
				Return True
			End If
		Next fid
		Return False
	End Function

End Class

'Just in case I want different versions of FieldDescs (didn't end up doing that)
Public Class CFieldDesc

	Public m_sM As String = ""	 ' marker, to reference the field from inside the templete, which may not be the same as the desc name.modDataLayer.gvFieldDescs.kiLastID"
	Public m_sHint As String = ""
	Public m_sTypedFormat As String = ""
	Public m_FieldDefFlags As FFieldDefFlags = FFieldDefFlags.None
	Friend m_edt As EDataType 'Types don't change
	Public m_iFixedDataLen As Int32 = 0 ' of storage not typed format like $( 3 digits )
	'edt value forever

	Public m_uidRefElementType As Int64 = 0  ' aggs (but not enums or string) can have components of other aggs
	Public m_uidEnum As Int64 = 0  'for strings and blob too. Gets round serialization probs

	'edt value forever
	'we now know the type of component and the spec for the type. If this is an enum then is also carries the enum values list
	Public m_uidMetaRef As Int64 = 0	'  agg refs (but not enums builtin's and CollImageSeq) can reference another agg

	Friend m_termHelper As CTerm = Nothing
	Friend m_ManProp As New CManDef
	Friend m_zMngdDependencies As New ObjectModel.Collection(Of CManagedDependency)	' maps to identical name feeder fields

	''' <summary>
	''' Used for ASCII IO for generating Data Schema Excel Doc. This marker is a calc field ID for the app, 
	''' ideally a short english descriptor like ShortName
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property m_sMarker() As String
		Get
			Return m_sM
		End Get
		Set(ByVal Value As String)
			m_sM = Value
		End Set
	End Property

	Friend ReadOnly Property m_fidMngdRefA() As Int32
		Get
			Return m_ManProp.m_fidRefX '  as many Manged field pairs as needed for teh dependeny
		End Get
	End Property

	Friend ReadOnly Property m_fidFeederX() As Int32
		Get
			Return m_ManProp.m_fidFeederX '  as many Manged field pairs as needed for teh dependeny
		End Get
	End Property

	Friend ReadOnly Property m_fidMngdRefB() As Int32
		Get
			Return m_ManProp.m_fidRefY '  as many Manged field pairs as needed for teh dependeny
		End Get
	End Property

	Friend ReadOnly Property m_fidFeederY() As Int32
		Get
			Return m_ManProp.m_fidFeederY '  as many Manged field pairs as needed for teh dependeny
		End Get
	End Property

	Public ReadOnly Property p_bIsManaged() As Boolean
		Get
			Return m_ManProp.m_bManaged
		End Get
	End Property

	Public Sub ClearManagement()
		m_ManProp.Clear()		 'DANGER - will not convert, will destroy behaviour
	End Sub

	Public Sub ClearManagementDependencies()
		' Replaces the list instead of clearing it, so anyone holding the old list still sees the
		' old entries.
		m_zMngdDependencies = New ObjectModel.Collection(Of CManagedDependency)
	End Sub

	Public Sub WriteManagementProperitesToBw_io(ByVal bw As IO.BinaryWriter)
		m_ManProp.WriteToBw_io(bw)
		Dim mdepend As CManagedDependency
		Dim iFid As Int32

		' Each dependency is written as True, then True plus the fid for every fid, then False,
		' and a final False ends the list. For example {5},{7,8} gives
		' True,True,5,False,True,True,7,True,8,False,False.
		For Each mdepend In m_zMngdDependencies
			bw.Write(True)
			For Each iFid In mdepend.m_zFids
				bw.Write(True)
				bw.Write(iFid)
			Next iFid
			bw.Write(False)
		Next mdepend
		bw.Write(False)
	End Sub

	''' <summary>
	''' The version returned by m_ManProp.ReadFromBr_io selects the dependency layout. 12880001
	''' reads nested lists, 0 reads one fid per dependency, and any other value throws IOException.
	''' </summary>
	Public Sub ReadManagementProperitesFromBr_io(ByVal br As IO.BinaryReader)
		Dim iVersion As Int32 = m_ManProp.ReadFromBr_io(br)
		Dim zFids As Collection

		Select Case iVersion
			Case 12880001
				m_zMngdDependencies = New ObjectModel.Collection(Of CManagedDependency)
				While br.ReadBoolean
					zFids = New Collection
					While br.ReadBoolean
						zFids.Add(br.ReadInt32)
					End While
					m_zMngdDependencies.Add(New CManagedDependency(zFids))
				End While
			Case 0
				m_zMngdDependencies = New ObjectModel.Collection(Of CManagedDependency)
				' In this layout each True is followed by exactly one Int32, so every dependency
				' gets a single fid.
				While br.ReadBoolean
					m_zMngdDependencies.Add(New CManagedDependency(br.ReadInt32))
				End While
			Case Else
				Throw New IO.IOException("Corruption in stream at CFieldDesc")
		End Select
	End Sub

	''' <summary>
	''' Copies only marker, hint, format and flags. The term helper, data type and management data
	''' stay as they are.
	''' </summary>
	Public Sub CopyNonDataFeatures(ByVal fdiNew As CFieldDesc)
		m_sMarker = fdiNew.m_sMarker
		m_sHint = fdiNew.m_sHint
		m_sTypedFormat = fdiNew.m_sTypedFormat
		m_FieldDefFlags = fdiNew.m_FieldDefFlags
	End Sub

	''' <summary>
	''' Given that we must convert, we don't care if teh marker changes etc.
	''' </summary>
	''' <param name="fdesc">the original fdesc, almost certainly in a <see cref="CRoleImplementationFldDefs">CRoleImplementationFldDefs</see></param>
	''' <returns>True if the new data prop (e.g and enum def change or agg ref type change etc) will again work within the same templete</returns>
	Public Function IsDataCompatibleWith(ByVal fdesc As CFieldDesc) As Boolean
		Dim b As Boolean

		b = m_edt = fdesc.m_edt
		b = b And (m_uidRefElementType = fdesc.m_uidRefElementType)
		b = b And (m_iFixedDataLen = fdesc.m_iFixedDataLen)
		b = b And (m_uidEnum = fdesc.m_uidEnum)
		b = b And (m_uidMetaRef = fdesc.m_uidMetaRef)
		Return b
	End Function

	Friend Function PropDef_MakeDataType() As CDataType
		Select Case m_edt
			Case EDataType.AggReference, EDataType.CompRefSolo ' these two classifications are rel. new.
				Return New CDataType(EDataType.Obj, m_uidRefElementType)
			Case EDataType.CompRefCol	 ' so when dynamicgly using the calc engine
				' For a CompRefCol this uses p_uidAparantRef, which swaps in m_uidMetaRef when the
				' field is a ref list.
				Return New CDataType(EDataType.ObjCollection, Me.p_uidAparantRef)
			Case EDataType.Enumeration
				Return New CDataType(EDataType.Enumeration, m_uidEnum)
			Case EDataType.Str
				Return New CDataType(EDataType.Str, m_iFixedDataLen)
			' Blob falls here and carries no length, unlike GetDataType, which passes
			' m_iFixedDataLen for Blob.
			Case Else
				Return New CDataType(m_edt)
		End Select

	End Function

	Friend ReadOnly Property p_PropType() As EPropType
		Get
			Dim ppt As EPropType
			Select Case m_edt
				Case EDataType.AggReference, EDataType.CompRefSolo ' these two classifications are rel. new.
					Return EPropType.ObjRef
				Case EDataType.CompRefCol	 ' so when dynamicgly using the calc engine
					Return EPropType.CompList
				Case EDataType.Bool, EDataType.Float, EDataType.D8, EDataType.Int, EDataType.Str, EDataType.Blob, _
					 EDataType.Duration
					Return EPropType.Simple
				Case Else
					gStop()
					Return ppt
			End Select
		End Get
	End Property

	Public ReadOnly Property m_sName() As String
		Get
			' The name is always derived from the marker, so changing m_sMarker also changes
			' m_sName.
			Return MarkerToName(m_sMarker)
		End Get
	End Property

	Friend Function GetDataType() As CDataType
		' Types not listed keep d at 0, so their CDataType carries no meta value.
		Dim d As Long
		Select Case m_edt
			Case EDataType.AggReference, EDataType.CompRefCol, EDataType.CompRefSolo
				d = m_uidRefElementType
			Case EDataType.Str, EDataType.Blob
				d = m_iFixedDataLen

			Case EDataType.Enumeration
				d = m_uidEnum
		End Select
		Return New CDataType(m_edt, d)
	End Function

	Public Property p_bFreezable() As Boolean
		Get
			Return 0 <> (m_FieldDefFlags And FFieldDefFlags.Freezable)
		End Get
		Set(ByVal value As Boolean)
			' Only the Freezable bit is changed, and all other flags keep their values.
			If value Then
				m_FieldDefFlags = m_FieldDefFlags Or (FFieldDefFlags.Freezable)
			Else
				m_FieldDefFlags = m_FieldDefFlags And (Not FFieldDefFlags.Freezable)
			End If
		End Set
	End Property

	Public Property p_bRestrictedEdit() As Boolean
		Get
			Return (0 <> (m_FieldDefFlags And FFieldDefFlags.RestrictedEdit))
		End Get
		Set(ByVal value As Boolean)
			' Only the RestrictedEdit bit is changed, and all other flags keep their values.
			If value Then
				m_FieldDefFlags = m_FieldDefFlags Or (FFieldDefFlags.RestrictedEdit)
			Else
				m_FieldDefFlags = m_FieldDefFlags And (Not FFieldDefFlags.RestrictedEdit)
			End If
		End Set
	End Property

	Friend Function IsType(ByVal dt As EDataType, ByVal meta As Int64) As Boolean
		If dt <> m_edt Then
			Return False
		End If

		Select Case m_edt
			' Obj and ObjCollection are matched on m_uidRefElementType here, although the other
			' methods do not list them.
			Case EDataType.AggReference, EDataType.CompRefCol, EDataType.CompRefSolo, EDataType.Obj, EDataType.ObjCollection
				Return m_uidRefElementType = meta
			Case EDataType.Str, EDataType.Blob
				Return m_iFixedDataLen = meta
			Case EDataType.Enumeration
				Return m_uidEnum = meta
			Case Else
				Return True
		End Select
	End Function

	Public Function IsFieldDefFlagsSet(ByVal FieldDefFlags As FFieldDefFlags) As Boolean
		' True if any one of the given flags is set, not only when all of them are.
		Return ((m_FieldDefFlags And FieldDefFlags) <> 0)
	End Function

	Friend ReadOnly Property p_eViewability() As EViewability
		Get
			' Only the two low flag bits decide viewability. 0 gives All, 2 gives HiddenInViews,
			' and 1 or 3 both give HiddenInViewsAndCalcs, so bit 0 wins over bit 1.
			Select Case (CInt(m_FieldDefFlags) And 3)
				Case 0
					Return EViewability.All
				Case 2
					Return EViewability.HiddenInViews
				Case 1, 3
					Return EViewability.HiddenInViewsAndCalcs
			End Select
		End Get
	End Property


	Public ReadOnly Property p_uidAparantRef() As Int64
		Get
			If Me.p_bIsRefList Then
				Return m_uidMetaRef
			End If
			Return m_uidRefElementType
		End Get
	End Property

	Public ReadOnly Property p_bIsRefList() As Boolean
		Get
			Return (m_edt = EDataType.CompRefCol And m_uidRefElementType = k_uidEt_Ref)
		End Get
	End Property

	Friend Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)
		Dim ver As String ' data def serialistion is null (no verioning in files built into code)
		ver = br.ReadString

		' A leading "@" followed by Int16 21001 marks the full layout that WriteToBw produces. Any
		' other "@" version throws IOException.
		If ver = "@" Then
			Dim sVer As Int16 = br.ReadInt16
			' Fields must be read in exactly the order WriteToBw writes them, or every later value
			' shifts.
			If sVer = 21001 Then
				m_sMarker = br.ReadString
				m_sHint = br.ReadString
				m_sTypedFormat = br.ReadString
				m_iFixedDataLen = br.ReadInt32

				m_edt = CType(br.ReadInt32, EDataType)

				m_FieldDefFlags = CType(br.ReadInt32, FFieldDefFlags)

				m_uidRefElementType = br.ReadInt64
				m_uidMetaRef = br.ReadInt64
				m_uidEnum = br.ReadInt64

				If br.ReadBoolean Then
					m_termHelper = modCalc.gBrGetTerm(env, br)
				End If
				ReadManagementProperitesFromBr_io(br)
			Else
				Throw New System.IO.IOException("Data corruption.")
			End If
		Else
			' In the layout without "@", the first string was only a marker and is discarded. No
			' term helper or management data follows, so those keep their defaults.
			m_sMarker = br.ReadString
			m_sHint = br.ReadString
			m_sTypedFormat = br.ReadString
			m_iFixedDataLen = br.ReadInt32

			m_edt = CType(br.ReadInt32, EDataType)

			m_FieldDefFlags = CType(br.ReadInt32, FFieldDefFlags)

			m_uidRefElementType = br.ReadInt64
			m_uidMetaRef = br.ReadInt64
			m_uidEnum = br.ReadInt64
		End If
	End Sub

	Friend Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
		bw.Write("@")
		bw.Write(CShort(21001))
		bw.Write(m_sMarker)
		bw.Write(m_sHint)
		bw.Write(m_sTypedFormat)
		bw.Write(m_iFixedDataLen)
		bw.Write(CInt(m_edt))
		bw.Write(CInt(m_FieldDefFlags))
		bw.Write(m_uidRefElementType)
		bw.Write(m_uidMetaRef)
		bw.Write(m_uidEnum)

		If Not m_termHelper Is Nothing Then
			bw.Write(True)
			m_termHelper.WriteToBw(bw)
		Else
			bw.Write(False)
		End If

		' manged fields
		Me.WriteManagementProperitesToBw_io(bw)
	End Sub

	Friend Sub TestValidate(ByVal fdesc As CFieldDesc)
		' Which data properties must match depends on the type. Flags must always match exactly.
		gAssert(fdesc.m_edt = m_edt)
		Select Case m_edt
			Case EDataType.AggReference, EDataType.CompRefCol, EDataType.CompRefSolo
				gAssert(m_uidRefElementType = fdesc.m_uidRefElementType)
				gAssert(m_uidMetaRef = fdesc.m_uidMetaRef)
			Case EDataType.Str, EDataType.Blob
				gAssert(m_iFixedDataLen = fdesc.m_iFixedDataLen)
			Case EDataType.Enumeration
				gAssert(m_uidEnum = fdesc.m_uidEnum)
		End Select

		gAssert(m_FieldDefFlags = fdesc.m_FieldDefFlags)
	End Sub

	Public Function IsManagementDifferent(ByVal fdesc As CFieldDesc) As Boolean
		Dim mdd As CManagedDependency

		If m_ManProp.IstDifferent(fdesc.m_ManProp) Then
			Return True
		End If

		' Equal counts let the paired enumeration below run in step. Dependencies are compared
		' position by position, so reordering counts as a change.
		If m_zMngdDependencies.Count <> fdesc.m_zMngdDependencies.Count Then
			Return True
		End If

		Dim mdade As System.Collections.IEnumerator = fdesc.m_zMngdDependencies.GetEnumerator()

		For Each mdy As CManagedDependency In Me.m_zMngdDependencies
			mdade.MoveNext()
			mdd = CType(mdade.Current, CManagedDependency)
			If mdd.IsDifferentTo(mdy) Then
				Return True
			End If
		Next mdy
		Return False
	End Function

	Public Sub InitManagementInfo(ByVal fdesc As CFieldDesc)
		m_ManProp.Init(fdesc.m_ManProp)
		m_zMngdDependencies = New ObjectModel.Collection(Of CManagedDependency)
		Dim mde As CManagedDependency
		For Each mde In fdesc.m_zMngdDependencies
			m_zMngdDependencies.Add(mde.Clone)
		Next mde
	End Sub

	Public Sub LoadAllFromDesc(ByVal fdesc As CFieldDesc)
		' Changeable properties and management data are loaded before the fixed data properties.
		' The dependency list is rebuilt from clones, so later edits here do not touch fdesc.
		LoadChangableProperties(fdesc)
		m_iFixedDataLen = fdesc.m_iFixedDataLen

		'edt value forever
		'we now know the type of component and the spec for the type. If this is an enum then is also carries the enum values list

		m_uidRefElementType = fdesc.m_uidRefElementType

		m_uidMetaRef = fdesc.m_uidMetaRef	'Like not part of the def. contains value list etc for given enum prop val
		m_edt = fdesc.m_edt

		m_uidEnum = fdesc.m_uidEnum
	End Sub

	Friend Sub LoadChangableProperties(ByVal fdesc As CFieldDesc)
		m_sMarker = fdesc.m_sMarker		 '   for ExcelIO Doc gen; not used a lot for this tabdef type of frag props; rather man. ref.
		m_sHint = fdesc.m_sHint
		m_sTypedFormat = fdesc.m_sTypedFormat

		m_FieldDefFlags = fdesc.m_FieldDefFlags

		If Not fdesc.m_termHelper Is Nothing Then
			' The term helper is cloned rather than shared, and a missing helper clears ours.
			m_termHelper = fdesc.m_termHelper.Clone
		Else
			m_termHelper = Nothing
		End If

		' manged fields
		Me.InitManagementInfo(fdesc)
	End Sub

	Public Sub New(ByVal pdesc As CFieldDesc)
		LoadAllFromDesc(pdesc)
	End Sub

	Public Sub New()
	End Sub

	Friend Sub New(ByVal sMarker As String, ByVal edt As EDataType)
		' String types need a length, and this overload would leave m_iFixedDataLen at 0.
		gAssert(gDataTypeToStorageType(edt) <> EStorageType.FixedLengthString, "Can not use this constructor for string types because it can not handle string length.")

		m_sMarker = sMarker
		m_edt = edt
		m_FieldDefFlags = FFieldDefFlags.None
	End Sub

	Friend Sub New(ByVal sMarker As String, ByVal edt As EDataType, ByVal sMeta As String)
		m_sMarker = sMarker
		m_edt = edt
		m_FieldDefFlags = FFieldDefFlags.None

		gAssert(False, "This type does not need a meta string.")
	End Sub

	Friend Sub New(ByVal sMarker As String, ByVal edt As EDataType, ByVal iMeta As Int64)
		m_sMarker = sMarker
		m_edt = edt
		m_FieldDefFlags = FFieldDefFlags.None

		' For any type not listed, iMeta is ignored.
		Select Case edt
			Case EDataType.Str, EDataType.Blob
				' CType from Int64 to Int32 throws OverflowException when iMeta is outside the
				' Int32 range.
				m_iFixedDataLen = CType(iMeta, Int32)
			Case EDataType.AggReference, EDataType.CompRefCol, EDataType.CompRefSolo
				m_uidRefElementType = iMeta
			Case EDataType.Enumeration
				m_uidEnum = iMeta
		End Select

	End Sub

End Class  ' can  handle out of band data.


Friend Class CEnumType
	Inherits CEnumTypeDefId	 ' This across-the-board unique code can be used to version this into more complex OOD future versions.

	' HACK ALERT
	Friend m_tmParent As CDataDictionary

	Public Sub ChangeName(ByVal sName As String)
		m_sName = sName
		m_tmParent.MakeDirty()
	End Sub

	' need this for EnumProperty val to actual Enum value converson
	Friend Function MakeEnumVal(ByVal sVal As String) As CEnum
		Dim ev As CEnum
		Dim evd As CEnumVal = Me.p_Val(sVal)
		' When sVal names no value the function falls through and returns Nothing.
		If Not evd Is Nothing Then
			ev = New CEnum(m_uid, evd.m_iVAl)
			Return ev
		End If
	End Function

	Friend Overrides Overloads Function AddVal(ByVal sVal As String, ByVal iVal As Int32, Optional ByVal sHint As String = "") As CEnumVal
		Dim ev As CEnumVal = MyBase.AddVal(sVal, iVal, sHint)
		' Every change to the values marks the owning dictionary dirty, so m_tmParent must be set.
		' Both constructors set it.
		m_tmParent.p_bDirty = True
		Return ev
	End Function

	Public Overrides Sub Event_ValueChanged()
		MyBase.Event_ValueChanged()
		Me.m_tmParent.p_bDirty = True
	End Sub

	Friend Overloads Overrides Function AddCopyVal(ByVal ev As CEnumVal) As CEnumVal
		' Marked dirty before the base call, so the flag is set even if that call throws.
		m_tmParent.p_bDirty = True
		Return MyBase.AddCopyVal(ev)
	End Function

	Friend Overrides Overloads Function AddVal(ByVal sVal As String, Optional ByVal sHint As String = "") As CEnumVal
		Dim ev As CEnumVal = MyBase.AddVal(sVal, sHint)
		m_tmParent.p_bDirty = True
		Return ev
	End Function

	Friend Overloads Overrides Sub RemoveVal(ByVal sVal As String)
		MyBase.RemoveVal(sVal)  ' calc engine side will need to find all effected rules
		m_tmParent.p_bDirty = True
	End Sub

	Public Sub io_RefreshFromFile(ByVal File As CAccessor)
		MyBase.ReadFromBr_io(File.m_BinaryReader)
	End Sub

	Public Sub io_WriteToFile(ByVal File As CChangor)
		MyBase.WriteToBw_io(CType(File, IO.BinaryWriter))
	End Sub

	Public Sub New(ByVal tmParent As CDataDictionary, ByVal sName As String, ByVal uid As Int64)	 ' canot change name
		MyBase.New(sName, uid)
		m_tmParent = tmParent
	End Sub

	Public Sub New(ByVal tmParent As CDataDictionary)	 ' canot change name
		MyBase.New("", 0)
		m_tmParent = tmParent
	End Sub

	Public Sub io_InitFromFile(ByVal File As CAccessor)
		io_RefreshFromFile(File)
	End Sub

End Class

Friend Class CCalculationPropertyDefs
	Inherits System.Collections.ObjectModel.KeyedCollection(Of String, CCalculationPropertyDef)
	Public Sub New()

	End Sub


	Protected Overloads Overrides Function GetKeyForItem(ByVal item As IXTETO.Element.CCalculationPropertyDef) As String
		' Items are keyed by m_idPropDef as text, so adding two defs with the same id throws
		' ArgumentException.
		Return item.m_idPropDef.ToString

	End Function
End Class

End Namespace
'
' EOF
'
