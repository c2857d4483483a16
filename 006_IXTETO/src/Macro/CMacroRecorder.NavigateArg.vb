Imports IXTETO.UI_General

Namespace Macro
    Partial Friend Class CActArg_Navigate
        ''' <summary>
        ''' The texts are the navigation type, qualifiers, meta value and source, in that order.
        ''' </summary>
        Public Sub New(ByVal Nav As Navigation, ByVal NavSource As ENavSource)
            MyBase.New(Nav.m_NavType.ToString, CInt(Nav.m_Qualifiers).ToString, Nav.m_iMeta.ToString, NavSource.ToString)
            m_Nav = Nav
            m_NavSource = NavSource
        End Sub

        Public Sub New(ByVal sText As String, ByVal br As System.IO.BinaryReader)
            MyBase.New(sText, br)
            m_Nav = New Navigation(CType([Enum].Parse(GetType(ENavType), p_sText(0)), ENavType), CType(CInt(p_sText(1)), EQualifiers), CInt(p_sText(2)))
            m_NavSource = CType([Enum].Parse(GetType(ENavSource), p_sText(3)), ENavSource)
        End Sub
    End Class
End Namespace
