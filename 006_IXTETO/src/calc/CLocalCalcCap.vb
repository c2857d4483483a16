Namespace calc
    ''' <summary>
    ''' What a relationship step can work out on its own, without going back to its host.
    ''' </summary>
    Friend Class CLocalCalcCap
        Friend m_bCanCalcLocally As Boolean
        Friend m_bCanCacheLocally As Boolean

        Friend Sub New(ByVal bCanCalcLocally As Boolean, ByVal bCanCacheLocally As Boolean)
            m_bCanCalcLocally = bCanCalcLocally
            m_bCanCacheLocally = bCanCacheLocally
        End Sub
    End Class
End Namespace
