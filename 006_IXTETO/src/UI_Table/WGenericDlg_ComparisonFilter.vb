' Fixed-size OK/Cancel dialog that hosts a WComarisonFilter for entering a column filter
' comparison term. OK first runs the panel's validation. Callers then read p_termComparison and
' p_sTermName, which come straight from the panel.
Imports IXTETO.general
Imports IXTETO.Parser
Imports IXTETO.Element
Imports IXTETO.calc
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.Store
Imports IXTETO.UI_Ref

Namespace UI_Table


Friend Class WGenericDlg_ComparisonFilter
    Inherits WGenericDlg

    ''' <summary>
    ''' The embedded panel's window name is the dialog's name plus ".Cntrl", so both are named and
    ''' cleared together.
    ''' </summary>
    Friend Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        m_ComarisonFilter.SetWinName(sWinName & ".Cntrl")
    End Sub

    Friend Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        m_ComarisonFilter.ClearWinName()
    End Sub

    Private m_ComarisonFilter As WComarisonFilter
    Public ReadOnly Property p_sTermName() As String
        Get
            Return m_ComarisonFilter.p_sTermName
        End Get
    End Property

    ''' <summary>
    ''' dt is passed to the panel to set which data type the comparison is built for. The
    ''' constructor also names the window "FilterDlg" and hides the hint and name fields.
    ''' </summary>
    Public Sub New(ByVal store As CStore, ByVal env As IEnv, ByVal dt As EDataType)
        MyBase.New(store, "Column Filter Comparsion Term.", "")
        m_ComarisonFilter = New WComarisonFilter(store, env, dt)

        '   set up the GFX behaviors of this dlg
        SetDlgSizeAndPosition(700, 210, ESizingPolicy.FixedSize, 0, -1)
        SetPanel(m_ComarisonFilter, EAutoPosition.Centre)
        SetButtons(EButtons.OK, EButtons.Cancel, EButtons.Hide)
        SetButtonEnableState(True, True, True, False)
        AddHelpLink(k_linkdescElementGrid_Filtering)
        SetWinName("FilterDlg")
        p_IsHintVisible = False
        p_IsNameVisible = False
    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
        ClearWinName()
    End Sub

    ''' <summary>
    ''' An empty string from Vallidate accepts the dialog. Otherwise the message box decides: Ok
    ''' returns Retry so the user can correct the term, and Cancel closes the dialog.
    ''' </summary>
    Protected Overrides Function Event_OK() As EEventBtnResult
        Dim sError As String = m_ComarisonFilter.Vallidate
        If sError = "" Then
            Return EEventBtnResult.OK
        Else
            If MyMsgBox(sError, MsgBoxStyle.OkCancel, "Error defining comparison term.", Nothing) = MsgBoxResult.Ok Then
                Return EEventBtnResult.Retry
            Else
                Return EEventBtnResult.Cancel
            End If
        End If
    End Function

    Public ReadOnly Property p_termComparison() As CTerm
        Get
            Return m_ComarisonFilter.p_termComparison
        End Get
    End Property

End Class



End Namespace
