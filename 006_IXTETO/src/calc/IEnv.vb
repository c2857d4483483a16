' Core calc contracts. IEnv resolves object definitions, enum types, environment properties and
' enumerated instances, and reads and writes values in binary. IPropDef describes a typed field
' through EDataType bits, EPropDefFlags and a term. IObj answers property values under update
' args, and IValue carries operands through DoOp. IMyList and IObjList are add-and-count lists.
' Fallible calls return ETryOpenResult and pass their result back through a ByRef parameter.
Imports IXTETO.general

Namespace calc
    ''' <summary>
    ''' Gives only Add, which returns an Int32, and Count; reading goes through the inherited
    ''' IEnumerable.
    ''' </summary>
    Interface IMyList
        Inherits System.Collections.IEnumerable
        Function Add(ByVal obj As Object) As Int32
        ReadOnly Property Count() As Int32
    End Interface
    ''' <summary>
    ''' src is itself an ISelfReferenceChecker, so the check can pass from one implementer to the
    ''' next together with the zSRC collection.
    ''' </summary>
    Interface ISelfReferenceChecker
        Function CheckForSelfRefernce(ByVal src As ISelfReferenceChecker, ByVal zSRC As Collection) As Boolean
    End Interface

    Interface IPropDef
        Function MakeDataType() As CDataType
        Function p_bIsVallid() As Boolean
        ''' <summary>
        ''' Raw EDataType bits; for example (p_dt And EDataType.Number) &lt;&gt; 0 holds for Float
        ''' (&amp;H1) or Int (&amp;H2).
        ''' </summary>
        ReadOnly Property p_dt() As EDataType
        ''' <summary>
        ''' EPropDefFlags is Long-backed, so high bits such as ViewVisible (&amp;H800000000) survive
        ''' here.
        ''' </summary>
        ReadOnly Property p_Flags() As EPropDefFlags
        ''' <summary>
        ''' Property ids are Int32, while object-definition ids in IEnv are Int64.
        ''' </summary>
        ReadOnly Property p_id() As Int32
        ReadOnly Property p_imgindIcon() As Int32
        ReadOnly Property p_RefObjDef() As IObjDef
        ReadOnly Property p_sHint() As String
        ReadOnly Property p_sMarker() As String
        ReadOnly Property p_sName() As String
        ReadOnly Property p_sTypedFormat() As String
        ReadOnly Property p_term() As CTerm
        ReadOnly Property p_type() As EPropType
    End Interface

    Interface IEnv
        ''' <summary>
        ''' Ghost defaults to EGhost.No; the name overload below takes no ghost choice.
        ''' </summary>
        Function GetObjDef(ByVal id As Int64, Optional ByVal Ghost As EGhost = EGhost.No) As IObjDef
        Function GetObjDef(ByVal sName As String) As IObjDef
        Function p_EnumType(ByVal uid As Int64) As CEnumTypeDefId
        Function p_EnumType(ByVal sName As String) As CEnumTypeDefId
        ''' <summary>
        ''' BrGetValue and BwPutValue form a pair over a binary stream, so values must be read back
        ''' in the order they were written.
        ''' </summary>
        Function BrGetValue(ByVal br As System.IO.BinaryReader) As Object
        Sub BwPutValue(ByVal bw As System.IO.BinaryWriter, ByVal value As Object)
        ''' <summary>
        ''' The Int64 result matches the id type GetObjDef(Int64) accepts; iGroupSize defaults to 1.
        ''' </summary>
        Function GetNextFreeDinamicObjDefIdGroup(Optional ByVal iGroupSize As Int32 = 1) As Int64

        Function p_zEnvProps() As Collection
        ''' <summary>
        ''' Status comes back as the return value, and the environment value through the ByRef
        ''' result.
        ''' </summary>
        Function GetGetEnvValue_try(ByVal ua As CUpdateArgs, ByVal pid As Int32, ByRef result As Object) As ETryOpenResult
        Function GetEnvProp(ByVal pidEnvProp As Int32) As IPropDef
        Function GetEnvProp(ByVal sEnvProp As String) As IPropDef
        Function IsReservedWord(ByVal sLabel As String) As Boolean

        ''' <summary>for applicable envs, returns enumerated object defs in order</summary>
        Function p_EnumTypes() As Collection

        ''' <summary>enumerated object def uid</summary>
        ''' <param name="uidObjDef">object type uig</param>
        ''' <param name="idInstance">instance id and therefore the enumeration</param>
        ''' <returns>object, othwise hew reaveal the error</returns>
        Function GetInstance_try_tr(ByVal uidObjDef As Int64, ByVal idInstance As Int64, ByRef objRet As IObj) As ETryOpenResult

        ''' <summary>
        ''' Both take an object-def name and an enum key; this one yields a reference address
        ''' string, the next the original id and database id.
        ''' </summary>
        Function GetRefAddressFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef sRefAddress As String) As ETryOpenResult
        Function GetEnumRefFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef idOriginal As Int32, ByRef sidDbOriginal As String) As ETryOpenResult
        ''' <summary>
        ''' Returns the address as a plain String, with no ETryOpenResult status.
        ''' </summary>
        Function QueryUserForObjectRefAddress(ByVal formModalParent As System.Windows.Forms.Form) As String

        ''' <summary>
        ''' Takes the idOriginal and sidOriginalDb pair that GetEnumRefFromEnumKey_try_tr returns,
        ''' plus an Int64 object-def uid, and returns the IObj directly.
        ''' </summary>
        Function GetEnumRef(ByVal uidObjDef As Int64, ByVal idOriginal As Int32, ByVal sidOriginalDb As String) As IObj

    End Interface

    Interface IValue
        ''' <summary>
        ''' Combines this value with operand under an EMathsOp and returns the result as an IValue.
        ''' </summary>
        Function DoOp(ByVal Op As EMathsOp, ByVal operand As IValue) As IValue
        ''' <summary>
        ''' Each EValueType except [Nothing] has a matching To* conversion below; ToInt returns
        ''' Int64.
        ''' </summary>
        ReadOnly Property p_Type() As EValueType
        Function ToFloat() As Double
        Function ToInt() As Int64
        Function ToText() As String
        Function ToDateTime() As DateTime
        Function ToBoolean() As Boolean
        Function ToObj() As IObj
        Function ToObjList() As ZObj
        Function ToValueList() As ZValues
        Function ToTimeSpan() As TimeSpan
    End Interface

    '''<summary>Marker, provides reverence loop interface tecking method (but method is elsewhere)</summary>
    Interface IObj : Inherits IComparable

        Function EnsureOpen_try() As ETryOpenResult
        ''' <summary>
        ''' Takes an Int32 property id matching IPropDef.p_id and returns the value through ByRef
        ''' value with an ETryOpenResult status.
        ''' </summary>
        Function GetPropertyValue_try(ByVal idPropDef As Int32, ByVal ua As CUpdateArgs, ByRef value As Object) As ETryOpenResult
        ''' <summary>
        ''' Takes a CUpdateArgs where the parameter name says cycle id, the same pattern as
        ''' ISheetControl.MarkNonGarbage.
        ''' </summary>
        Sub MarkAsNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
        Function p_IsFlagSet(ByVal ObjFlags As EObjFlags) As Boolean
        ReadOnly Property p_ObjDef() As IObjDef
        ReadOnly Property p_objGhost() As IObj
        ReadOnly Property p_sInstanceTitle() As String
        ReadOnly Property p_sUniqueKey() As String
    End Interface

    ''' <summary>
    ''' Adds an IObj overload beside the inherited Add(Object); through an IObjList reference, an
    ''' IObj argument binds to the IObj overload.
    ''' </summary>
    Interface IObjList : Inherits IMyList
        ReadOnly Property p_uidRefObj() As Int64
        Function Add(ByVal obj As IObj) As Int32
    End Interface

End Namespace
