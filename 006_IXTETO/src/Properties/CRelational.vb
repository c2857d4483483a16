Namespace Properties
''' <summary>
''' Wraps an IRelational. Its display text is the last part of the relational's name.
''' </summary>
Friend Class CRelational

    Friend m_Relational As IRelational

    Friend Overridable Function MakeCheckState() As TestScript.CCheckState
        Return New TestScript.CCheckState(Me.ToString, Nothing)
    End Function

#Disable Warning BC42105, BC42107 'Function doesn't return a value on all code paths
    Public Sub New(ByVal Relational As IRelational)
        ' Must not be Nothing, because ToString dereferences it.
        General.modGeneral.gAssert(Not Relational Is Nothing)
        m_Relational = Relational
    End Sub

#Enable Warning BC42105, BC42107 'Function doesn't return a value on all code paths
    Public Overrides Function ToString() As String
        Return m_Relational.GetName(ENameSize.LastOnly)
    End Function
End Class
End Namespace
