' String value that is lower-cased once on construction, so equality and concatenation work on the
' lower-case forms; for example, LoStr("ABC") equals LoStr("abc"). Converts to String by widening
' and from String by narrowing.
Namespace general
Friend Structure LoStr
    Private m_s As String

    Public Sub New(ByVal value As String)
        ' value must not be Nothing; a default LoStr holds Nothing.
        m_s = value.ToLower()
    End Sub

    Public Shared Widening Operator CType(ByVal value As LoStr) As String
        Return value.m_s
    End Operator

    Public Shared Narrowing Operator CType(ByVal value As String) As LoStr
        Dim h As LoStr = New LoStr(value)
        Return h
    End Operator

    Public Overloads Function ToString() As String
        Return m_s
    End Function

    Public Shared Operator +(ByVal h1 As LoStr, ByVal h2 As LoStr) As LoStr
        Dim a As LoStr
        ' The concatenation is turned back into a LoStr through the narrowing conversion; "ab"
        ' plus "cd" gives "abcd".
        a = h1.m_s + h2.m_s

        Return a
    End Operator


    Public Shared Operator =(ByVal h1 As LoStr, ByVal h2 As LoStr) As Boolean
        Return h1.m_s = h2.m_s
    End Operator
    Public Shared Operator <>(ByVal h1 As LoStr, ByVal h2 As LoStr) As Boolean
        Return h1.m_s <> h2.m_s

    End Operator


    Public ReadOnly Property ToLower() As String
        Get
            Return m_s
        End Get

    End Property
End Structure
End Namespace
