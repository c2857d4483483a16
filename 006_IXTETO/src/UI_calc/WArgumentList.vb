' Shows one editable paragraph per calculation argument and reports the argument terms and their
' overall state. The constructor passes the argument definitions and any existing terms to
' SetArgumentList, which rebuilds the paragraphs in argument order. Every paragraph shares one
' term event representative. A change in any term therefore raises Event_ArgumentsChanged and then
' runs ReviewParaEnabling. That method works out the object context again for arguments that
' depend on another argument, and enables each one only when its context is available.
Imports System.Collections.ObjectModel
Namespace UI_calc
Friend Class WArgumentList
    Inherits UI_Page.WPage_Paras

    Private m_store As IXTETO.Store.CStore
    Private m_env As IXTETO.calc.IEnv
    Private m_SymbolSuplier As ISymbolSuplier
    Private m_zArguments As Microsoft.VisualBasic.Collection
    Private m_odContext As IXTETO.calc.IObjDef
    Private m_uidThis As Long = 0

    Public Event Event_ArgumentsChanged As IXTETO.general.EventType_NoArgs
    Protected WithEvents m_TermEventRepresentative As New CTermEventRepresentative

    ''' <summary>
    ''' True as soon as any paragraph shows an error; an empty list gives False.
    ''' </summary>
    Public ReadOnly Property p_bShowingError() As Boolean
        Get
            For Each _para As CPara_TermArg In p_zParas
                If _para.p_bShowingError Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Collects each paragraph's term in paragraph order, which follows the order of the argument
    ''' definitions.
    ''' </summary>
    Friend Function GetArgumentList() As Microsoft.VisualBasic.Collection
        Dim _para As CPara_TermArg
        Dim _zArgs As New Microsoft.VisualBasic.Collection
        For Each _para In p_zParas
            _zArgs.Add(_para.p_term)
        Next
        Return _zArgs
    End Function

    ''' <summary>
    ''' Complete only when every paragraph is Loaded, so a list with no paragraphs counts as
    ''' Complete.
    ''' </summary>
    Public ReadOnly Property p_status() As EArgListStatus
        Get
            For Each _para As CPara_TermArg In p_zParas
                If _para.p_status <> EValuStatus.Loaded Then
                    Return EArgListStatus.Incomplete
                End If
            Next
            Return EArgListStatus.Complete
        End Get
    End Property

    Protected Sub OnArgumentsChanged(ByVal e As System.EventArgs)
        RaiseEvent Event_ArgumentsChanged(Me, e)
    End Sub

    Friend Sub ClearSelection()
        For Each _para As CPara_TermArg In p_zParas
            _para.ClearSelection()
        Next
    End Sub
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal env As Ixteto.Calc.IEnv, ByVal SymbolSuplier As ISymbolSuplier, ByVal odContext As IXTETO.calc.IObjDef, ByVal zArguments As Microsoft.VisualBasic.Collection, ByVal ztermArgs As Collection(Of IXTETO.Calc.CTerm), ByVal ExtendableArguments As IXTETO.Calc.EExtendableArguments, ByVal uidThis As Long)
        MyBase.New(store, "", "", BorderStyle.None)
        m_store = store
        m_env = env
        m_SymbolSuplier = SymbolSuplier
        m_zArguments = zArguments
        m_odContext = odContext
        m_uidThis = uidThis
        SetAllMargins(0)

        p_IsNameVisible = False
        p_IsHintVisible = False
        ' Builds the paragraphs before the layout properties below are set.
        SetArgumentList(m_zArguments, ztermArgs)
        p_EnableVScroll = False
        p_iDataHeightOverhead = 0

        p_iMinimumDataWidth = 10
        p_bAutoFormatParagraphs = False
    End Sub
    Friend Sub SetArgumentList(ByVal zArguments As Microsoft.VisualBasic.Collection, ByVal ztermArgs As Collection(Of Ixteto.Calc.CTerm))

        m_zArguments = zArguments

        Me.ClearParagraphs()

        If Not m_zArguments Is Nothing Then
            Dim _iarg As Integer
            Dim _argTerm As Ixteto.calc.CTerm
            Dim _zArgTerm As New Microsoft.VisualBasic.Collection
            Dim _argTerms As IEnumerator = Nothing

            ' Pads the given terms with Nothing up to the argument count, so the enumerator yields
            ' one entry per argument. For example, 1 term for 3 arguments gives term, Nothing,
            ' Nothing. Terms beyond the argument count are never read.
            If Not ztermArgs Is Nothing Then

                Dim _iIndex As Integer = 0
                For Each _argTerm In ztermArgs
                    _zArgTerm.Add(_argTerm)
                    _iIndex += 1
                Next
                While _iIndex < m_zArguments.Count
                    _zArgTerm.Add(Nothing)
                    _iIndex += 1
                End While
                _argTerms = _zArgTerm.GetEnumerator()
            End If

            _iarg = 1
            For Each _arg As IXTETO.calc.CArgument In m_zArguments

                Dim _atgTerm As Ixteto.calc.CTerm
                If Not _argTerms Is Nothing Then
                    _argTerms.MoveNext()
                    _atgTerm = _argTerms.Current
                Else
                    _atgTerm = Nothing
                End If
                ' Runs before this paragraph is added, so a referenced argument must come earlier
                ' in the list, because p_zParas holds only the paragraphs added so far.
                Dim _od = Me.GetOdArgContext(_arg)
                Dim _para As New CPara_TermArg(m_store, m_env, m_SymbolSuplier, _arg, _od, m_uidThis)
                _para.SetTermEventRepresentative(m_TermEventRepresentative)
                AddParagraph(_para)
                ' A Nothing term leaves the paragraph without a term.
                If Not _atgTerm Is Nothing Then
                    _para.SetTerm(_atgTerm)
                End If
                _para.ReivewError("")
                _iarg += 1
            Next
            ' The loop only hands contexts to the paragraph constructors. Enabling and
            ' SetContextElementType are applied here, once every paragraph exists and its term has
            ' been set.
            ReviewParaEnabling()
        End If
        Me.ClearSelection()
    End Sub


    Private Function GetOdArgContext(ByVal arg As IXTETO.calc.CArgument) As IXTETO.calc.IObjDef
        Dim _od As IXTETO.calc.IObjDef = Nothing
        If Not arg Is Nothing Then
            ' A negative index means the argument uses the list's own context. Otherwise it is a
            ' 0-based argument index mapped onto the 1-based p_zParas, so 0 selects the first
            ' paragraph.
            If arg.m_iRefContextArg > -1 Then

                Dim _pContextPara As CPara_TermArg = p_zParas(arg.m_iRefContextArg + 1)
                ' If the referenced paragraph is not Loaded, the function returns Nothing, which
                ' ReviewParaEnabling turns into a disabled paragraph.
                If _pContextPara.p_status = EValuStatus.Loaded Then
                    _od = _pContextPara.p_OnwardRefObjDef
                End If
            Else
                _od = m_odContext
            End If
        End If
        Return _od
    End Function


    Friend Sub ReviewParaEnabling()
        Dim _iarg As Integer = 1
        Dim _od As IXTETO.calc.IObjDef
        For Each _para As CPara_TermArg In p_zParas
            ' Only dependent arguments are touched here; paragraphs that use the list's own
            ' context keep their enabled state.
            If _para.m_arg.m_iRefContextArg > -1 Then
                _od = Me.GetOdArgContext(_para.m_arg)
                _para.Enabled = Not _od Is Nothing
                _para.SetContextElementType(_od)
            End If
            _iarg += 1

        Next
    End Sub


    ''' <summary>
    ''' The event is raised before enabling is reviewed again, so listeners see the change while
    ''' dependent paragraphs still hold their previous context and enabled state.
    ''' </summary>
    Private Sub m_TermEventRepresentative_Event_TermChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_TermEventRepresentative.Event_TermChanged
        OnArgumentsChanged(New System.EventArgs)
        ReviewParaEnabling()
    End Sub
    Protected Overrides Sub Event_CmdManagerReposatoryChanged()

    End Sub


End Class
End Namespace
