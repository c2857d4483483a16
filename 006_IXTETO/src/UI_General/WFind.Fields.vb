Namespace UI_General
    Partial Class WFind
        Private c_tabText As UI_Tabbed.WTab
        Private c_tabTerm As UI_Tabbed.WTab

        ''' <summary>
        ''' Value names under which the find window's choices are saved and read back. Renaming one
        ''' loses whatever was saved under the old name, and each must stay distinct from the
        ''' others.
        ''' </summary>
        Private Const k_sRegKey_Find_TargetText As String = "TargetText"
        Private Const k_sRegKey_Find_SearchType As String = "SearchType"
        Private Const k_sRegKey_Find_CaseSensitive As String = "CaseSensitive"
        Private Const k_sRegKey_Find_Trim As String = "Trim"
        Private Const k_sRegKey_Find_WholeCell As String = "WholeCell"
        Private Const k_sRegKey_Find_Term As String = "Term"
        Private Const k_sRegKey_Find_TermContext As String = "TermContext"
        Private Const k_sRegKey_Find_ExpMode As String = "ExpMode"
    End Class
End Namespace
