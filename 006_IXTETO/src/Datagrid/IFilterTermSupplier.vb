' Supplies a filter term and its display name for the grid. Subclasses fill both through
' SetTermAndName inside MakeTerm. The base MakeTerm reports success without setting anything, so
' the term stays Nothing and the name empty. The comparison subclass shows a modal
' comparison-filter dialog and keeps the dialog's term and name only when the user confirms with
' OK.
Imports IXTETO.UI_Table
Namespace Datagrid
Friend MustInherit Class CFilterTermSupplier
#Region "Construction"
    Public Sub New()

    End Sub

#End Region ' Construction
#Region "Variables"

    Private m_termFilter As IXTETO.calc.CTerm = Nothing
    Private m_sFilterName As String = ""

#End Region ' Variables
#Region "Methods"
    Protected Sub SetTermAndName(ByVal termFilter As IXTETO.calc.CTerm, ByVal sFilterName As String)
        m_termFilter = termFilter
        m_sFilterName = sFilterName
    End Sub

#End Region ' Methods
#Region "Properties"

    ReadOnly Property p_termFilter() As IXTETO.calc.CTerm
        Get
            Return m_termFilter
        End Get
    End Property
    ReadOnly Property p_sTermName() As String
        Get
            Return m_sFilterName
        End Get
    End Property

#End Region ' Properties
#Region "Methods"
    ''' <summary>
    ''' Returns True without building a term; subclasses override it to create one.
    ''' </summary>
    Public Overridable Function MakeTerm() As Boolean
        Return True
    End Function

#End Region ' Methods 

End Class
Partial Friend Class CFilterTermSupplier_CustomComparison
    Inherits CFilterTermSupplier
#Region "Construction"
    Public Sub New(ByVal dgParent As CDataGrid, ByVal store As IXTETO.Store.CStore, ByVal env As IXTETO.calc.IEnv, ByVal dtFilter As IXTETO.calc.EDataType, ByVal formParent As Form)
        m_store = store
        m_env = env
        m_dtfilter = dtFilter
        m_formParent = formParent
        m_dgParent = dgParent
    End Sub

#End Region ' Construction
#Region "Variables"

    Private m_store As IXTETO.Store.CStore
    Private m_env As IXTETO.calc.IEnv
    Private m_dtfilter As IXTETO.calc.EDataType
    Private m_formParent As Form

#End Region ' Variables
#Region "Methods"
    ''' <summary>
    ''' Uses the same text as k_sComparisonTermFilterMenuItem.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Expression..."
    End Function
    ''' <summary>
    ''' Returns False for any result other than OK and leaves the previous term and name unchanged.
    ''' Using disposes the dialog once its results have been read.
    ''' </summary>
    Public Overrides Function MakeTerm() As Boolean
        Dim bOK As Boolean = False
        Using wgd As WGenericDlg_ComparisonFilter = New WGenericDlg_ComparisonFilter(m_store, m_env, m_dtfilter)
            wgd.ShowDialog(m_formParent)
            If wgd.p_Result = IXTETO.UI_General.EGenericDlgResult.OK Then
                Me.SetTermAndName(wgd.p_termComparison, wgd.p_sTermName)
                bOK = True
            End If
        End Using
        Return bOK
    End Function
#End Region ' Methods 
End Class
End Namespace
