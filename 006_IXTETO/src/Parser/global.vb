' Names the single characters that make up the expression syntax as Char constants: brackets,
' separators, operators, currency and other symbols.
Namespace Parser
Module [global]

    Friend Const k_charOpenBracket As Char = "("c
    Friend Const k_charCloseBracket As Char = ")"c
    Friend Const k_charComma As Char = ","c
    Friend Const k_charHash As Char = "#"c
    ''' <summary>
    ''' Inside a Visual Basic string literal a doubled quote stands for one, so this is the single
    ''' double-quote character.
    ''' </summary>
    Friend Const k_charQuotes As Char = """"c
    Friend Const k_charDot As Char = "."c
    Friend Const k_charColon As Char = ":"c
    Friend Const k_charSpace As Char = " "c
    Friend Const k_charMinus As Char = "-"c
    Friend Const k_charPlus As Char = "+"c
    Friend Const k_charTimes As Char = "*"c
    Friend Const k_charDevide As Char = "/"c
    Friend Const k_charGreaterThan As Char = ">"c
    Friend Const k_charLessThan As Char = "<"c
    Friend Const k_charPowerThan As Char = "^"c
    Friend Const k_charEqual As Char = "="c
    Friend Const k_charDollar As Char = "$"c
    ''' <summary>
    ''' This literal is outside ASCII, so the source file's encoding must keep it intact.
    ''' </summary>
    Friend Const k_charPound As Char = "£"c
    Friend Const k_charUnderscore As Char = "_"c
    Friend Const k_charPercent As Char = "%"c
    Friend Const k_charAmpersand As Char = "&"c
    Friend Const k_charExclamation As Char = "!"c
    Friend Const k_charAt As Char = "@"c
    Friend Const k_charOpenSqrBracket As Char = "["c
    Friend Const k_charCloseSqrBracket As Char = "]"c

End Module
End Namespace
