Imports IXTETO.general

Namespace calc
    ''' <summary>
    ''' A data type: the EDataType flags plus one tag, which is the element type uid for rows and
    ''' row lists, the enum uid for enumerations, the EValueCollectionType for value lists and the
    ''' length for strings. An Err type carries its message in p_sError.
    ''' </summary>
    Friend Class CDataType
        Friend m_dt As EDataType = EDataType.none
        Private m_i64Tag As Int64 = 0
        Private m_sError As String = ""

        Public Sub New(ByVal dt As EDataType)
            m_dt = dt
        End Sub

        Public Sub New(ByVal dt As EDataType, ByVal i64Tag As Int64)
            m_dt = dt
            m_i64Tag = i64Tag
        End Sub

        Public Sub New(ByVal sError As String)
            m_dt = EDataType.Err
            m_sError = sError
        End Sub

        Public Sub New(ByVal dt As CDataType)
            m_dt = dt.m_dt
            m_i64Tag = dt.m_i64Tag
            m_sError = dt.m_sError
        End Sub

        Friend ReadOnly Property p_TagValue64() As Int64
            Get
                Return m_i64Tag
            End Get
        End Property

        Friend Sub SetTag(ByVal i64Tag As Int64)
            m_i64Tag = i64Tag
        End Sub

        Friend ReadOnly Property p_uidElementType() As Int64
            Get
                Return m_i64Tag
            End Get
        End Property

        Friend ReadOnly Property p_uidEnum() As Int64
            Get
                Return m_i64Tag
            End Get
        End Property

        Friend ReadOnly Property p_ValueCollectionType() As EValueCollectionType
            Get
                Return CType(m_i64Tag, EValueCollectionType)
            End Get
        End Property

        Friend ReadOnly Property p_StrLen() As Integer
            Get
                Return CInt(m_i64Tag)
            End Get
        End Property

        Friend ReadOnly Property p_sError() As String
            Get
                Return m_sError
            End Get
        End Property

        Friend ReadOnly Property p_bIsNone() As Boolean
            Get
                Return m_dt = EDataType.none
            End Get
        End Property

        Friend Function bIs(ByVal dt As EDataType) As Boolean
            Return (m_dt And dt) <> 0
        End Function

        Friend Function GetCalcType() As ECalcDataType
            Return ToCalcType(m_dt)
        End Function

        ''' <summary>
        ''' Field reference kinds become the row kinds the calculator works with.
        ''' </summary>
        Friend Sub EnsureCalcType()
            m_dt = ConvertDataTypeToCalcOnlyDataType(m_dt)
        End Sub

        Friend Function MakeCalcCacheDataType(ByRef uid As Int64) As EDataType
            uid = m_i64Tag
            Return ConvertDataTypeToCalcOnlyDataType(m_dt)
        End Function

        ''' <summary>
        ''' True for a single concrete type a field can hold (rows and row lists as references);
        ''' masks, errors, none, Nothing and value lists are not field types.
        ''' </summary>
        Friend Function IsValidFieldType() As Boolean
            Select Case m_dt
                Case EDataType.Float, EDataType.Int, EDataType.Str, EDataType.D8, EDataType.Bool, EDataType.Enumeration, EDataType.Duration, EDataType.Obj, EDataType.ObjCollection
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Friend Function IsExactlyTheSameAs(ByVal dt As CDataType) As Boolean
            If dt Is Nothing Then Return False
            Return m_dt = dt.m_dt AndAlso m_i64Tag = dt.m_i64Tag AndAlso m_sError = dt.m_sError
        End Function

        ''' <summary>
        ''' dtRequired is a set of flags; a value of this type may stand where any one of them is
        ''' wanted. A required none accepts anything, Int and Float stand for each other, and a
        ''' required tag (row type, enum, value list type) must match when both sides give one.
        ''' </summary>
        Friend Function CanBeCastToAnyOf(ByVal dtRequired As CDataType) As Boolean
            If dtRequired Is Nothing Then Return True
            If dtRequired.m_dt = EDataType.none Then Return True
            If m_dt = EDataType.none Or m_dt = EDataType.Err Then Return False
            If m_dt = EDataType.Any Or dtRequired.m_dt = EDataType.Any Then Return True

            Dim dtThis As EDataType = ConvertDataTypeToCalcOnlyDataType(m_dt)
            Dim dtReq As EDataType = ConvertDataTypeToCalcOnlyDataType(dtRequired.m_dt)
            Dim dtCommon As EDataType = dtThis And dtReq
            If dtCommon = EDataType.none Then
                If (dtThis And EDataType.Number) <> 0 And (dtReq And EDataType.Number) <> 0 Then Return True
                Return False
            End If

            If (dtCommon And Not (EDataType.Obj Or EDataType.ObjCollection Or EDataType.Enumeration Or EDataType.ValueCollection)) <> 0 Then Return True
            If (dtCommon And (EDataType.Obj Or EDataType.ObjCollection)) <> 0 Then
                If dtRequired.m_i64Tag <= 0 Or m_i64Tag <= 0 Or dtRequired.m_i64Tag = m_i64Tag Then Return True
            End If
            If (dtCommon And EDataType.Enumeration) <> 0 Then
                If dtRequired.m_i64Tag <= 0 Or m_i64Tag <= 0 Or dtRequired.m_i64Tag = m_i64Tag Then Return True
            End If
            If (dtCommon And EDataType.ValueCollection) <> 0 Then
                If dtRequired.m_i64Tag = 0 Or m_i64Tag = 0 Or (dtRequired.m_i64Tag And m_i64Tag) <> 0 Then Return True
            End If
            Return False
        End Function

        Friend Function IsCompatibleWith(ByVal dtRequired As CDataType) As Boolean
            Return CanBeCastToAnyOf(dtRequired)
        End Function

        ''' <summary>
        ''' The type as the user reads it, with row and enumeration names from env.
        ''' </summary>
        Friend Default ReadOnly Property p_Display(ByVal env As IEnv) As String
            Get
                If m_dt = EDataType.Err Then Return m_sError
                Return modCalcNames.MakeDataTypeList(env, Me)
            End Get
        End Property

        ''' <summary>
        ''' The type without names from an environment, e.g. "Integer or Float".
        ''' </summary>
        Friend ReadOnly Property p_sSimpleName() As String
            Get
                If m_dt = EDataType.Any Then Return "Any"
                Dim s As String = ""
                Dim dt As EDataType
                For Each dt In New EDataType() {EDataType.Bool, EDataType.D8, EDataType.Obj, EDataType.ObjCollection, EDataType.Float, EDataType.Int, EDataType.Str, EDataType.Enumeration, EDataType.Duration, EDataType.ValueCollection}
                    If bIs(dt) Then
                        If s <> "" Then s = s & " or "
                        s = s & modCalcNames.p_DataTypeDisplay(dt)
                    End If
                Next
                If s = "" Then s = modCalcNames.p_DataTypeDisplay(EDataType.none)
                Return s
            End Get
        End Property

    End Class
End Namespace
