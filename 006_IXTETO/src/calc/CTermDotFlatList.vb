' Builds and evaluates a "flat list" expression: a context term yields one object or a collection
' of objects, and a fixed path of field ids is then followed from those objects, with every hit
' gathered into one list. CFlatListDef holds the path as a root element type id plus ordered field
' ids. It checks the path against object definitions from its IEnv, derives the target data type,
' renders dotted syntax and reads and writes itself in binary. Its resolvers recurse field by
' field, expanding object collections at each step. CTermDotFlatList evaluates its context term
' first and hands the resulting object or collection to the path resolvers. Its binary form is the
' base term data, then the path, then the context term, and it keeps its env in step with the path
' through Event_EnvChanged.
Imports IXTETO.Language
Imports IXTETO.general
Imports IXTETO.Element
Imports System.Collections.ObjectModel
Namespace calc


    ''' <summary>
    ''' Path definition. Field ids sit in a 1-based VB Collection, so position 1 is the field read
    ''' directly on the root object. Resolution, hints and p_pid all index from 1.
    ''' </summary>
    Friend Class CFlatListDef
        ''' <summary>
        ''' Id of the element type the path starts from. IsOkToExecute and
        ''' CTermDotFlatList.DoGetReturnType compare it against the context's element type.
        ''' </summary>
        Private m_uidRootElementType As Int64
        ''' <summary>
        ''' Ordered field ids, boxed as Int32. Order matters to IsSameAs, to serialization and to
        ''' the walk in every resolver.
        ''' </summary>
        Private m_zfidsPath As New Collection
        ''' <summary>
        ''' May be Nothing. p_sSyntax and IsOkToExecute test for that, but p_dtTarget hands it
        ''' straight to GetTargetTypeInformation, which calls GetObjDef on it.
        ''' </summary>
        Private m_env As IEnv

        ''' <summary>
        ''' Gives List only when every field resolves and the path has the shape: zero or more
        ''' object fields, then fields flagged CompositeContainer, with no object field after the
        ''' first container. Example: [object, container, container] gives List, while [container,
        ''' object] gives Bad. A missing root definition gives Bad, and an empty path on an existing
        ''' root gives List.
        ''' </summary>
        Public Function IsOkAsFieldTerm(ByVal env As IEnv) As EFieldRes
            Dim rc As EFieldRes = EFieldRes.Bad
            Dim bWorksAbsoluteResolution As Boolean
            Dim bIsFieldAnAbsoluteField As Boolean
            Dim propdef As IPropDef
            Dim od As IObjDef
            Dim fid As Int32

            ' The root is looked up with EGhost.No, but each later step moves on to p_odGhost of
            ' the referenced definition, so this check walks a different chain from IsOkToExecute
            ' and MakeSyntax, which follow p_RefObjDef.
            od = env.GetObjDef(m_uidRootElementType, EGhost.No)
            bIsFieldAnAbsoluteField = True
            If od IsNot Nothing Then
                bWorksAbsoluteResolution = True
                For Each fid In m_zfidsPath
                    propdef = od.p_Prop(fid)
                    If propdef Is Nothing Then
                        bWorksAbsoluteResolution = False
                        Exit For
                    End If
                    ' The flag records whether only object fields have been seen so far. An object
                    ' field that comes after a non-object field breaks the required shape.
                    If ToCalcType(propdef.p_dt) = ECalcDataType.Obj Then
                        If bIsFieldAnAbsoluteField = False Then
                            bWorksAbsoluteResolution = False
                            Exit For
                        End If
                    Else
                        bIsFieldAnAbsoluteField = False
                        ' A non-object field is accepted only when the CompositeContainer bit is
                        ' set in its flags.
                        If (propdef.p_Flags And EPropDefFlags.CompositeContainer) = 0 Then
                            bWorksAbsoluteResolution = False
                            Exit For
                        End If
                    End If
                    ' Every step, container or object, must name a referenced definition so that
                    ' the next field id can be looked up.
                    od = propdef.p_RefObjDef
                    If od Is Nothing Then
                        bWorksAbsoluteResolution = False
                        Exit For
                    End If
                    od = od.p_odGhost
                Next
                ' Any early exit leaves rc at its initial Bad.
                If bWorksAbsoluteResolution Then
                    rc = EFieldRes.List
                End If
            End If

            Return rc
        End Function

        ''' <summary>
        ''' Number of fields in the path, the same value as p_nParts.
        ''' </summary>
        Public ReadOnly Property p_iNumDots() As Int32
            Get
                Return m_zfidsPath.Count
            End Get
        End Property
        ''' <summary>
        ''' Equal when the root type ids match and the field ids match pair by pair in order. The
        ''' environment is not compared.
        ''' </summary>
        Public Function IsSameAs(ByVal fld As CFlatListDef) As Boolean
            Dim i As Int32
            Dim zvEnum As IEnumerator
            Dim zvEnum2 As IEnumerator

            If Me.m_uidRootElementType <> fld.m_uidRootElementType Then
                Return False
            End If
            ' Counts are compared first, so the two enumerators advance in lockstep and the
            ' MoveNext on the other path below always has an element.
            If Me.m_zfidsPath.Count <> fld.m_zfidsPath.Count Then
                Return False
            End If
            zvEnum = fld.m_zfidsPath.GetEnumerator
            zvEnum2 = Me.m_zfidsPath.GetEnumerator
            While zvEnum2.MoveNext
                i = CType(zvEnum2.Current, Int32)
                zvEnum.MoveNext()
                If i <> CType(zvEnum.Current, Int32) Then
                    Return False
                End If
            End While
            Return True
        End Function
        ''' <summary>
        ''' Called from CTermDotFlatList.Event_EnvChanged so that syntax and target-type lookups use
        ''' the term's current environment.
        ''' </summary>
        Friend Sub SetEnv(ByVal env As IEnv)
            m_env = env
        End Sub
        ''' <summary>
        ''' The base row type must be the root type. With an env set, each field must then exist on
        ''' the definition reached so far, moving by p_RefObjDef. Without an env, only the root
        ''' check runs.
        ''' </summary>
        Friend Function IsOkToExecute(ByVal dtBase As CDataType, ByRef sError As String) As Boolean
            Dim fid As Int32
            Dim pd As IPropDef
            Dim od As IObjDef

            If dtBase.p_uidElementType <> m_uidRootElementType Then
                sError = "Unexpected base row type in list expression"
                Return False
            End If
            If m_env IsNot Nothing Then
                od = m_env.GetObjDef(m_uidRootElementType, EGhost.No)
                For Each fid In m_zfidsPath
                    ' A missing root definition also lands here, so it reports the reference-type
                    ' message. The last field having no reference type is no error, because the
                    ' loop ends after that assignment.
                    If od Is Nothing Then
                        sError = "Field has no reference type."
                        Return False
                    End If
                    pd = od.p_Prop(fid)
                    If pd Is Nothing Then
                        sError = "Row type not found."
                        Return False
                    End If
                    od = pd.p_RefObjDef
                Next
            End If
            Return True
        End Function
        ''' <summary>
        ''' Copy whose path has its own Collection, so AddField on the copy leaves this instance
        ''' unchanged. The env reference is shared.
        ''' </summary>
        Public Function Clone() As CFlatListDef
            Return New CFlatListDef(Me)
        End Function
        Public Sub New(ByVal FlatListDef As CFlatListDef)
            Dim n As Int32
            Dim zvEnum As IEnumerator

            Me.m_env = FlatListDef.m_env
            Me.m_uidRootElementType = FlatListDef.m_uidRootElementType
            zvEnum = FlatListDef.m_zfidsPath.GetEnumerator
            While zvEnum.MoveNext
                n = CType(zvEnum.Current, Int32)
                Me.m_zfidsPath.Add(n)
            End While
        End Sub
        ''' <summary>
        ''' Falls back to a fixed message instead of throwing when no environment has been set.
        ''' </summary>
        Public ReadOnly Property p_sSyntax() As String
            Get
                If m_env IsNot Nothing Then
                    Return Me.MakeSyntax(m_env)
                End If
                Return "Unable to produce the syntax because m_env is not set."
            End Get
        End Property
        ''' <summary>
        ''' Default property with a 1-based index. Callers read the first field as p_pid(1).
        ''' </summary>
        Default Friend ReadOnly Property p_pid(ByVal index As Integer) As Int32
            Get
                Return CType(m_zfidsPath.Item(index), Int32)
            End Get
        End Property
        ''' <summary>
        ''' Recomputed from the environment on every read, with no caching. MakeEmptyList,
        ''' MakeDataType and GetListTypeDescription each read it more than once.
        ''' </summary>
        Friend ReadOnly Property p_dtTarget() As CDataType
            Get
                Return GetTargetTypeInformation(Me.m_env)
            End Get
        End Property
        ''' <summary>
        ''' Layout: Int64 root type id, Int32 field count, then that many Int32 field ids. The
        ''' reading constructor must consume exactly this sequence.
        ''' </summary>
        Friend Sub WriteToBw(ByVal Bw As IO.BinaryWriter)
            Dim fid As Int32
            Dim cPath As Int32 = m_zfidsPath.Count
            Dim zvEnum As IEnumerator

            Bw.Write(Me.m_uidRootElementType)
            Bw.Write(cPath)
            zvEnum = Me.m_zfidsPath.GetEnumerator
            While zvEnum.MoveNext
                fid = CType(zvEnum.Current, Int32)
                Bw.Write(fid)
            End While
        End Sub
        ''' <summary>
        ''' Reads the WriteToBw layout. A count of zero or less skips the loop and leaves an empty
        ''' path.
        ''' </summary>
        Public Sub New(ByVal env As IEnv, ByVal br As IO.BinaryReader)
            Dim fid As Int32
            Dim i As Int32
            Dim cPath As Int32

            Me.m_env = env
            Me.m_uidRootElementType = br.ReadInt64
            cPath = br.ReadInt32
            For i = 1 To cPath
                fid = br.ReadInt32
                Me.m_zfidsPath.Add(fid)
            Next
        End Sub
        ''' <summary>
        ''' Recursive step, where index is the 1-based position of the field to read on objContext.
        ''' At the last position the value is appended to zResult; otherwise the walk recurses into
        ''' each referenced object with index + 1. Example: path [a, b] where a holds three objects,
        ''' each with an integer b, adds three integers.
        ''' </summary>
        Private Function Resolve_try_tr(ByVal ResAssist As CResAssist, ByVal objContext As IObj, ByVal ua As CUpdateArgs, ByVal index As Int32, ByRef zResult As IMyList, ByVal TransType As ETransType) As ETryOpenResult
            Dim result As Object
            Dim rc As ETryOpenResult
            Dim od As IObjDef
            Dim pd As IPropDef
            Dim objElement As IObj
            Dim objChild As ZObj
            Dim fn As EDataType
            Dim bIsListEndOfPath As Boolean
            Dim vTemp As Object
            Dim valuescollTemp As ZValues


            ' A GetField transaction is answered by throwing, carrying the current object and the
            ' whole path, before anything is opened.
            If TransType = ETransType.GetField Then
                Throw New CException_TermFindField(objContext, m_zfidsPath)
            End If
            ' Fires only while reading the last field and only when not nested in another flat
            ' list's context evaluation. Reaching the object being validated as parent there is
            ' signalled by CException_ParentVerified.
            If TransType = ETransType.VerifyParent Then
                If index = m_zfidsPath.Count And Not ResAssist.IsCalledAsSubOfFlatList Then
                    If objContext Is ResAssist.m_objValidatingAsParent Then
                        Throw New CException_ParentVerified
                    End If
                End If
            End If
            rc = ETryOpenResult.OK
            If rc = ETryOpenResult.OK Then
                ' The object must open before its definition or values are read. A non-OK result
                ' is returned unchanged and adds nothing.
                rc = objContext.EnsureOpen_try
                If rc = ETryOpenResult.OK Then
                    od = objContext.p_ObjDef
                    If od IsNot Nothing Then
                        ' A field id missing from this object's definition leaves rc at OK and
                        ' adds nothing, so that object simply contributes no items.
                        pd = od.p_Prop(p_pid(index))
                        If pd IsNot Nothing Then
                            rc = objContext.GetPropertyValue_try(p_pid(index), ua, result)
                            ' A Nothing value also contributes nothing while the walk still counts
                            ' as successful.
                            If result IsNot Nothing And rc = ETryOpenResult.OK Then
                                ' Greater than or equal to Count marks the final field of the
                                ' path.
                                bIsListEndOfPath = index >= m_zfidsPath.Count
                                ' Dispatch uses the calc-only data type, so several stored kinds
                                ' collapse onto Obj and ObjCollection here.
                                fn = ConvertDataTypeToCalcOnlyDataType(pd.p_dt)
                                If fn = EDataType.Obj Then
                                    objElement = gCastToObj_re(result, EThrowOnNothing.Yes)
                                    If objElement IsNot Nothing Then
                                        ' During a marking transaction every object the path
                                        ' passes through is marked, not only those added to the
                                        ' result.
                                        If TransType = ETransType.MarkingNonGarbage Then
                                            objElement.MarkAsNonGarbage(ua)
                                        End If

                                        If bIsListEndOfPath Then
                                            zResult.Add(result)
                                        Else
                                            rc = Resolve_try_tr(ResAssist, objElement, ua, index + 1, zResult, TransType)
                                        End If
                                    End If
                                ElseIf fn = EDataType.ObjCollection Then
                                    ' A collection field fans out: each element is marked when
                                    ' marking, then added at the path end or recursed into.
                                    objChild = gCastToZElements_re(result, EThrowOnNothing.Yes)
                                    If result IsNot Nothing Then
                                        For Each objElement In objChild
                                            If TransType = ETransType.MarkingNonGarbage Then
                                                objElement.MarkAsNonGarbage(ua)
                                            End If
                                            If bIsListEndOfPath Then
                                                zResult.Add(objElement)
                                            Else
                                                rc = Resolve_try_tr(ResAssist, objElement, ua, index + 1, zResult, TransType)
                                                ' The first failing element stops the loop and its
                                                ' code is returned. Items already appended stay in
                                                ' zResult.
                                                If rc <> ETryOpenResult.OK Then
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    End If
                                ElseIf fn = EDataType.D8 Or fn = EDataType.Duration Or fn = EDataType.Float Or fn = EDataType.Int Then
                                    ' Scalar fields are accepted only as the last field of the
                                    ' path.
                                    If bIsListEndOfPath Then
                                        zResult.Add(result)
                                    Else
                                        ' Scalar values use an integer in IXTETO such as pidDateTrans.pidEnumDetailLevel.
                                        ' A list may be targetted at an integer, e.g. .valuecollum.valuecoll.pid_val
                                        ' Continuing a path past a scalar field is not supported.
                                        gStop()
                                    End If
                                Else
                                    ' A value collection at the path end is flattened, so its
                                    ' values join the list one by one rather than as one nested
                                    ' entry.
                                    If fn = EDataType.ValueCollection Then
                                        If bIsListEndOfPath Then
                                            valuescollTemp = CType(result, ZValues)
                                            If valuescollTemp IsNot Nothing Then
                                                For Each vTemp In valuescollTemp
                                                    zResult.Add(vTemp)
                                                Next
                                            End If
                                        Else
                                            gStop()
                                        End If 'bIsListEndOfPath Then
                                    End If
                                End If
                            End If 'result IsNot Nothing And rc = ETryOpenResult.OK Then
                        End If
                    End If ' od IsNot Nothing Then
                End If '       If rc = ETryOpenResult.OK Then ' end try open
            End If ' If rc = OK then
            Return rc
        End Function
        ''' <summary>
        ''' Picks the container from the target type: ZObj of the target element type for object
        ''' kinds, or ZValues of a matching kind for Int and Float (both Number), Duration and D8.
        ''' Any other target, such as Str or Err, leaves zResult unassigned, so the function returns
        ''' Nothing.
        ''' </summary>
        Public Function MakeEmptyList() As IMyList
            Dim zResult As IMyList
            Select Case Me.p_dtTarget.m_dt
                Case EDataType.Obj, EDataType.CompRefSolo, EDataType.CompRefCol, EDataType.AggReference
                    zResult = New ZObj(Me.p_dtTarget.p_uidElementType)
                Case EDataType.Int, EDataType.Float
                    zResult = New ZValues(EValueCollectionType.Number)
                Case EDataType.Duration
                    zResult = New ZValues(EValueCollectionType.Duration)
                Case EDataType.D8
                    zResult = New ZValues(EValueCollectionType.DateTime)
            End Select
            Return zResult
        End Function

        ''' <summary>
        ''' Entry point for one context object. A fresh list is made and the recursion starts at
        ''' field 1. An empty path gives GeneralFailure. An Err target, or a target with no list
        ''' kind, leaves zResult unchanged and returns OK.
        ''' </summary>
        Public Function Resolve_try_tr(ByVal ResAssist As CResAssist, ByVal objContext As IObj, ByVal ua As CUpdateArgs, ByRef zResult As IMyList, ByVal TransType As ETransType) As ETryOpenResult
            Dim rc As ETryOpenResult

            rc = ETryOpenResult.OK

            If TransType = ETransType.GetField Then
                Throw New CException_TermFindField(objContext, m_zfidsPath)
            End If
            If m_zfidsPath.Count > 0 Then
                If Me.p_dtTarget.m_dt <> EDataType.Err Then
                    zResult = MakeEmptyList()
                    If zResult IsNot Nothing Then
                        rc = Resolve_try_tr(ResAssist, objContext, ua, 1, zResult, TransType)
                    End If
                End If
            Else
                rc = ETryOpenResult.GeneralFailure
            End If
            Return rc
        End Function
        ''' <summary>
        ''' Entry point for a collection of context objects. All elements feed one shared list, so
        ''' results are concatenated in element order. Example: two context objects whose one-field
        ''' path yields two children each give four entries. The first failure stops the remaining
        ''' elements.
        ''' </summary>
        Public Function Resolve_try_tr(ByVal ResAssist As CResAssist, ByVal zobjContext As ZObj, ByVal ua As CUpdateArgs, ByRef zResult As IMyList, ByVal TransType As ETransType) As ETryOpenResult
            Dim objContext As IObj
            Dim rc As ETryOpenResult

            rc = ETryOpenResult.OK
            If TransType = ETransType.VerifyParent Then
                ' For a single-field path, a context element that is the object being validated as
                ' parent throws before any field of any element is read.
                If Not ResAssist.IsCalledAsSubOfFlatList And m_zfidsPath.Count = 1 Then
                    For Each objContext In zobjContext
                        If objContext Is ResAssist.m_objValidatingAsParent Then
                            Throw New CException_ParentVerified
                        End If
                    Next
                End If
            End If
            If m_zfidsPath.Count > 0 Then
                zResult = MakeEmptyList()
                If zResult IsNot Nothing Then
                    For Each objContext In zobjContext
                        If TransType = ETransType.MarkingNonGarbage Then
                            ' This does not appear to be the correct check optimization
                            ' given the stricture below
                            objContext.MarkAsNonGarbage(ua)
                        End If
                        ' Each element starts again at field 1 but appends to the same zResult.
                        rc = Resolve_try_tr(ResAssist, objContext, ua, 1, zResult, TransType)
                        If rc <> ETryOpenResult.OK Then
                            Exit For
                        End If
                    Next
                End If
            Else
                rc = ETryOpenResult.GeneralFailure
            End If

            Return rc
        End Function

        ''' <summary>
        ''' Starts with an empty path. Fields are appended with AddField, and their order defines
        ''' the path.
        ''' </summary>
        Public Sub New(ByVal env As IEnv, ByVal uidRootElementType As Int64)
            m_env = env
            m_uidRootElementType = uidRootElementType
        End Sub

        Public Sub AddField(ByVal fid As Int32)
            m_zfidsPath.Add(fid)
        End Sub
        ''' <summary>
        ''' Joins the property names with "." along p_RefObjDef, for example names Tasks and Cost
        ''' give "Tasks.Cost". If any step cannot be resolved the whole result is "", never a
        ''' partial path, and an empty path also gives "".
        ''' </summary>
        Friend Function MakeSyntax(ByVal env As IEnv) As String
            Dim pd As IPropDef
            Dim fid As Int32
            Dim rc As String
            Dim od As IObjDef
            Dim vSyntax As String = ""

            od = env.GetObjDef(m_uidRootElementType, EGhost.No)
            For Each fid In m_zfidsPath
                If od Is Nothing Then
                    rc = ""
                    GoTo DoneNoOp
                End If
                pd = od.p_Prop(fid)
                If pd Is Nothing Then
                    rc = ""
                    GoTo DoneNoOp
                End If
                If vSyntax <> "" Then
                    vSyntax &= "."
                End If
                vSyntax &= pd.p_sName
                od = pd.p_RefObjDef
            Next
            Return vSyntax
DoneNoOp:
            Return rc
        End Function
        Public Function GetRootType(ByVal env As IEnv) As IObjDef
            Return env.GetObjDef(m_uidRootElementType, EGhost.No)
        End Function
        Friend ReadOnly Property p_nParts() As Int32
            Get
                Return m_zfidsPath.Count
            End Get
        End Property
        ''' <summary>
        ''' Starts as Obj of the root type. Each Obj or ObjCollection step moves to the referenced
        ''' definition and tags dt with its id, so a collection step still reports the element type,
        ''' matching the flattened result. The first scalar step sets the type and ends the walk, so
        ''' fields after it are never examined. A missing definition or property gives Err.
        ''' </summary>
        Private Function GetTargetTypeInformation(ByVal env As IEnv) As CDataType
            Dim dt As New CDataType(EDataType.Obj, m_uidRootElementType)
            Dim propdef As IPropDef
            Dim x As Int32
            Dim od As IObjDef
            Dim zvEnum As IEnumerator
            Dim indPath As Int32
            Dim dtValues As CDataType

            od = env.GetObjDef(m_uidRootElementType, EGhost.No)
            indPath = 1
            zvEnum = m_zfidsPath.GetEnumerator
            While zvEnum.MoveNext
                x = CType(zvEnum.Current, Int32)
                If od Is Nothing Then
                    dt.m_dt = EDataType.Err
                    Exit While
                End If
                propdef = od.p_Prop(x)
                If propdef Is Nothing Then
                    dt.m_dt = EDataType.Err
                    Exit While
                End If
                ' Example: root R, field a is a collection referencing T, field b is Int. The
                ' first step gives Obj tagged with T's id, the second gives Int and stops.
                Select Case ConvertDataTypeToCalcOnlyDataType(propdef.p_dt)
                    Case EDataType.Obj, EDataType.ObjCollection
                        od = propdef.p_RefObjDef
                        If od Is Nothing Then
                            dt.m_dt = EDataType.Err
                            Exit While
                        End If
                        dt.m_dt = EDataType.Obj
                        dt.SetTag(od.p_id)
                    Case Else
                        ' Clearing the definition makes the check after the Select end the walk
                        ' for every non-object field.
                        od = Nothing
                        ' A value collection maps by its kind: DateTime to D8, Duration to
                        ' Duration and Number to Float. Any other kind leaves dt as the previous
                        ' step set it.
                        If propdef.p_dt = EDataType.ValueCollection Then
                            dtValues = propdef.MakeDataType
                            If dtValues IsNot Nothing Then
                                If dtValues.p_ValueCollectionType = EValueCollectionType.DateTime Then
                                    dt.m_dt = EDataType.D8
                                ElseIf dtValues.p_ValueCollectionType = EValueCollectionType.Duration Then
                                    dt.m_dt = EDataType.Duration
                                ElseIf dtValues.p_ValueCollectionType = EValueCollectionType.Number Then
                                    dt.m_dt = EDataType.Float
                                End If
                            End If
                        Else
                            dt.m_dt = ConvertDataTypeToCalcOnlyDataType(propdef.p_dt)
                        End If
                End Select
                If od Is Nothing Then
                    Exit While
                End If
                indPath += 1
            End While

            Return dt

        End Function
        ''' <summary>
        ''' Plural phrase for hints, derived from p_dtTarget. For example, an Obj target whose
        ''' definition is named Task gives "'Task' rows".
        ''' </summary>
        Friend Function GetListTypeDescription(ByVal env As IEnv) As String
            Dim od As IObjDef
            Select Case p_dtTarget.m_dt
                Case EDataType.Obj
                    od = env.GetObjDef(p_dtTarget.p_uidElementType, EGhost.No)
                    If od Is Nothing Then
                        Return "unrecognized rows"
                    Else
                        Return "'" & od.p_sName & "' rows"
                    End If
                Case EDataType.Int, EDataType.Float
                    Return "numbers"
                Case EDataType.Duration
                    Return "durations"
                Case EDataType.D8
                    Return "dates"
                Case EDataType.none, EDataType.Err
                    Return "unknown"
                Case EDataType.Str
                    Return "strings"
                Case Else
                    gStop()
                    Return "unknown"
            End Select
        End Function
        Friend ReadOnly Property p_uidBase() As Int64
            Get
                Return m_uidRootElementType
            End Get
        End Property
        ''' <summary>
        ''' The type of the whole resolved list: an object target becomes ObjCollection of the same
        ''' element type, and scalar targets become a value collection of the matching kind, with
        ''' Int and Float both mapping to Number.
        ''' </summary>
        Friend Function MakeDataType(ByVal dtBase As CDataType) As CDataType
            Select Case Me.p_dtTarget.m_dt
                Case EDataType.Obj
                    Return New CDataType(EDataType.ObjCollection, Me.p_dtTarget.p_uidElementType)
                Case EDataType.Int, EDataType.Float
                    Return New CDataType(EDataType.ValueCollection, CType(EValueCollectionType.Number, Int64))
                Case EDataType.Duration
                    Return New CDataType(EDataType.ValueCollection, CType(EValueCollectionType.Duration, Int64))
                Case EDataType.D8
                    Return New CDataType(EDataType.ValueCollection, CType(EValueCollectionType.DateTime, Int64))
                Case EDataType.Str
                    Return New CDataType(EDataType.ValueCollection, CType(EValueCollectionType.String, Int64))
                Case EDataType.none, EDataType.Err, EDataType.Any
                    Return New CDataType(EDataType.Err)
                Case Else
                    Return New CDataType(EDataType.Err)
            End Select
        End Function
        ''' <summary>
        ''' Definition of the list's elements: the target element type when the target is Obj,
        ''' otherwise the root type's definition.
        ''' </summary>
        Public Function GetReferenceType(ByVal env As IEnv) As IObjDef
            Dim od As IObjDef

            od = env.GetObjDef(m_uidRootElementType, EGhost.No)
            If Me.p_dtTarget IsNot Nothing Then
                If Me.p_dtTarget.m_dt = EDataType.Obj Then
                    od = env.GetObjDef(p_dtTarget.p_uidElementType, EGhost.No)
                End If
            End If
            Return od
        End Function


    End Class

    ''' <summary>
    ''' Term that evaluates m_termContext, then applies the m_fld path to whatever it returns,
    ''' producing one flat list.
    ''' </summary>
    Friend Class CTermDotFlatList
        Inherits CTerm
        Private m_fld As CFlatListDef
        ''' <summary>
        ''' Never Nothing after either public constructor. The one without a context term installs a
        ''' CTermPassThru.
        ''' </summary>
        Friend m_termContext As CTerm

        Public Function IsOkAsFieldTerm(ByVal env As IEnv) As EFieldRes
            Return m_fld.IsOkAsFieldTerm(env)
        End Function
        Public ReadOnly Property p_iNumDots() As Int32
            Get
                Return m_fld.p_iNumDots
            End Get
        End Property
        ''' <summary>
        ''' Without a context term the function ends without a Return and so yields the default
        ''' False.
        ''' </summary>
        Public Overrides Function DoContainsTermType(ByVal t As System.Type) As Boolean
            If m_termContext IsNot Nothing Then
                Return m_termContext.ContainsTermType(t)
            End If
        End Function
        Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As Collection(Of CCreatedImg))
            If m_termContext IsNot Nothing Then
                m_termContext.AssureAbsoluteRefs(zCreatedImgs)
            End If
        End Sub
        Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
            If m_termContext IsNot Nothing Then
                Return m_termContext.ContainsSymbol(sSymbol)
            End If
        End Function
        ''' <summary>
        ''' Compares the context terms and path definitions structurally. Nothing on one side and
        ''' not the other makes them differ.
        ''' </summary>
        Public Overrides Function IsSameAs(ByVal term As CTerm) As Boolean
            If IsType(term, GetType(CTermDotFlatList)) Then
                With CType(term, CTermDotFlatList)
                    If (m_termContext Is Nothing) <> (.m_termContext Is Nothing) Then
                        Return False
                    End If
                    If m_termContext IsNot Nothing Then
                        If Not m_termContext.IsSameAs(.m_termContext) Then
                            Return False
                        End If
                    End If
                    If (m_fld Is Nothing) <> (.m_fld Is Nothing) Then
                        Return False
                    End If
                    If m_fld IsNot Nothing Then
                        If Not m_fld.IsSameAs(.m_fld) Then
                            Return False
                        End If
                    End If
                    Return True
                End With
            End If
            Return False
        End Function
        ''' <summary>
        ''' Pushes this term's m_env down to the context term and the path, so that target types and
        ''' syntax are computed against the same environment.
        ''' </summary>
        Public Overrides Sub Event_EnvChanged()
            MyBase.Event_EnvChanged()
            If m_termContext IsNot Nothing Then
                m_termContext.SetNewEnv(Me.m_env)
            End If
            If Me.m_fld IsNot Nothing Then
                m_fld.SetEnv(Me.m_env)
            End If
        End Sub
        ''' <summary>
        ''' Deep copy of both parts. A term built without a context gets a CTermPassThru context in
        ''' its clone through the second constructor.
        ''' </summary>
        Public Overrides Function DoClone() As CTerm
            If m_termContext IsNot Nothing Then
                Return New CTermDotFlatList(m_env, m_termContext.Clone, m_fld.Clone)
            Else
                Return New CTermDotFlatList(m_env, m_fld.Clone)
            End If
        End Function
        Public Overrides ReadOnly Property p_type() As ETermType
            Get
                Return ETermType.FlatList
            End Get
        End Property
        ''' <summary>
        ''' Order matters: the context must be executable before its return type is asked for, and
        ''' that type is the base the path checks its root against.
        ''' </summary>
        Friend Overloads Overrides Function Do_IsOkToExecute(ByVal dtContext As CDataType, ByRef sError As String) As Boolean
            Dim dtBase As CDataType
            If m_fld Is Nothing Then
                Return False
            End If
            If Not m_termContext.IsOkToExecute(dtContext, sError) Then
                Return False
            End If
            dtBase = m_termContext.GetReturnType(dtContext, sError)
            If dtBase Is Nothing Then
                Return False
            End If
            If Not m_fld.IsOkToExecute(dtBase, sError) Then
                Return False
            End If

            Return True
        End Function
        ''' <summary>
        ''' Base term data, then the path, then the context term. The binary constructor reads them
        ''' back in the same order.
        ''' </summary>
        Public Overrides Sub WriteToBw(ByVal Bw As IO.BinaryWriter)
            MyBase.WriteToBw(Bw)
            m_fld.WriteToBw(Bw)
            m_termContext.WriteToBw(Bw)
        End Sub

        Friend Sub New(ByVal env As IEnv, ByVal br As IO.BinaryReader)
            MyBase.New(env, br)
            Me.m_fld = New CFlatListDef(env, br)
            m_termContext = gBrGetTerm(env, br)
        End Sub
        ''' <summary>
        ''' The context must yield Obj or ObjCollection of the path's root type, or else an error
        ''' message is set. The list type from MakeDataType is returned even then, so callers must
        ''' test sError. Example: a context of root objects with a numeric target gives a Number
        ''' value collection.
        ''' </summary>
        Friend Overloads Overrides Function DoGetReturnType(ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Dim dt As CDataType
            dt = m_termContext.GetReturnType(dtContext, sError)
            If dt IsNot Nothing And sError = "" Then
                'I need the base type of the context term
                'In order to detect a failure of initialization of the FldDef at compile time
                If (dt.m_dt <> EDataType.Obj And dt.m_dt <> EDataType.ObjCollection) Or dt.p_uidElementType <> m_fld.p_uidBase Then
                    sError = "Extension base is inappropriate."
                End If
                Return m_fld.MakeDataType(dt)
            Else
                Return Nothing
            End If
        End Function
        Public Sub New(ByVal env As IEnv, ByVal termContext As CTerm, ByVal fld As CFlatListDef)
            MyBase.New(env)
            m_termContext = termContext
            m_fld = fld
        End Sub
        Public Sub New(ByVal env As IEnv, ByVal fld As CFlatListDef)
            MyBase.New(env)
            m_termContext = New CTermPassThru(env)
            m_fld = fld
        End Sub

        ''' <summary>
        ''' A one-field path over a single-object context reuses the dot-field hint for that field.
        ''' Otherwise text is built only when both the root and reference type names resolve.
        ''' Example: root Project, syntax Tasks.Cost and a Float target give "the
        ''' 'Project::Tasks.Cost' compound list of numbers" as FullBody.
        ''' </summary>
        Friend Overrides Function MakeHint(ByVal HintPart As CTerm.EHintPart, ByVal iHintLevel As Int32, ByVal dtContext As CDataType, ByVal env As IEnv) As String
            Dim sHint As String
            Dim od As IObjDef
            Dim odRef As IObjDef
            Dim sTypeName As String
            Dim sError As String
            Dim dt As CDataType
            Dim sRefType As String

            sTypeName = ""
            od = m_fld.GetRootType(env)
            If od IsNot Nothing Then
                sTypeName = od.p_sName
            End If

            sHint = ""
            sError = ""
            dt = m_termContext.GetReturnType(dtContext, sError)
            If sError = "" And dt IsNot Nothing Then
                If dt.m_dt = EDataType.Obj And m_fld.p_nParts = 1 Then
                    sHint = CTermDotField.MakeDotFieldHint(HintPart, iHintLevel, od, m_fld.p_pid(1), env)
                Else
                    sRefType = ""
                    odRef = m_fld.GetReferenceType(env)
                    If odRef IsNot Nothing Then
                        sRefType = odRef.p_sName
                    End If
                    If sRefType <> "" And sTypeName <> "" Then
                        Select Case HintPart
                            Case CTerm.EHintPart.Header
                                sHint = "Compound list of " + m_fld.GetListTypeDescription(env)
                            Case CTerm.EHintPart.FullBody
                                Dim sCompound As String
                                sCompound = ""
                                ' "compound" is added only when the path has more than one field.
                                If m_fld.p_nParts > 1 Then
                                    sCompound = "compound "
                                End If
                                sHint = "the '" + od.p_sName + "::" + m_fld.MakeSyntax(env) + "' " + sCompound + "list of " + m_fld.GetListTypeDescription(env)
                            Case CTerm.EHintPart.BodyPart
                                sHint = sTypeName + " :: " + m_fld.MakeSyntax(env)
                        End Select
                    End If
                End If
            End If

            Return sHint
        End Function
        ''' <summary>
        ''' An empty context syntax gets no dot, so the result is just the dotted path.
        ''' </summary>
        Friend Overrides Function DoMakeSyntax(ByVal env As IEnv, ByVal zNamedTerms As Collection, ByVal ExpType As EExpType) As String
            Dim vSyntax As String
            vSyntax = m_termContext.MakeSyntax(env, zNamedTerms, EExpType.SubExp, CTerm.ERecursiveCall.Yes)
            If vSyntax <> "" Then
                vSyntax += "."
            End If
            vSyntax = vSyntax + m_fld.MakeSyntax(env)
            Return vSyntax
        End Function

        Public Overrides Function bIsEmpty() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Evaluates the context term, then dispatches on its value: Nothing gives an empty list of
        ''' the target type, an object or object collection goes to the matching path resolver, and
        ''' any other kind gives Nothing. result is assigned only when rc is OK.
        ''' </summary>
        Friend Overrides Function DoResolve_try_tr(ByVal val As Object,
            ByVal ResAssist As CResAssist, ByVal ua As CUpdateArgs,
            ByRef result As Object, ByVal TransType As ETransType) As ETryOpenResult
            Dim rc As ETryOpenResult
            Dim objList As IMyList
            Dim objcollList As ZObj
            Dim objContext As IObj
            Dim indKind As EDataType


            rc = ETryOpenResult.OK
            ' The push and pop bracket the context evaluation, so IsCalledAsSubOfFlatList is set
            ' while it runs. That suppresses the parent-verification throws in nested flat lists,
            ' which check that flag.
            ResAssist.PushCalledAsSubOfFlatList()
            rc = Me.m_termContext.Resolve_try(val, ResAssist, ua, "", val)
            ResAssist.PopCalledAsSubOfFlatList()
            If rc = ETryOpenResult.OK Then
                ' From here val is treated as the context term's value.
                If val Is Nothing Then
                    result = m_fld.MakeEmptyList
                Else
                    indKind = gGetDataType(val)
                    If indKind = EDataType.ObjCollection Then
                        objcollList = CType(val, ZObj)
                        rc = m_fld.Resolve_try_tr(ResAssist, objcollList, ua, objList, TransType)
                    ElseIf indKind = EDataType.Obj Then
                        objContext = gCastToObj_re(val, EThrowOnNothing.Yes)
                        If objContext IsNot Nothing Then
                            ' The context object is marked here because the single-object resolver
                            ' starts on its fields and never marks the object itself.
                            If TransType = ETransType.MarkingNonGarbage Then
                                objContext.MarkAsNonGarbage(ua)
                            End If
                            rc = m_fld.Resolve_try_tr(ResAssist, objContext, ua, objList, TransType)
                        End If
                    Else
                        objList = Nothing
                    End If
                    If rc = ETryOpenResult.OK Then
                        result = objList
                    End If
                End If
            End If
            Return rc
        End Function
    End Class

    ''' <summary>
    ''' Thrown by resolution as a signal when the object being validated as parent is reached. It
    ''' carries no data.
    ''' </summary>
    Class CException_ParentVerified
        Inherits Exception

    End Class

    ''' <summary>
    ''' Thrown for GetField transactions, carrying the host object and the field ids of the path
    ''' being looked up.
    ''' </summary>
    Class CException_TermFindField
        Inherits Exception
        Friend m_objHost As IObj = Nothing
        Friend m_zPid As New Collection
        Public Sub New(ByVal objHost As IObj, ByVal pid As Int32)
            Me.m_objHost = objHost
            Me.m_zPid.Add(pid)
        End Sub
        ''' <summary>
        ''' Copies the ids into the exception's own Collection, so later changes to the caller's
        ''' path do not alter what the exception reports.
        ''' </summary>
        Public Sub New(ByVal objHost As IObj, ByVal zPid As Collection)
            Dim pid As Int32
            Dim zvEnum As IEnumerator
            Me.m_objHost = objHost
            zvEnum = zPid.GetEnumerator
            While zvEnum.MoveNext
                pid = CType(zvEnum.Current, Int32)
                Me.m_zPid.Add(pid)
            End While
        End Sub
    End Class

End Namespace
