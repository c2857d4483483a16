' Holds the lookup tables for operators and data types. Operators are keyed by their enum name and
' carry a display symbol, a word name, a precedence and an image index. Data types are keyed the
' same way and carry a display name. The module constructor fills both tables the first time the
' module is used, and all lookups read them. The precedence values here drive operator grouping
' elsewhere in the calculation code. Helpers build readable type descriptions such as "Float,
' Integer or String" by testing each data type flag in a fixed order.
Option Strict On
Option Explicit On

Imports IXTETO.UI_calc

Namespace calc
    Friend Module modCalcNames
        ''' <summary>
        ''' COp entries keyed by EMathsOp.ToString, in registration order. GetOpFromDisplay searches
        ''' them in that order.
        ''' </summary>
        Friend m_zOPs As New Collection
        ''' <summary>
        ''' CDataTypeDisplay entries keyed by EDataType.ToString.
        ''' </summary>
        Friend m_zDataTypes As New Collection

        ''' <summary>
        ''' Groups operators into arithmetic, equality, size comparison and logical classes. None
        ''' maps to Empty, and anything unlisted maps to FOpClass.None.
        ''' </summary>
        Friend Function GetOpClass(ByVal op As EMathsOp) As FOpClass
            Select Case op
                Case EMathsOp.Add, EMathsOp.Subtract, EMathsOp.Devide, EMathsOp.Multiply, EMathsOp.ToThePower
                    Return FOpClass.Mathematical
                Case EMathsOp.Equal, EMathsOp.NotEqual
                    Return FOpClass.Equality
                Case EMathsOp.GrThan, EMathsOp.LssThan, EMathsOp.GrEquThan, EMathsOp.LssEquThan
                    Return FOpClass.Size
                Case EMathsOp.LogicalAnd, EMathsOp.LogicalXor, EMathsOp.LogicalNor, EMathsOp.LogicalOr, EMathsOp.LogicalNand
                    Return FOpClass.Logical
                Case EMathsOp.None
                    Return FOpClass.Empty
                Case Else
                    Return FOpClass.None
            End Select
        End Function

        Public Function p_OpWord(ByVal op As EMathsOp) As String
            If modCalcNames.p_Op(op) Is Nothing = False Then
                Return modCalcNames.p_Op(op).m_sWordName
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' The key is the enum name, so registering the same operator twice makes Collection.Add
        ''' throw.
        ''' </summary>
        Public Sub AddOpDisplay(ByVal op As EMathsOp, ByVal sDisplay As String, ByVal sWord As String, ByVal iPrecedence As Integer, Optional ByVal imgind As Integer = -1)
            m_zOPs.Add(New COp(op, sDisplay, sWord, iPrecedence, imgind), op.ToString)
        End Sub

        ''' <summary>
        ''' Returns "" unless dtMask is among the types gIsDTSet finds in dt. Row types use the
        ''' object definition's name when uide resolves, for example "List of 'Order'", and
        ''' otherwise fall back to "Row" or "List of Rows". An enumeration adds its name in
        ''' parentheses only when uide is not -1 and the definition is found.
        ''' </summary>
        Friend Function TestAndMakeTypeString(ByVal env As IEnv, ByVal dt As EDataType, ByVal dtMask As EDataType, ByVal uide As Long) As String

            TestAndMakeTypeString = ""

            If gIsDTSet(dt, dtMask) Then
                If dtMask = EDataType.ObjCollection Then
                    Dim od As IObjDef = env.GetObjDef(uide, EGhost.No)

                    TestAndMakeTypeString = TestAndMakeTypeString & "List of "
                    If od Is Nothing = False Then
                        TestAndMakeTypeString = TestAndMakeTypeString & "'" & od.p_sName & "'"
                    Else
                        TestAndMakeTypeString = TestAndMakeTypeString & "Rows"
                    End If
                ElseIf dtMask = EDataType.Obj Then
                    Dim od As IObjDef = env.GetObjDef(uide, EGhost.No)
                    If od Is Nothing = False Then
                        TestAndMakeTypeString = TestAndMakeTypeString & od.p_sName
                    Else
                        TestAndMakeTypeString = TestAndMakeTypeString & "Row"
                    End If
                Else
                    TestAndMakeTypeString = TestAndMakeTypeString & p_DataTypeDisplay(dtMask)

                    If dtMask = EDataType.Enumeration And uide <> -1 Then
                        Dim etd As CEnumTypeDef = g_CalcSngtn.GetEtd(env, uide)
                        If etd Is Nothing = False Then
                            TestAndMakeTypeString = TestAndMakeTypeString & "("
                            TestAndMakeTypeString = TestAndMakeTypeString & etd.m_sName
                            TestAndMakeTypeString = TestAndMakeTypeString & ")"
                        End If
                    End If
                End If
            End If

        End Function

        Friend Sub TestAndAddTypeStringToList(ByVal env As IEnv, ByVal dt As EDataType, ByVal dtMask As EDataType, ByVal uide As Long, ByVal zStrings As Collection)
            Dim sTypeString As String = TestAndMakeTypeString(env, dt, dtMask, uide)
            If sTypeString <> "" Then
                zStrings.Add(sTypeString)
            End If

        End Sub

        ''' <summary>
        ''' Appends the description to sSoFar with an " or " separator, and returns sSoFar unchanged
        ''' when the flag is not set.
        ''' </summary>
        Friend Function TestAndAddTypeString(ByVal env As IEnv, ByVal dt As EDataType, ByVal dtMask As EDataType, ByVal uide As Long, ByVal sSoFar As String) As String

            If gIsDTSet(dt, dtMask) Then
                If sSoFar <> "" Then
                    sSoFar = sSoFar & " or "
                End If
                TestAndAddTypeString = sSoFar & TestAndMakeTypeString(env, dt, dtMask, uide)
            Else
                TestAndAddTypeString = sSoFar
            End If
        End Function

        ''' <summary>
        ''' Any short-circuits to "Any". Otherwise only the ten types tested below can appear, in
        ''' that fixed order, so types such as Blob or Err are never listed.
        ''' </summary>
        Public Function MakeDataTypeList(ByVal env As IEnv, ByVal dt As CDataType) As String
            Dim zStrings As New Collection
            Dim sString As String
            Dim i As Integer

            MakeDataTypeList = ""

            If dt.m_dt = EDataType.Any Then
                Return "Any"
            End If


            TestAndAddTypeStringToList(env, dt.m_dt, EDataType.Bool, -1, zStrings)
            TestAndAddTypeStringToList(env, dt.m_dt, EDataType.D8, -1, zStrings)
            TestAndAddTypeStringToList(env, dt.m_dt, EDataType.Obj, dt.p_uidElementType, zStrings)
            TestAndAddTypeStringToList(env, dt.m_dt, EDataType.ObjCollection, dt.p_uidElementType, zStrings)
            TestAndAddTypeStringToList(env, dt.m_dt, EDataType.Float, -1, zStrings)
            TestAndAddTypeStringToList(env, dt.m_dt, EDataType.Int, -1, zStrings)
            TestAndAddTypeStringToList(env, dt.m_dt, EDataType.Str, -1, zStrings)
            TestAndAddTypeStringToList(env, dt.m_dt, EDataType.Enumeration, dt.p_uidEnum, zStrings)
            TestAndAddTypeStringToList(env, dt.m_dt, EDataType.Duration, -1, zStrings)
            TestAndAddTypeStringToList(env, dt.m_dt, EDataType.ValueCollection, -1, zStrings)

            ' Items are joined with commas, but " or " goes before the last one. For three
            ' entries, Float, Integer and String, the trace is "Float", then ", Integer", then "
            ' or String".
            i = 1
            For Each sString In zStrings
                If MakeDataTypeList <> "" Then
                    If i = zStrings.Count Then
                        MakeDataTypeList = MakeDataTypeList & " or "
                    Else
                        MakeDataTypeList = MakeDataTypeList & ", "
                    End If
                End If
                MakeDataTypeList = MakeDataTypeList & sString
                i = i + 1
            Next

        End Function

        Public Function MakeDataTypeList(ByVal env As IEnv, ByVal dt As EDataType) As String
            Return MakeDataTypeList(env, New CDataType(dt))
        End Function

        Public Sub AddDataTypeDisplay(ByVal dt As EDataType, ByVal sDisplay As String)
            m_zDataTypes.Add(New IXTETO.UI_calc.CDataTypeDisplay(dt, sDisplay), dt.ToString)
        End Sub

        ''' <summary>
        ''' Only Int and Float count as castable, in either direction and to themselves. Every other
        ''' pairing, including a type with itself, returns False.
        ''' </summary>
        Friend Function AreTypesCastable(ByVal dt1 As EDataType, ByVal dt2 As EDataType) As Boolean

            Select Case dt1
                Case EDataType.Int
                    Return dt2 = EDataType.Float Or dt2 = EDataType.Int
                Case EDataType.Float
                    Return dt2 = EDataType.Float Or dt2 = EDataType.Int
                Case Else
                    Return False
            End Select

        End Function

        ''' <summary>
        ''' Precedences from low to high: comparisons 10, or/nor 20, and/nand 30, xor 40, +/- 50, *
        ''' and / 60, ^ 70. None has 0, which EnsureOperatorPrecedence treats as no operator.
        ''' </summary>
        Sub New()

            AddOpDisplay(EMathsOp.None, "", "", 0)
            AddOpDisplay(EMathsOp.Subtract, "-", "Minus", 50, 0)
            AddOpDisplay(EMathsOp.Add, "+", "Plus", 50, 1)
            AddOpDisplay(EMathsOp.Devide, "/", "DividedBy", 60, 2)
            AddOpDisplay(EMathsOp.Multiply, "*", "Times", 60, 3)
            AddOpDisplay(EMathsOp.ToThePower, "^", "ToThePower", 70, 4)
            AddOpDisplay(EMathsOp.Equal, "=", "Equals", 10, 5)
            AddOpDisplay(EMathsOp.GrEquThan, ">=", "GrOrEqu", 10, 6)
            AddOpDisplay(EMathsOp.GrThan, ">", "Gr Than", 10, 7)
            AddOpDisplay(EMathsOp.LssEquThan, "<=", "LessOrEqu", 10, 8)
            AddOpDisplay(EMathsOp.LssThan, "<", "Less Than", 10, 9)
            AddOpDisplay(EMathsOp.NotEqual, "<>", "Not Equ", 10, 10)

            AddOpDisplay(EMathsOp.LogicalOr, "or", "OR", 20)
            AddOpDisplay(EMathsOp.LogicalNor, "nor", "NOR", 20)
            AddOpDisplay(EMathsOp.LogicalAnd, "and", "AND", 30)
            AddOpDisplay(EMathsOp.LogicalNand, "nand", "NAND", 30)
            AddOpDisplay(EMathsOp.LogicalXor, "xor", "XOR", 40)

            AddDataTypeDisplay(EDataType.AggReference, "Aggregate Reference")
            AddDataTypeDisplay(EDataType.Blob, "Binary Object")
            AddDataTypeDisplay(EDataType.Bool, "Boolean")
            AddDataTypeDisplay(EDataType.CompRefCol, "Composite Reference")
            AddDataTypeDisplay(EDataType.CompRefSolo, "Composite Instance")
            AddDataTypeDisplay(EDataType.D8, "Date")
            AddDataTypeDisplay(EDataType.Obj, "Row")
            AddDataTypeDisplay(EDataType.ObjCollection, "Row list")
            AddDataTypeDisplay(EDataType.ValueCollection, "Value List")
            AddDataTypeDisplay(EDataType.Enumeration, "Enumeration")
            AddDataTypeDisplay(EDataType.Err, "Error")
            AddDataTypeDisplay(EDataType.Float, "Float")
            AddDataTypeDisplay(EDataType.Int, "Integer")
            AddDataTypeDisplay(EDataType.none, "None")
            AddDataTypeDisplay(EDataType.Duration, "Duration")
            AddDataTypeDisplay(EDataType.Str, "String")
        End Sub


        ''' <summary>
        ''' Only the input is lowercased. This matches because every registered symbol is already
        ''' lowercase, so "AND" finds LogicalAnd. Unknown text returns None, and so does "", which
        ''' matches None's empty display.
        ''' </summary>
        Friend Function GetOpFromDisplay(ByVal sDisplay As String) As EMathsOp
            For Each COp As COp In m_zOPs
                If COp.m_sDisplay = sDisplay.ToLower Then
                    Return COp.m_op
                End If
            Next
            Return EMathsOp.None

        End Function

        ''' <summary>
        ''' The operator must be registered, because p_Op returns Nothing otherwise.
        ''' </summary>
        Friend Function GetOperatorPrecedence(ByVal op As EMathsOp) As Integer
            Return modCalcNames.p_Op(op).m_iPrecedence
        End Function

        ''' <summary>
        ''' Returns Nothing for an operator that was never registered, so callers can test before
        ''' reading fields.
        ''' </summary>
        Public ReadOnly Property p_Op(ByVal op As EMathsOp) As COp

            Get
                If m_zOPs.Contains(op.ToString) Then
                    Return CType(m_zOPs(op.ToString), COp)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        ''' <summary>
        ''' Returns "" for an unregistered operator.
        ''' </summary>
        Public ReadOnly Property p_OpDisplay(ByVal op As EMathsOp) As String
            Get
                If modCalcNames.p_Op(op) Is Nothing = False Then
                    Return CType(m_zOPs(op.ToString), COp).m_sDisplay
                Else
                    Return ""
                End If
            End Get
        End Property

        Public ReadOnly Property p_OpWordName(ByVal op As EMathsOp) As String
            Get
                If modCalcNames.p_Op(op) Is Nothing = False Then
                    Return CType(m_zOPs(op.ToString), COp).m_sWordName
                Else
                    Return ""
                End If
            End Get
        End Property

        Friend Function GetDataTypeDisplay(ByVal env As IEnv, ByVal dt As CDataType) As String
            Return modCalcNames.MakeDataTypeList(env, dt)
        End Function


        ''' <summary>
        ''' No existence check is made, so dt must be one of the types registered in the module
        ''' constructor.
        ''' </summary>
        Public ReadOnly Property p_DataTypeDisplay(ByVal dt As EDataType) As String
            Get
                Return CType(m_zDataTypes(dt.ToString), IXTETO.UI_calc.CDataTypeDisplay).m_sDisplay
            End Get
        End Property


    End Module
End Namespace
