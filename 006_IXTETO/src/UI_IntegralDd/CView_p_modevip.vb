Namespace UI_IntegralDd
    ''' <summary>
    ''' Type of the property design page's m_modevip field, which nothing reads or sets.
    ''' </summary>
    Friend Class CView_p_modevip
    End Class
End Namespace
