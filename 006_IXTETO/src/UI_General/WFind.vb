' A find dialog that lets the user search either by plain text (normal, wildcard or regular
' expression, with case, trim and whole-cell options) or by a term expression, and choose how
' results are reported. The constructor restores the previous choices with GetSetting, and
' PutSettingsToRegistry writes them back with SaveSetting, using "T"/"F" for flags and "N"/"W"/"R"
' for the text match type. Callers read the search text, comparison flags, term, search kind and
' results kind through the read-only properties, and check p_bGoodToGo before searching. Event_OK
' fires when Return is pressed in the text box, and Event_FindTextChanged fires when either the
' text or the expression changes. Alt+C or the "ClearDlg" macro act resets the match options.
#Region "Imports statements"

Imports IXTETO.Store
Imports IXTETO.calc
Imports IXTETO.Macro
Imports IXTETO.general
Imports IXTETO.UI_calc
Imports IXTETO.UI_Page

#End Region

Namespace UI_General
Public Class WFind
    Implements IOkable
    'Events exported
    Public Event Event_OK As IXTETO.general.EventType_NoArgs Implements IOkable.Event_OK
    ''' <summary>
    ''' Raised from two sources: text changes in c_tbText and calculation invalidation in
    ''' c_expSearch.
    ''' </summary>
    Friend Event Event_FindTextChanged As IXTETO.general.EventType_NoArgs

    'Events in
    Protected Overridable Sub OnFindTextChanged()
        RaiseEvent Event_FindTextChanged(Me, New System.EventArgs())
    End Sub

#Region "Control Naming"

    '******************************************************************************
    'SetWinName
    '
    '******************************************************************************
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        ' The base name is set first, then each child is named by appending a suffix; for example
        ' "Find" yields "Find.tbText" and "Find.Trim". Changing a suffix changes the name that
        ' child is known by.
        MyBase.SetWinName(sWinName)

        c_tbText.SetWinName(sWinName + ".tbText")
        Label1.SetWinName(sWinName + ".Label1")
        Label2.SetWinName(sWinName + ".Label2")
        c_lbColumns.SetWinName(sWinName + ".lbColumns")

        c_cbCaseSensitive.SetWinName(sWinName + ".cbCaseSensitive")
        c_cbTrim.SetWinName(sWinName + ".Trim")
        c_cbWholeCell.SetWinName(sWinName + ".WholeCell")
        c_rbTypeNormal.SetWinName(sWinName + ".rbTypeNormal")
        c_rbTypeWildCard.SetWinName(sWinName + ".rbTypeWildCard")
        c_rbTypeRegularExp.SetWinName(sWinName + ".rbTypeRegularExp")
        c_gbType.SetWinName(sWinName + ".gbType")
        c_tabs.SetWinName(sWinName + ".c_tabs")
        c_pnlText.SetWinName(sWinName + ".c_pnlText")
        c_pnlExp.SetWinName(sWinName + ".c_pnlExp")
        c_rbFindNext.SetWinName(sWinName + ".c_rbFindNext")
        c_rbHighlight.SetWinName(sWinName + ".c_rbHighlight")
        c_expSearch.SetWinName(sWinName + ".c_expSearch")
    End Sub

    '******************************************************************************
    'ClearWinName()
    '
    '******************************************************************************
    Public Overrides Sub ClearWinName()
        ' Clears the same children that SetWinName names, so a control added to one list should be
        ' added to the other as well.
        MyBase.ClearWinName()

        c_tbText.ClearWinName()
        Label1.ClearWinName()
        Label2.ClearWinName()
        c_cbCaseSensitive.ClearWinName()
        c_cbTrim.ClearWinName()
        c_cbWholeCell.ClearWinName()
        c_rbTypeNormal.ClearWinName()
        c_rbTypeWildCard.ClearWinName()
        c_rbTypeRegularExp.ClearWinName()
        c_gbType.ClearWinName()
        c_lbColumns.ClearWinName()
        c_tabs.ClearWinName()
        c_pnlText.ClearWinName()
        c_pnlExp.ClearWinName()
        c_rbFindNext.ClearWinName()
        c_rbHighlight.ClearWinName()
        c_expSearch.ClearWinName()
    End Sub
#End Region

    Protected Overridable Sub OnOk()
        RaiseEvent Event_OK(Me, New System.EventArgs())
    End Sub

    ''' <summary>
    ''' Kept so PutSettingsToRegistry can save the context id alongside the term; the constructor
    ''' uses that id to decide whether a saved term still applies.
    ''' </summary>
    Dim m_odContext As IXTETO.calc.IObjDef

    ''' <summary>
    ''' c_expSearch is built from the passed store, env and context. The saved settings are applied
    ''' only after InitializeComponent, because they write to the controls it sets up.
    ''' </summary>
    Friend Sub New(ByVal store As CStore, ByVal env As IXTETO.calc.IEnv, _
        ByVal odContext As IXTETO.calc.IObjDef)
        Dim bRecent As Boolean
        Dim sSearchText As String
        Dim term As CTerm
        Dim id As Long


        m_odContext = odContext
        c_expSearch = New CTermEdit(store, env, odContext, BorderStyle.FixedSingle)


        ' This call is required by the Windows Form Designer.
        InitializeComponent()



        c_tbText.Text = GetSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, k_sRegKey_Find_TargetText, "")

        'Search type
        Dim sSearchType As String

        sSearchType = GetSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
            k_sRegKey_Find_SearchType, "N")
        ' Any stored value other than "N", "W" or "R" leaves the radio buttons in their designer
        ' state.
        If sSearchType = "N" Then
            c_rbTypeNormal.Checked = True
        ElseIf sSearchType = "W" Then
            c_rbTypeWildCard.Checked = True
        ElseIf sSearchType = "R" Then
            c_rbTypeRegularExp.Checked = True
        End If


        'case sensitivity
        c_cbCaseSensitive.Checked = (GetSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, k_sRegKey_Find_CaseSensitive, "F") = "T")

        ' The option boxes are restored after the search type on purpose. Checking a type radio
        ' button runs its CheckedChanged handler, which overwrites these boxes, so restoring them
        ' first would lose the saved values.
        c_cbTrim.Checked = (GetSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
                k_sRegKey_Find_Trim, "F") = "T")

        c_cbWholeCell.Checked = (GetSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
                 k_sRegKey_Find_WholeCell, "F") = "T")

        sSearchText = GetSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
            k_sRegKey_Find_Term, "")
        If Not sSearchText Is Nothing Then
            term = StringToTerm(sSearchText, env)
        End If


        Dim sContextId As String = GetSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
             k_sRegKey_Find_TermContext, "")
        ' A saved term is discarded when a context id was saved and the current context is Nothing
        ' or has a different p_id. For example, saved "42" with odContext.p_id = 7 leaves the
        ' editor empty. If no id was saved, the term is kept whatever the context is. CLng throws
        ' if the stored id is not numeric.
        If sContextId <> "" Then
            id = CLng(sContextId)
            If odContext Is Nothing OrElse odContext.p_id <> id Then
                term = Nothing
            End If
        End If
        If Not term Is Nothing Then
            c_expSearch.SetTermAndFormatWithoutRecalc(term, "")
        End If
        'Search type
        bRecent = ((GetSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
            k_sRegKey_Find_ExpMode, "F") = "T"))
        ' "T" selects the term tab, so p_SearchTtpe reports Expression from the start; otherwise
        ' the tab selection is left as it is.
        If bRecent Then
            c_tabs.SelectTab(c_tabTerm.p_sTitle)
        End If

        ' The results choice is not persisted, so every new dialog starts on FindNext.
        c_rbFindNext.p_Checked = True

    End Sub

    ''' <summary>
    ''' Produces the same "T"/"F" letters the constructor compares against when it reads the flags
    ''' back.
    ''' </summary>
    Private Function BoolToLetter(ByVal b As Boolean) As String
        If b Then
            Return "T"
        Else
            Return "F"
        End If
    End Function
    ''' <summary>
    ''' Writes the current choices under the same keys the constructor reads. The term and its
    ''' context id are written only in Expression mode, so in Text mode any previously saved term
    ''' and context stay in storage unchanged.
    ''' </summary>
    Friend Sub PutSettingsToRegistry()
        SaveSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
            k_sRegKey_Find_TargetText, c_tbText.Text)

        SaveSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
            k_sRegKey_Find_CaseSensitive, BoolToLetter(c_cbCaseSensitive.Checked))

        SaveSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
            k_sRegKey_Find_Trim, BoolToLetter(c_cbTrim.Checked))

        SaveSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
            k_sRegKey_Find_WholeCell, BoolToLetter(c_cbWholeCell.Checked))

        ' Normal is the default letter; wildcard and regular expression override it, which mirrors
        ' the letter checks in the constructor.
        Dim sSearchType As String = "N"

        'search type
        If c_rbTypeWildCard.Checked Then
            sSearchType = "W"
        ElseIf c_rbTypeRegularExp.Checked Then
            sSearchType = "R"
        End If

        SaveSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
            k_sRegKey_Find_SearchType, sSearchType)

        'search exp
        Dim sSearchTypeExp As String = "F"
        ' The term is stored only when it serializes to a non-empty string. ExpMode is still
        ' written as "T" in that case.
        If (p_SearchTtpe = ESearchTtpe.Expression) Then
            sSearchTypeExp = "T"
            Dim trm As CTerm = c_expSearch.p_term
            If (Not trm Is Nothing) Then
                Dim sTerm As String = TermToString(trm)
                If (sTerm <> "") Then
                    SaveSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
                                    k_sRegKey_Find_Term, sTerm)
                End If
            End If
            If (Not m_odContext Is Nothing) Then
                SaveSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
                                    k_sRegKey_Find_TermContext, m_odContext.p_id.ToString)
            End If

        End If

        SaveSetting(IXTETO.GenericUI.Global.g_sAppName, IXTETO.GenericUI.Global.g_sRegSecFind, _
            k_sRegKey_Find_ExpMode, sSearchTypeExp)

    End Sub

    ''' <summary>
    ''' When the collection is Nothing, the label is left unchanged. When it is empty, the label
    ''' shows the "All" hint. Otherwise the names are joined with ", "; for example {"A", "B"} gives
    ''' "A, B". The separator is added only once the label is non-empty, so a leading empty name
    ''' gets no comma after it.
    ''' </summary>
    Friend Sub SetColumnNames(ByVal zColumnNames As Collection)
        Dim sName As String
        If Not zColumnNames Is Nothing Then
            If zColumnNames.Count > 0 Then
                c_lbColumns.Text = ""
                'We're going to iterate through the column names, appending each one
                For Each sName In zColumnNames
                    If c_lbColumns.Text <> "" Then
                        c_lbColumns.Text = c_lbColumns.Text + ", "
                    End If
                    c_lbColumns.Text = c_lbColumns.Text + sName
                Next
            Else
                'No columns specified. Set the list to 'All'
                c_lbColumns.Text = "All. (Select columns to limit search.)"
            End If
        End If
    End Sub

    Friend ReadOnly Property p_sFindText() As String
        Get
            Return c_tbText.Text
        End Get
    End Property
    ''' <summary>
    ''' Builds a bit set with Or. The three boxes add their flags independently, while wildcard and
    ''' regular expression are mutually exclusive through ElseIf, and Normal adds nothing. For
    ''' example, case-sensitive with wildcard returns CaseSensitive Or WildCard.
    ''' </summary>
    Friend ReadOnly Property p_ComparisonRules() As General.EComparisonRules
        Get
            Dim iRules As General.EComparisonRules = General.EComparisonRules.none
            If Me.c_cbCaseSensitive.Checked Then iRules = iRules Or General.EComparisonRules.CaseSensitive
            If Me.c_cbTrim.Checked Then iRules = iRules Or General.EComparisonRules.Trim
            If Me.c_cbWholeCell.Checked Then iRules = iRules Or General.EComparisonRules.WholeCell
            If Me.c_rbTypeWildCard.Checked Then
                iRules = iRules Or General.EComparisonRules.WildCard
            ElseIf Me.c_rbTypeRegularExp.Checked Then
                iRules = iRules Or General.EComparisonRules.RegularExp
            End If
            Return iRules
        End Get
    End Property


#Region "Normal and wild card exclusive stuff"
    ''' <summary>
    ''' Pressing Return in the text box confirms the dialog; other navigation types are ignored.
    ''' </summary>
    Private Sub c_tbText_Event_Navigate(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_Navigate) Handles c_tbText.Event_Navigate
        If e.m_NavType = ENavType.Ret Then
            Me.OnOk()
        End If
    End Sub

    Private Sub c_tbText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tbText.TextChanged
        Me.OnFindTextChanged()
    End Sub

    ''' <summary>
    ''' Normal mode unchecks all three option boxes and makes them editable again, undoing the locks
    ''' set by the other two modes.
    ''' </summary>
    Private Sub c_rbTypeNormal_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbTypeNormal.CheckedChanged
        If c_rbTypeNormal.Checked Then
            Me.c_cbTrim.Checked = False
            Me.c_cbTrim.Enabled = True
            Me.c_cbCaseSensitive.Checked = False
            Me.c_cbCaseSensitive.Enabled = True
            Me.c_cbWholeCell.Checked = False
            Me.c_cbWholeCell.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Wildcard mode forces whole-cell matching on and locks it, while trim and case sensitivity
    ''' are reset but stay editable.
    ''' </summary>
    Private Sub c_rbTypeWildCard_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbTypeWildCard.CheckedChanged
        If c_rbTypeWildCard.Checked Then
            Me.c_cbTrim.Checked = False
            Me.c_cbTrim.Enabled = True
            Me.c_cbCaseSensitive.Checked = False
            Me.c_cbCaseSensitive.Enabled = True
            Me.c_cbWholeCell.Checked = True
            Me.c_cbWholeCell.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Regular expression mode forces case sensitivity on and locks it, and turns whole-cell off
    ''' and locks it. Trim is reset but stays editable.
    ''' </summary>
    Private Sub c_rbTypeRegularExp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbTypeRegularExp.CheckedChanged
        If c_rbTypeRegularExp.Checked Then
            Me.c_cbTrim.Checked = False
            Me.c_cbTrim.Enabled = True
            Me.c_cbCaseSensitive.Checked = True
            Me.c_cbCaseSensitive.Enabled = False
            Me.c_cbWholeCell.Checked = False
            Me.c_cbWholeCell.Enabled = False
        End If
    End Sub

#End Region

#Region "Clear dialog"


    '******************************************************************************
    'ProcessCmdKey()
    '
    '******************************************************************************
    Protected Overrides Function ProcessCmdKey( _
    ByRef msg As System.Windows.Forms.Message, _
    ByVal keyData As System.Windows.Forms.Keys) As Boolean
        'The only key in this dialog box is this clear.

        If MyBase.ProcessCmdKey(msg, keyData) Then
            ' The base class gets the key first; Alt+C is handled only if the base did not consume
            ' it.
            Return True
        End If

        Dim key As Keys = keyData
        Dim qualifiers As EQualifiers = Navigation.MakeQualifiers(key)

        'reconstruct modifiers and key
        If qualifiers = EQualifiers.Alt And key = Keys.C Then
            ' The act is recorded under this window's name as "ClearDlg", which is the act name
            ' DoAct handles.
            Call g_MacroManager.AddActorAct(p_sWinName, "ClearDlg", Nothing)
            ClearDlg()
            Return True
        End If

        Return False
    End Function

    '******************************************************************************
    'DoAct()
    '
    '******************************************************************************
    Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, _
                                        ByRef bufferAck As Byte()) As String

        ' "ClearDlg" returns an empty string; any other act is passed to the base class.
        Select Case idAct
            Case "ClearDlg"
                ClearDlg()

            Case Else
                Return MyBase.DoAct(idAct, arg, bufferAck)
        End Select
        Return ""
    End Function


    '******************************************************************************
    'ClearDlg()
    '
    'clear functionality.
    '******************************************************************************
    Private Sub ClearDlg()
        ' Resets only the match options and selects Normal. The search text, the expression and
        ' the results choice are left untouched.
        c_cbCaseSensitive.p_checked = False
        c_cbTrim.p_checked = False
        c_cbWholeCell.p_checked = False
        c_rbTypeNormal.p_Checked = True
    End Sub

#End Region
    ''' <summary>
    ''' In Expression mode a term must exist. In Text mode the text must be non-empty; spaces alone
    ''' count as non-empty.
    ''' </summary>
    Public ReadOnly Property p_bGoodToGo() As Boolean
        Get
            If p_SearchTtpe = ESearchTtpe.Expression Then
                Return (Not c_expSearch.p_term Is Nothing)
            Else
                Return (p_sFindText <> "")
            End If

        End Get
    End Property

    Public ReadOnly Property p_termSearch() As CTerm
        Get
            Return c_expSearch.p_term
        End Get
    End Property

    ''' <summary>
    ''' Decided by which control the selected tab holds: the expression panel means Expression, and
    ''' anything else means Text.
    ''' </summary>
    Friend ReadOnly Property p_SearchTtpe() As ESearchTtpe
        Get
            If c_tabs.p_SelectedTab.p_control Is c_pnlExp Then
                Return ESearchTtpe.Expression
            Else
                Return ESearchTtpe.Text
            End If

        End Get
    End Property

    ''' <summary>
    ''' When neither FindNext nor Highlight is checked, the results are listed.
    ''' </summary>
    Friend ReadOnly Property p_ResultsType() As EResultsType
        Get
            If Me.c_rbFindNext.Checked Then
                Return EResultsType.Find
            ElseIf Me.c_rbHighlight.Checked Then
                Return EResultsType.SelectResults
            Else
                Return EResultsType.ListResults
            End If
        End Get
    End Property

    ''' <summary>
    ''' Invalidating the expression is reported the same way as a text edit, so one listener covers
    ''' both search modes.
    ''' </summary>
    Private Sub c_expSearch_Event_CalculationInvalidated1(ByVal sender As Object, ByVal ev As CEventArgs_val) Handles c_expSearch.Event_CalculationInvalidated
        Me.OnFindTextChanged()
    End Sub

#Region "focus"
    ''' <summary>
    ''' Does nothing when no tab is selected, and nothing for any tab other than the text and term
    ''' tabs.
    ''' </summary>
    Friend Sub FocusAppropriatly()
        If c_tabs.p_SelectedTab Is Nothing Then
        ElseIf c_tabs.p_SelectedTab Is c_tabText Then
            FocusOn(c_tbText)
        ElseIf c_tabs.p_SelectedTab Is c_tabTerm Then
            FocusOn(c_expSearch)
        End If
    End Sub
    ''' <summary>
    ''' Both the selection change and a header click route to FocusAppropriatly.
    ''' </summary>
    Private Sub c_tabs_Event_SelectedTabChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tabs.Event_SelectedTabChanged
        FocusAppropriatly()
    End Sub

    Private Sub c_tabs_Event_TabHeaderClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tabs.Event_TabHeaderClicked
        FocusAppropriatly()
    End Sub
#End Region

End Class
End Namespace
