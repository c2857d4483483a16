' Holds one constant value in m_value as an expression term and hands it back unchanged when the
' expression is resolved. The value's runtime type name is matched against the k_sType_ constants
' in two places: p_DataType maps it to a CDataType for type checking, and DoMakeSyntax turns it
' back into expression text, which MakeHint reuses. The value is stored through the environment's
' BrGetValue and BwPutValue after the base term's fields, so the reading constructor and WriteToBw
' must keep the same order. A literal holds no symbols or nested terms and is always reported as
' executable.
#Region " Imports "

Imports IXTETO.general

Imports System.IO
Imports System.TimeSpan

#End Region ' Imports

Namespace calc

Public Class CTermLiteral : Inherits CTerm

#Region " Inherited methods and properties "

    ' - Do stuff like IsSameAs and Clone

    Public Overrides Function DoContainsTermType(ByVal t As System.Type) As Boolean
        Return False
    End Function

    Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Two literals match when both values are Nothing, or when both are set and Equals agrees. The
    ''' first clause makes sure Equals is only reached when neither side is Nothing.
    ''' </summary>
    Public Overrides Function IsSameAs(ByVal term As CTerm) As Boolean
        If IsType(term, GetType(CTermLiteral)) Then
            Dim tlit As CTermLiteral = term
            Return ((m_value Is Nothing) = (tlit.m_value Is Nothing)) AndAlso _
                    ((m_value Is Nothing) OrElse m_value.Equals(tlit.m_value))
        End If
        Return False
    End Function

    ''' <summary>
    ''' Replaces the value without any type check, so a later p_DataType or DoMakeSyntax call may
    ''' hit the gStop branch for an unsupported type.
    ''' </summary>
    Friend Sub SetValue(ByVal value As Object)
        m_value = value
    End Sub

    Public Overrides Function DoClone() As CTerm
        ' The new literal is built with the same m_value object, not a copy of it.
        Return New CTermLiteral(m_env, m_value)
    End Function

#End Region ' Inherited methods and properties

#Region " Syntax methods and properties "

    Public Overrides ReadOnly Property p_type() As ETermType
        Get
            Return ETermType.Literal
        End Get
    End Property

    Friend Overrides Function Do_IsOkToExecute(ByVal dtContext As CDataType, ByRef sError As String) As Boolean
        Return True
    End Function

    Friend Overrides Function DoGetReturnType(ByVal dtContext As CDataType, ByRef sError As String) As CDataType
        Return p_DataType
    End Function

    Friend ReadOnly Property p_DataType() As CDataType
        Get
            If m_value IsNot Nothing Then
                Dim sTypename As String = ""
                ' Objects implementing IObj are mapped to k_sType_IObj first, because their own
                ' class names would not match any case below.
                If IsInterface(m_value, GetType(IObj)) Then
                    sTypename = k_sType_IObj
                Else
                    sTypename = m_value.GetType().Name
                End If
                Select Case sTypename
                    Case k_sType_Boolean : Return New CDataType(EDataType.Bool)
                    Case k_sType_Date : Return New CDataType(EDataType.D8)
                    Case k_sType_Duration : Return New CDataType(EDataType.Duration)
                    Case k_sType_Double : Return New CDataType(EDataType.Float)
                    Case k_sType_Int32 : Return New CDataType(EDataType.Int)
                    Case k_sType_String : Return New CDataType(EDataType.Str)
                    ' Enumeration and object literals also carry an id: the enum's uid, or the id
                    ' of the object's definition.
                    Case k_sType_Enum : Return New CDataType(EDataType.Enumeration, DirectCast(m_value, CEnum).m_uidEnum)
                    Case k_sType_IObj : Return New CDataType(EDataType.Obj, DirectCast(m_value, IObj).p_ObjDef.p_id)
                    ' An unsupported runtime type stops in gStop and then yields EDataType.none.
                    Case Else
                        gStop()
                        Return New CDataType(EDataType.none)
                End Select
            End If
            ' A Nothing value is typed as EDataType.Nothing, not as an error.
            Return New CDataType(EDataType.Nothing)
        End Get
    End Property

    Friend Overrides Function DoResolve_try_tr(ByVal val As Object, ByVal valThis As CResAssist, ByVal ua As CUpdateArgs, _
          ByRef result As Object, ByVal TransType As ETransType) As ETryOpenResult
        ' The arguments are ignored: the result is always the stored value with OK.
        result = m_value
        Return ETryOpenResult.OK
    End Function

    Friend Overrides Function DoMakeSyntax(ByVal env As IEnv, ByVal zNamedTerms As Collection, ByVal ExpType As EExpType) As String
        If m_value IsNot Nothing Then
            ' Unlike p_DataType, this matches the raw class name, so IObj values land in Case
            ' Else.
            Select Case m_value.GetType.Name
                Case k_sType_Boolean
                    If CBool(m_value) Then Return "TRUE" Else Return "FALSE"
                Case k_sType_Date
                    ' Dates are wrapped in # marks around their ToString text.
                    Return "#" & m_value.ToString & "#"
                Case k_sType_Double, k_sType_Int32
                    Return m_value.ToString
                Case k_sType_String
                    Dim sStr As String = m_value.ToString
                    Dim sQ As String = ""
                    Dim i As Int32
                    ' Each double quote is doubled, so the text a"b becomes "a""b" once the outer
                    ' quotes are added.
                    For i = 0 To sStr.Length - 1
                        sQ = sQ + sStr.Chars(i)
                        If sStr.Chars(i) = """"c Then sQ += """"
                    Next
                    Return """" + sQ + """"
                Case k_sType_Enum
                    Dim e As CEnum = DirectCast(m_value, CEnum)
                    Dim etd As CEnumTypeDef = g_CalcSngtn.GetEtd(m_env, e.m_uidEnum)
                    ' If no enum type definition is found, control falls through to the Return
                    ' Nothing at the end.
                    If etd IsNot Nothing Then Return etd.m_sName & "." & etd.p_sEnum(e.m_nValue)
                Case k_sType_Duration
                    ' The duration is formatted with the "AWDHMSF90" pattern, then every space is
                    ' removed.
                    Return (IXTETO.UI_Format.modFormat.Format_DurationToString(CType(m_value, System.TimeSpan), _
                          "AWDHMSF90")).Replace(" ", "")
                Case Else
                    ' IObj values produce no text and also end at the final Return Nothing.
                    If m_value.GetType.GetInterface(GetType(IObj).Name) IsNot Nothing Then

                    Else
                        gStop()
                        Return Nothing
                    End If
            End Select

        Else
            Return "Nothing"
        End If
        Return Nothing
    End Function

#End Region ' Syntax methods and properties

#Region " Creation/Destruction methods "

    ''' <summary>
    ''' Reads the base fields first, then the value, mirroring the order in WriteToBw.
    ''' </summary>
    Friend Sub New(ByVal env As IEnv, ByVal br As BinaryReader)
        MyBase.New(env, br)
        m_value = env.BrGetValue(br)
    End Sub

    Public Overrides Sub WriteToBw(ByVal Bw As BinaryWriter)
        MyBase.WriteToBw(Bw)
        m_env.BwPutValue(Bw, m_value)
    End Sub

    Friend Sub New(ByVal env As IEnv)
        MyBase.New(env)
        m_value = Nothing
    End Sub

    Friend Sub New(ByVal env As IEnv, ByVal value As Object)
        MyBase.New(env)
        m_value = value
    End Sub

#End Region ' Creation/Destruction methods

#Region " Misc methods and properties "

    ''' <summary>
    ''' A literal is never empty, even when its value is Nothing.
    ''' </summary>
    Public Overrides Function bIsEmpty() As Boolean
        Return False
    End Function

    Friend Overrides Function MakeHint(ByVal HintPart As EHintPart, ByVal iHintLevel As Integer, _
          ByVal dtContext As CDataType, ByVal env As IEnv) As String
        Select Case HintPart
            Case EHintPart.Header
                ' Header and BodyPart both reuse the generated syntax; FullBody is an empty
                ' string.
                Return "Literal - '" + MakeSyntax(m_env, Nothing, EExpType.Exp, ERecursiveCall.No) + "'"
            Case EHintPart.FullBody
                Return ""
            Case EHintPart.BodyPart
                Return MakeSyntax(m_env, Nothing, EExpType.Exp, ERecursiveCall.No)
            Case Else
                Return Nothing
        End Select
    End Function

#End Region ' Misc methods and properties

    ''' <summary>
    ''' The initializer's fresh Object is replaced by every constructor shown above.
    ''' </summary>
    Friend m_value As Object = New Object

End Class

End Namespace
