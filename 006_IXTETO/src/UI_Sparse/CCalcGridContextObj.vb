' Gives the calc engine a read-only object that stands for one grid cell. CCalcGridContextObjDef
' describes a "GridCell" type with two object-reference properties, col and row, that point at the
' column and row elements. CCalcGridContextObj holds the current pair of eiids. A caller sets that
' pair through SetEiids before asking a term to resolve against the object, and
' GetPropertyValue_try then returns the column or row eiid by property id. The def builds a
' property def only for each object def passed to its constructor.
Option Explicit On 
Option Strict On

Namespace UI_Sparse
''' <summary>
''' One instance is shared by a calc grid's cells and repointed at each cell by SetEiids, rather
''' than a new object being made per cell.
''' </summary>
Friend Class CCalcGridContextObj
	Implements calc.IObj


	''' <summary>
	''' Returned by p_ObjDef, so the engine reads property ids and flags from this def.
	''' </summary>
	Friend m_objDef As CCalcGridContextObjDef
	''' <summary>
	''' Set only by a successful SetEiids; p_sUniqueKey reads both, so it needs that call first.
	''' </summary>
	Friend m_eiidX As Element.CEIID
	Friend m_eiidY As Element.CEIID

	Sub New(ByVal objDef As CCalcGridContextObjDef)
		m_objDef = objDef
	End Sub

	''' <summary>
	''' Both eiids must be occupied, or neither field changes and False is returned; a failed call
	''' leaves the previous pair in place.
	''' </summary>
	Function SetEiids(ByVal eiidX As Element.CEIID, ByVal eiidY As Element.CEIID) As Boolean
		Dim fRes As Boolean = False

		If Element.IsEiidOccupied(eiidX) And (Element.IsEiidOccupied(eiidY)) Then
			m_eiidX = eiidX
			m_eiidY = eiidY
			fRes = True
		End If
		SetEiids = fRes

	End Function

	'
	'   IObj interface methods and properties
	'
	Function EnsureOpen_try() As general.ETryOpenResult Implements calc.IObj.EnsureOpen_try
		'
		' our eiids are always open
		'
		Return general.ETryOpenResult.OK

	End Function

	Sub MarkAsNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs) Implements calc.IObj.MarkAsNonGarbage

	End Sub

	Function p_IsFlagSet(ByVal ObjFlags As calc.EObjFlags) As Boolean Implements calc.IObj.p_IsFlagSet

	End Function

	ReadOnly Property p_ObjDef() As calc.IObjDef Implements calc.IObj.p_ObjDef
		Get
			Return m_objDef
		End Get
	End Property

	''' <summary>
	''' The object acts as its own ghost, in line with HasNoGhost on the def.
	''' </summary>
	ReadOnly Property p_objGhost() As calc.IObj Implements calc.IObj.p_objGhost
		Get
			Return Me
		End Get
	End Property

	ReadOnly Property p_objParent() As calc.IObj
		Get
			Return Nothing
		End Get
	End Property

	ReadOnly Property p_sInstanceTitle() As String Implements calc.IObj.p_sInstanceTitle
		Get
			Return ""
		End Get
	End Property

	''' <summary>
	''' Joins the two unique ids with a dot, e.g. column id 12 and row id 7 give "12.7".
	''' </summary>
	ReadOnly Property p_sUniqueKey() As String Implements calc.IObj.p_sUniqueKey
		Get
			Return (m_eiidX.p_iUniqueID).ToString & "." & m_eiidY.p_iUniqueID.ToString

		End Get
	End Property

	Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
		Return 0
	End Function

	''' <summary>
	''' Col gives the column eiid and Row gives the row eiid; any other id returns GeneralFailure
	''' and leaves value untouched.
	''' </summary>
	Function GetPropertyValue_try(ByVal idPropDef As Integer, ByVal ua As calc.CUpdateArgs, ByRef value As Object) As general.ETryOpenResult Implements calc.IObj.GetPropertyValue_try
		Select Case idPropDef
			Case CCalcGridContextObjDef.k_idPropDef_Col
				value = m_eiidX
			Case CCalcGridContextObjDef.k_idPropDef_Row
				value = m_eiidY
			Case Else
				Return general.ETryOpenResult.GeneralFailure
		End Select
		Return general.ETryOpenResult.OK
	End Function
End Class

Friend Class CCalcGridContextObjDef
	Implements calc.IObjDef

	''' <summary>
	''' Both p_Prop overloads and GetPropertyValue_try switch on these ids.
	''' </summary>
	Friend Const k_idPropDef_Col As Integer = 29898765
	Friend Const k_idPropDef_Row As Integer = 29898766
	Friend Const k_sName As String = "GridCell"

	Private m_env As calc.IEnv
	Private m_store As Store.CStore

	'
	'   the element type that both the X and Y entries belong to
	'
	'   may only be an eltype or a project
	'
	Private m_pdX As calc.CPropDef_ObjRef
	Private m_pdY As calc.CPropDef_ObjRef

	''' <summary>
	''' Set from the object defs given to New; they suffix the property names, so a missing def
	''' leaves plain "col" or "row".
	''' </summary>
	Private m_sXType As String = ""
	Private m_sYType As String = ""

	''' <summary>
	''' e.g. an X def named Task gives "colTask".
	''' </summary>
	ReadOnly Property p_sProperty_Col() As String
		Get
			Return "col" & m_sXType
		End Get
	End Property

	ReadOnly Property p_sProperty_Row() As String
		Get
			Return "row" & m_sYType
		End Get
	End Property

	Sub New(ByVal store As Store.CStore, ByVal env As calc.IEnv, ByVal odX As calc.IObjDef, ByVal odY As calc.IObjDef)

		m_env = env
		m_store = store

		' Both property defs share these flags, OnlyRead among them.
		Dim edFlags As calc.EPropDefFlags = calc.EPropDefFlags.AffectOthers Or calc.EPropDefFlags.AffectsDynLabel Or _
			calc.EPropDefFlags.OnlyRead Or calc.EPropDefFlags.StoredUpdateFirst

		' When odX is Nothing, m_pdX stays Nothing and the name stays "col".
		If Not odX Is Nothing Then
			m_sXType = odX.p_sName
			m_pdX = New calc.CPropDef_ObjRef(k_idPropDef_Col, p_sProperty_Col, odX, -1, "", edFlags)
		End If
		If Not odY Is Nothing Then
			m_sYType = odY.p_sName
			m_pdY = New calc.CPropDef_ObjRef(k_idPropDef_Row, p_sProperty_Row, odY, -1, "", edFlags)
		End If
	End Sub

	'
	'   The methods and properties needed by the IObjDef interface
	'

	ReadOnly Property p_Flags() As calc.EObjDefFlags Implements calc.IObjDef.p_Flags
		Get
			Return (calc.EObjDefFlags.PropMevesReadOnly Or calc.EObjDefFlags.HasNoGhost Or _
					calc.EObjDefFlags.IsReadOnly)
		End Get
	End Property

	ReadOnly Property p_id() As Long Implements calc.IObjDef.p_id
		Get
			Return 120020006
		End Get
	End Property

	ReadOnly Property p_odGhost() As calc.IObjDef Implements calc.IObjDef.p_odGhost
		Get
			Return Me
		End Get
	End Property

	ReadOnly Property p_Prop(ByVal id As Integer) As calc.IPropDef Implements calc.IObjDef.p_Prop
		Get
			Select Case id
				Case k_idPropDef_Col
					Return m_pdX
				Case k_idPropDef_Row
					Return m_pdY
				Case Else
					Return Nothing
			End Select
		End Get
	End Property

	''' <summary>
	''' Matches against names built from the X and Y type names, so a name lookup depends on the
	''' defs given to New.
	''' </summary>
	ReadOnly Property p_Prop(ByVal sName As String) As calc.IPropDef Implements calc.IObjDef.p_Prop
		Get
			Select Case sName
				Case p_sProperty_Col
					Return m_pdX
				Case p_sProperty_Row
					Return m_pdY
				Case Else
					Return Nothing
			End Select
		End Get
	End Property

	ReadOnly Property p_sName() As String Implements calc.IObjDef.p_sName
		Get
			Return k_sName
		End Get
	End Property

	''' <summary>
	''' A new collection is built on each call, holding X first and then Y.
	''' </summary>
	ReadOnly Property p_zPropDefs() As Microsoft.VisualBasic.Collection Implements calc.IObjDef.p_zPropDefs
		Get
			Dim z As New Microsoft.VisualBasic.Collection

			z.Add(m_pdX)
			z.Add(m_pdY)
			Return z
		End Get
	End Property

End Class

End Namespace
