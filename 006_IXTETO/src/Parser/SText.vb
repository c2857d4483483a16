Namespace Parser

''' <summary>
''' A cursor over a text for the parsers. m_at is the current index; past the end the current
''' character reads as ChrW(0), which characterizes as EOL.
''' </summary>
Class SText

    Enum ESimType
        EOL
        WhiteSpace
        AlphaUnderscore
        digit
        dot
        Comma
        Colon
        Hash
        Quote
        OpenBracket
        CloseBracket
        OpenSqrBracket
        CloseSqrBracket
        OpChar
        Accepted
        ''' <summary>
        ''' Not a character class of its own: AdvancePast takes it as letters, digits and
        ''' underscores.
        ''' </summary>
        AlphaNumerics
    End Enum

    Friend m_sText As String
    Friend m_at As Integer = 0

    Public Sub New(ByVal sText As String)
        If sText Is Nothing Then sText = ""
        m_sText = sText
    End Sub

    Public Shared Function CharacterizeAsSimple(ByVal c As Char) As ESimType
        Select Case c
            Case ChrW(0), ControlChars.Cr, ControlChars.Lf : Return ESimType.EOL
            Case " "c, ControlChars.Tab : Return ESimType.WhiteSpace
            Case "_"c : Return ESimType.AlphaUnderscore
            Case "."c : Return ESimType.dot
            Case ","c : Return ESimType.Comma
            Case ":"c : Return ESimType.Colon
            Case "#"c : Return ESimType.Hash
            Case """"c : Return ESimType.Quote
            Case "("c : Return ESimType.OpenBracket
            Case ")"c : Return ESimType.CloseBracket
            Case "["c : Return ESimType.OpenSqrBracket
            Case "]"c : Return ESimType.CloseSqrBracket
            Case "+"c, "-"c, "*"c, "/"c, "^"c, "="c, "<"c, ">"c : Return ESimType.OpChar
        End Select
        If Char.IsDigit(c) Then Return ESimType.digit
        If Char.IsLetter(c) Then Return ESimType.AlphaUnderscore
        If Char.IsWhiteSpace(c) Then Return ESimType.WhiteSpace
        Return ESimType.Accepted
    End Function

    Public Shared Function CharacterizeASNumberPart(ByVal c As Char) As ENumberPart
        Return SExpression.CharacterizeASNumberPart(c)
    End Function

    Public Function [Char](ByVal i As Integer) As Char
        If i < 0 OrElse i >= m_sText.Length Then Return ChrW(0)
        Return m_sText(i)
    End Function

    ''' <summary>
    ''' The character iOffset places after the current one.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal iOffset As Integer) As Char
        Get
            Return [Char](m_at + iOffset)
        End Get
    End Property

    Public ReadOnly Property p_At() As Char
        Get
            Return [Char](m_at)
        End Get
    End Property

    Public ReadOnly Property p_CharacterizeAt() As ESimType
        Get
            Return CharacterizeAsSimple(p_At)
        End Get
    End Property

    Public ReadOnly Property p_CharacterizeNext() As ESimType
        Get
            Return CharacterizeAsSimple([Char](m_at + 1))
        End Get
    End Property

    Public ReadOnly Property p_bIsAtEnd() As Boolean
        Get
            Return m_at >= m_sText.Length
        End Get
    End Property

    Public Sub Advance()
        If m_at < m_sText.Length Then m_at += 1
    End Sub

    ''' <summary>
    ''' Returns the character it stops at.
    ''' </summary>
    Public Function SkipWhiteSpace() As Char
        While p_CharacterizeAt = ESimType.WhiteSpace
            Advance()
        End While
        Return p_At
    End Function

    ''' <summary>
    ''' Stops on c, or at the end.
    ''' </summary>
    Public Sub AdvanceTo(ByVal c As Char)
        While Not p_bIsAtEnd AndAlso p_At <> c
            Advance()
        End While
    End Sub

    ''' <summary>
    ''' Stops on the first character of the given type, or at the end.
    ''' </summary>
    Public Sub AdvanceTo(ByVal SimType As ESimType)
        While Not p_bIsAtEnd AndAlso p_CharacterizeAt <> SimType
            Advance()
        End While
    End Sub

    Public Sub AdvancePast(ByVal SimType As ESimType)
        While Not p_bIsAtEnd AndAlso IsOfType(p_At, SimType)
            Advance()
        End While
    End Sub

    Private Shared Function IsOfType(ByVal c As Char, ByVal SimType As ESimType) As Boolean
        Dim t As ESimType = CharacterizeAsSimple(c)
        If SimType = ESimType.AlphaNumerics Then Return t = ESimType.AlphaUnderscore OrElse t = ESimType.digit
        Return t = SimType
    End Function

    ''' <summary>
    ''' True when it stops on c. ChrW(0) is found at the end.
    ''' </summary>
    Public Function SkipToChar(ByVal c As Char) As Boolean
        AdvanceTo(c)
        Return p_At = c
    End Function

    ''' <summary>
    ''' Skips the run of characters equal to the current one and returns its length.
    ''' </summary>
    Public Function SkipRepeats() As Integer
        Dim c As Char = p_At
        Dim i As Integer = 0
        While Not p_bIsAtEnd AndAlso p_At = c
            Advance()
            i += 1
        End While
        Return i
    End Function

    ''' <summary>
    ''' Skips to the next digit or point. False when none is left.
    ''' </summary>
    Public Function SkipToStartOfNumber() As Boolean
        While Not p_bIsAtEnd AndAlso CharacterizeASNumberPart(p_At) = ENumberPart.none
            Advance()
        End While
        Return Not p_bIsAtEnd
    End Function

    ''' <summary>
    ''' Reads the digits and point at the current position.
    ''' </summary>
    Friend Function GetNumber_fe(ByVal er As general.EErrorResponse, ByRef sError As String) As Double
        Dim iStart As Integer = m_at
        While CharacterizeASNumberPart(p_At) <> ENumberPart.none
            Advance()
        End While
        Dim d As Double
        If Double.TryParse(GetSubString(iStart), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        sError = "'" & GetSubString(iStart) & "' is not a number."
        If er = general.EErrorResponse.ThrowError Then Throw New general.CException_FormatingError(sError)
        Return 0
    End Function

    ''' <summary>
    ''' Reads the run of characters of the current character's type.
    ''' </summary>
    Public Function GetWordOfContinusousSimpleCharacterization() As String
        Dim iStart As Integer = m_at
        Dim t As ESimType = p_CharacterizeAt
        While Not p_bIsAtEnd AndAlso p_CharacterizeAt = t
            Advance()
        End While
        Return GetSubString(iStart)
    End Function

    ''' <summary>
    ''' The text from iStart up to the current position.
    ''' </summary>
    Public Function GetSubString(ByVal iStart As Integer) As String
        If iStart >= m_at Then Return ""
        Return m_sText.Substring(iStart, System.Math.Min(m_at, m_sText.Length) - iStart)
    End Function

End Class

End Namespace
