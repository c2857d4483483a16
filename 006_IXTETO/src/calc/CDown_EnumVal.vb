' Represents a downward step over an enumeration-value relationship. It stores the relationship,
' reports no local calculation capability, and equals another such step only when their base terms
' match and the relationship type strings agree.
Namespace calc

Friend Class CDown_EnumVal

    Inherits CDown

    Private m_rel As CRelationship_DotField
    Private m_baseTerm As CTerm

    Friend Sub New(ByVal Rel As CRelationship_DotField)
        MyBase.New()
        m_rel = Rel
    End Sub

    Friend Overrides Function GetLocalCalcCap() As CLocalCalcCap
        Return New CLocalCalcCap(False, False)
    End Function

    Friend Overrides ReadOnly Property p_sReltype() As String
        Get
            Return k_sRelType_EnumVal
        End Get
    End Property

    Public Function CompareTO(ByVal other As CDown_EnumVal) As Boolean

        If Not CompareTerms(Me.m_baseTerm, other.m_baseTerm) Then Return False
        Return MyBase.CompareTo(other)

    End Function

End Class
End Namespace
