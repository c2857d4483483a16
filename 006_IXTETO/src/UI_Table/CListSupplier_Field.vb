Imports IXTETO.Element
Imports IXTETO.calc

Namespace UI_Table
Friend Class CListSupplier_Field
        Inherits CListSupplier_Field_Absolute

    Public Sub New(ByVal env As calc.IEnv, ByVal store As Store.CStore)
        MyBase.New(env, store)
    End Sub

    ''' <summary>
    ''' Setting a different list field drops the current root when the root's element type is not
    ''' the field's parent type, and marks the list as not synced, as SetRootEiid does.
    ''' </summary>
    Public Sub SetFdList(ByVal fdList As CFieldDef)
        If m_fdList IsNot fdList Then
            m_fdList = fdList
            m_iRootElementLocalUpdateVersion = -1
            If fdList IsNot Nothing And m_eiidRoot IsNot Nothing Then
                If m_eiidRoot.p_et IsNot fdList.p_etParent Then m_eiidRoot = Nothing
            End If
        End If
    End Sub


    ''' <summary>
    ''' Uses the given root object instead of the tables eiid that the base class picks.
    ''' </summary>
    Public Overrides Function ChooseARoot(ByVal eiidTables As CEIID, ByVal objRoot As calc.IObj) As calc.IObj
        Return objRoot
    End Function
End Class
End Namespace
