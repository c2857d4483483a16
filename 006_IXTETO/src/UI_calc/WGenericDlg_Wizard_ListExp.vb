' A four-page wizard dialog (row type, base list, filter, summary) that builds a calculation term
' yielding a list, optionally filtered, sorted and reduced to a count or a summary value. New
' creates the pages and adds them in order, and that order fixes the page indices 0 to 3 used by
' Event_AboutToSetWizPage and ReviewWizardBtnEnabling. Before each page is shown, settings from
' earlier pages are pushed into it. GetTerm chains the base list through Filter, Sort and a
' summary function, then attaches a binary tag holding a CListTermDescriptor. SetTerm reads that
' tag back so an existing term reopens with its earlier settings.
Imports System.Collections.ObjectModel
Imports IXTETO.general
Imports IXTETO.UI_General

Namespace UI_calc
Friend Class WGenericDlg_Wizard_ListExp
    Inherits Store.WGenericDlg_Wizard
    Implements ITermEdit

    ''' <summary>
    ''' Chosen by the caller; New turns it into m_bAllowSummary, which decides whether the summary
    ''' page's selection is applied in GetTerm.
    ''' </summary>
    Public Enum EWithSummary
        Yes
        No
    End Enum

    Private m_env As calc.IEnv
    Private m_bAllowSummary As Boolean = False
    Private m_odContext As calc.IObjDef
    ''' <summary>
    ''' Element object definition that the caller requires; once set, it overrides the row-type
    ''' page's selection in GetOdSelected.
    ''' </summary>
    Private m_odRequired As calc.IObjDef '..by the property editor

    ''' <summary>
    ''' Acts only when the required type is an object list with a non-zero element type that m_env
    ''' resolves. It then jumps to page 1 because the row type is already fixed. It needs m_env, so
    ''' it must be called after New.
    ''' </summary>
    Public Sub SetRequiredReturnType(ByVal dt As calc.CDataType) Implements ITermEdit.SetRequiredReturnType
        If calc.ToCalcType(dt.m_dt) = calc.ECalcDataType.ObjList And Not dt.p_uidElementType = 0 Then
            m_odRequired = m_env.GetObjDef(dt.p_uidElementType, calc.EGhost.No)
            If Not m_odRequired Is Nothing Then
                SetWizPage(1) 'Need to skip row-type page.
            End If
        End If
    End Sub


#Region "WizardPages"
    Private WithEvents c_RowType As WListWizard_RowType
    Private WithEvents c_Base As WListWizard_Base
    Private WithEvents c_Filter As WListWizard_Filter
    Private WithEvents c_Summary As WListWizard_Summary
#End Region

    ''' <summary>
    ''' The required type, when present, wins over whatever the row-type page shows.
    ''' </summary>
    Private Function GetOdSelected() As calc.IObjDef
        Dim od As calc.IObjDef = c_RowType.p_odSelected
        If Not m_odRequired Is Nothing Then
            od = m_odRequired
        End If
        Return od
    End Function

    ''' <summary>
    ''' Re-runs ReviewWizardBtnEnabling so the wizard buttons follow the current state of the pages.
    ''' </summary>
    Public Sub Event_EnablingInvallidated()
        ReviewWizardBtnEnabling()
    End Sub

    ''' <summary>
    ''' Pushes state from earlier pages into the page about to be shown. Page 1 gets the row type,
    ''' page 2 gets the base page's list definition plus the dialog context, and page 3 gets the
    ''' list definition it summarises.
    ''' </summary>
    Public Overrides Sub Event_AboutToSetWizPage(ByVal iPage As Integer)
        MyBase.Event_AboutToSetWizPage(iPage)

        Select Case iPage
            Case 1 'Base List
                Dim od As calc.IObjDef = GetOdSelected()
                If Not od Is Nothing Then
                    c_Base.p_odRowType = od
                End If

            Case 2 'Filter
                ' The row type only gates this step; the filter is given the base page's list
                ' definition, not the row type itself.
                Dim od As calc.IObjDef = GetOdSelected()
                If Not od Is Nothing Then
                    c_Filter.SetContexts(c_Base.p_odList, m_odContext)
                End If

            Case 3 'Summary
                Dim odList As calc.IObjDef = c_Base.p_odList
                If Not odList Is Nothing Then
                    c_Summary.EnsureContext(odList)
                End If
        End Select
    End Sub


    ''' <summary>
    ''' termBasenit may be Nothing for a new term. The pages must exist before SetTerm and
    ''' SetWinName run, because both write into each page.
    ''' </summary>
    Public Sub New(ByVal store As Store.CStore, ByVal env As calc.IEnv, ByVal odContext As calc.IObjDef, ByVal WithSummary As EWithSummary, ByVal termBasenit As calc.CTerm)
        MyBase.New(store, "List Wizard")

        m_env = env
        m_odContext = odContext
        m_bAllowSummary = (WithSummary = EWithSummary.Yes)

        SetDlgSizeAndPosition(700, 420, ESizingPolicy.Resisable, 0, -1)

        c_Summary = New WListWizard_Summary(Me)
        c_RowType = New WListWizard_RowType(store, env, Me)
        c_Base = New WListWizard_Base(store, env, Me, odContext, termBasenit)
        c_Filter = New WListWizard_Filter(store, env, Me)

        If Not termBasenit Is Nothing Then
            SetTerm(termBasenit)
        End If

        ' The add order defines the page indices: 0 row type, 1 base, 2 filter, 3 summary.
        AddPage(c_RowType, "Row Type", "", EAutoPosition.Centre)
        AddPage(c_Base, "Base List", "", EAutoPosition.Centre)
        AddPage(c_Filter, "Filter", "", EAutoPosition.Fill)
        AddPage(c_Summary, "Summary", "", EAutoPosition.Centre)
        SetWizPage(0)
        SetWinName("ListWizard")
    End Sub


    ''' <summary>
    ''' Clears the names that SetWinName gave to the dialog and to each page.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        MyBase.OnClosed(e)
        ClearWinName()
    End Sub

    ''' <summary>
    ''' Each page gets the dialog name plus a suffix, so "ListWizard" gives "ListWizard.Summary",
    ''' "ListWizard.RowType" and so on.
    ''' </summary>
    Friend Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_Summary.SetWinName(sWinName & ".Summary")
        c_RowType.SetWinName(sWinName & ".RowType")
        c_Base.SetWinName(sWinName & ".Base")
        c_Filter.SetWinName(sWinName & ".Filter")
    End Sub

    Friend Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_Summary.ClearWinName()
        c_RowType.ClearWinName()
        c_Base.ClearWinName()
        c_Filter.ClearWinName()
    End Sub

    ''' <summary>
    ''' Written as the first string of every tag made by GetTerm; SetTerm ignores tags that start
    ''' with any other string.
    ''' </summary>
    Private Const k_sBinTagNameListTermDescriptor As String = "ListTermDescriptor"

#Region "TermEdit"
    ''' <summary>
    ''' Restores the pages from a tag written by GetTerm. Nothing happens when there is no tag, the
    ''' header differs, ReadFromBr fails, or the descriptor holds no base list term. The row-type
    ''' page receives the ghost list uid, while the filter and summary pages receive the non-ghost
    ''' uid.
    ''' </summary>
    Public Sub SetTerm(ByVal term As calc.CTerm)
        If Not term.m_bintag Is Nothing Then
            Dim br As New IO.BinaryReader(New IO.MemoryStream(term.m_bintag))
            br.BaseStream.Position = 0
            Dim sHeader As String = br.ReadString
            If sHeader = k_sBinTagNameListTermDescriptor Then
                Dim ltd As New CListTermDescriptor
                If ltd.ReadFromBr(m_env, br) Then
                    If Not ltd.m_termBaseList Is Nothing Then
                        c_RowType.SetRowType(ltd.m_uidListType_ghost)
                        c_Base.SetTerm(ltd.m_termBaseList)

                        c_Filter.SetTerm(ltd.m_uidListType, ltd.m_pdCompare, ltd.m_opCompare, ltd.m_termCompare, ltd.m_bSorted)
                        c_Summary.Setup(ltd.m_uidListType, ltd.m_pdSummaryized, ltd.m_SummaryType)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works out, per page, the three flags passed to SetWizardButtonEnabling. The third flag
    ''' starts False. On page 1 the first flag is off when a required type exists, because page 0
    ''' was skipped. Page 3 builds the whole term and tests it against the context object type, so
    ''' m_odContext must not be Nothing there.
    ''' </summary>
    Public Overrides Sub ReviewWizardBtnEnabling()
        Dim bPreviousEnabled As Boolean = True
        Dim bNextEnabled As Boolean
        Dim bOKEnabled As Boolean = True
        bNextEnabled = False

        Select Case p_iCurrentWizPage
            Case 0 'rowtype
                bOKEnabled = Not (c_RowType.p_odSelected Is Nothing)

            Case 1 'base
                bNextEnabled = False
                bOKEnabled = c_Base.p_bIsShowingASelection
                bPreviousEnabled = (m_odRequired Is Nothing)

            Case 2 'filter
                ' Filter page: with summary allowed, the second flag follows the filter's validity
                ' alone. Without summary, the third flag needs both a base selection and a valid
                ' filter.
                bOKEnabled = c_Filter.p_bIsShowingVallidValue And m_bAllowSummary
                bNextEnabled = c_Base.p_bIsShowingASelection And c_Filter.p_bIsShowingVallidValue And Not m_bAllowSummary

            Case 3 'summary
                bOKEnabled = False
                If c_Base.p_bIsShowingASelection And c_Filter.p_bIsShowingVallidValue And c_Summary.p_bVallidSettings Then
                    Dim term As calc.CTerm = GetTerm()
                    If Not term Is Nothing Then
                        bNextEnabled = term.IsOkToExecute(New calc.CDataType(calc.EDataType.Obj, m_odContext.p_id), "")
                    End If
                End If
        End Select

        SetWizardButtonEnabling(bPreviousEnabled, bOKEnabled, bNextEnabled)
    End Sub

    ''' <summary>
    ''' Builds the term from the inside out. For example, with Filtered, sorted and Count the result
    ''' is ListCount(Sort(Filter(base, comparison))). sError is only written by GetReturnType in the
    ''' Summary branch. The result is Nothing when that branch finds no element type, a zero uid, or
    ''' no matching function.
    ''' </summary>
    Protected Function GetTerm(Optional ByRef sError As String = "") As calc.CTerm
        Dim func As calc.CFunction
        Dim term0 As calc.CTerm = Nothing
        Dim term2 As calc.CTerm = Nothing
        Dim termBaseList As calc.CTerm = c_Base.GetTerm()
        ' Filter takes two arguments, the base list term followed by the comparison term from the
        ' filter page.
        If c_Filter.p_Selection = EFilterSelection.Filtered Then
            Dim termComparision As calc.CTerm = c_Filter.GetTerm()
            Dim zArgs As New Collection(Of calc.CTerm)
            zArgs.Add(termBaseList)
            zArgs.Add(termComparision)
            term2 = New calc.CTermFunction(m_env, New calc.functions.CFunc_Filter(), zArgs)
        Else
            term2 = termBaseList
        End If

        If c_Filter.p_bSorted() Then
            Dim zArgs As New Collection(Of calc.CTerm)
            zArgs.Add(term2)
            term2 = New calc.CTermFunction(m_env, New calc.functions.CFunc_Sort(), zArgs)
        End If

#Region "Summary"
        If m_bAllowSummary Then
            Select Case c_Summary.p_Selection
                Case ESummarySelection.All
                    term0 = term2

                Case ESummarySelection.Count
                    Dim zArgs As New Collection(Of calc.CTerm)
                    zArgs.Add(term2)
                    term0 = New calc.CTermFunction(m_env, New calc.functions.CFunc_ListCount(), zArgs)

                Case ESummarySelection.Summary
                    ' The return type of the chain so far is evaluated with the context object
                    ' type, and its element type names the objects whose field is summarised.
                    Dim dt As calc.CDataType = term2.GetReturnType(New calc.CDataType(calc.EDataType.Obj, m_odContext.p_id), sError)
                    If sError = "" And Not dt Is Nothing Then

                        Dim uidObjDef As Long = 0
                        If dt.GetCalcType = calc.ECalcDataType.Obj Then
                            uidObjDef = dt.p_uidElementType
                        ElseIf dt.GetCalcType = calc.ECalcDataType.ObjList Then
                            uidObjDef = dt.p_uidElementType
                        End If

                        If Not uidObjDef = 0 Then
                            ' A flat list definition with one field, the chosen summary field. The
                            ' dot term projects that field from each list element, and the summary
                            ' function is then applied to the projected values.
                            Dim ld As New calc.CFlatListDef(m_env, uidObjDef)
                            ld.AddField(c_Summary.p_fidSummaryField)
                            Dim com As New calc.CTermDotFlatList(m_env, term2, ld)

                            ' func stays Nothing for any selection not listed here, and then term0
                            ' stays Nothing.
                            Select Case c_Summary.p_SummaryFunction
                                Case ESummaryFunction.Highest
                                    func = New calc.functions.CFunc_ListHighest()
                                Case ESummaryFunction.Lowest
                                    func = New calc.functions.CFunc_ListLowest()
                                Case ESummaryFunction.Mean
                                    func = New calc.functions.CFunc_Mean()
                                Case ESummaryFunction.Median
                                    func = New calc.functions.CFunc_Median()
                                Case ESummaryFunction.Sum
                                    func = New calc.functions.CFunc_Total()
                                Case ESummaryFunction.Rms
                                    func = New calc.functions.CFunc_RootMeanSquare()
                            End Select

                            If Not func Is Nothing Then
                                Dim zArgs As New Collection(Of calc.CTerm)
                                zArgs.Add(com)
                                term0 = New calc.CTermFunction(m_env, func, zArgs)
                            End If
                        End If
                    End If
            End Select
        Else 'do not allow summary
            term0 = term2
        End If
#End Region

        ' GetBuffer returns the stream's whole internal array, which can hold unused bytes past
        ' the written data. SetTerm reads the fields in sequence from position 0, so those bytes
        ' are never read.
        If Not term0 Is Nothing Then
            Dim ltd As CListTermDescriptor = CreateListTermDescriptor()
            If Not ltd Is Nothing Then
                Dim bw As IO.BinaryWriter
                Dim sr As New System.IO.MemoryStream
                bw = New IO.BinaryWriter(sr)
                bw.Write(k_sBinTagNameListTermDescriptor)
                ltd.WriteToBw(bw)

                term0.m_bintag = sr.GetBuffer
            End If
        End If

        Return term0
    End Function


    ''' <summary>
    ''' Requires the base page to have a list definition with a ghost. It stores a Clone of the base
    ''' term rather than the instance placed in the term chain.
    ''' </summary>
    Public Function CreateListTermDescriptor() As CListTermDescriptor
        Dim ltd As New CListTermDescriptor

        ltd.m_uidListType = c_Base.p_odList.p_id
        ltd.m_uidListType_ghost = c_Base.p_odList.p_odGhost.p_id
        ltd.m_termBaseList = c_Base.GetTerm.Clone
        c_Filter.GetDescriptors(ltd.m_pdCompare, ltd.m_opCompare, ltd.m_termCompare, ltd.m_bSorted)
        c_Summary.GetDescriptors(ltd.m_pdSummaryized, ltd.m_SummaryType)

        Return ltd
    End Function

    'Actually describes a list, not the term per se.
    Public Class CListTermDescriptor
        'database constants..don't change these
        Const kt_uidListType As Int32 = 122929001
        ''' <summary>
        ''' Format markers for the serialized descriptor. WriteToBw always writes kt_current; the
        ''' other two are older layouts that ReadFromBr still accepts.
        ''' </summary>
        Const kt_uidListTypeGhost As Int32 = 122929002
        Const kt_current As Int32 = 122929003


        '"Correct" descriptors..these will fall out of alignment of the structure of the tree changes.
        Friend m_uidListType As Long = 0
        ''' <summary>
        ''' The list type's ghost uid, which SetTerm gives to the row-type page.
        ''' </summary>
        Friend m_uidListType_ghost As Long = 0

        'Base List Term..
        Friend m_termBaseList As calc.CTerm

        'Filter..
        Friend m_pdCompare As calc.IPropDef = Nothing
        Friend m_opCompare As calc.EMathsOp = calc.EMathsOp.None
        Friend m_termCompare As calc.CTerm

        Friend m_SummaryType As ESummaryFunction = ESummaryFunction.None
        Friend m_pdSummaryized As calc.IPropDef = Nothing
        Friend m_bSorted As Boolean = False

        ''' <summary>
        ''' Layout: marker, list uid, ghost uid, flag plus base term, flag plus compare property id,
        ''' operator as Int32, flag plus compare term, summary type as Int32, flag plus summary
        ''' property id, sorted flag. The kt_current branch of ReadFromBr must read exactly this
        ''' order.
        ''' </summary>
        Public Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
            bw.Write(kt_current)
            bw.Write(m_uidListType)
            bw.Write(m_uidListType_ghost)
            If Not m_termBaseList Is Nothing Then
                bw.Write(True)
                m_termBaseList.WriteToBw(bw)
            Else
                bw.Write(False)
            End If

            If Not m_pdCompare Is Nothing Then
                bw.Write(True)
                bw.Write(m_pdCompare.p_id)
            Else
                bw.Write(False)
            End If
            bw.Write(CType(m_opCompare, Int32))

            If Not m_termCompare Is Nothing Then
                bw.Write(True)
                m_termCompare.WriteToBw(bw)
            Else
                bw.Write(False)
            End If

            bw.Write(CType(m_SummaryType, Int32))
            If Not m_pdSummaryized Is Nothing Then
                bw.Write(True)
                bw.Write(m_pdSummaryized.p_id)
            Else
                bw.Write(False)
            End If

            bw.Write(m_bSorted)

        End Sub

        ''' <summary>
        ''' kt_uidListType layouts carry no ghost uid and no sorted flag; kt_uidListTypeGhost
        ''' layouts carry no sorted flag. Property ids are resolved against the non-ghost list type.
        ''' When that type cannot be resolved, the property stays Nothing but its id is still
        ''' consumed, which keeps the stream aligned. An unknown marker reads nothing further and
        ''' still returns True. Only IO exceptions, including end of stream, give False; other
        ''' exceptions propagate.
        ''' </summary>
        Public Function ReadFromBr(ByVal env As calc.IEnv, ByVal br As IO.BinaryReader) As Boolean
            Try
                Dim kt As Int32 = br.ReadInt32
                Select Case kt
                    Case kt_uidListType
                        m_uidListType = br.ReadInt64
                        If br.ReadBoolean Then m_termBaseList = calc.modCalc.gBrGetTerm(env, br)
                        If br.ReadBoolean Then
                            Dim fid As Int32 = br.ReadInt32
                            Dim od As calc.IObjDef = env.GetObjDef(m_uidListType, calc.EGhost.No)
                            If Not od Is Nothing Then
                                m_pdCompare = od(fid)
                            End If
                        End If
                        m_opCompare = CType(br.ReadInt32, calc.EMathsOp)
                        If br.ReadBoolean Then m_termCompare = calc.modCalc.gBrGetTerm(env, br)

                        m_SummaryType = CType(br.ReadInt32, ESummaryFunction)
                        If br.ReadBoolean Then
                            Dim fid As Int32 = br.ReadInt32
                            Dim od As calc.IObjDef = env.GetObjDef(m_uidListType, calc.EGhost.No)
                            If Not od Is Nothing Then
                                m_pdSummaryized = od(fid)
                            End If
                        End If

                    Case kt_uidListTypeGhost
                        m_uidListType = br.ReadInt64
                        m_uidListType_ghost = br.ReadInt64
                        If br.ReadBoolean Then m_termBaseList = calc.modCalc.gBrGetTerm(env, br)
                        If br.ReadBoolean Then
                            Dim fid As Int32 = br.ReadInt32
                            Dim od As calc.IObjDef = env.GetObjDef(m_uidListType, calc.EGhost.No)
                            If Not od Is Nothing Then
                                m_pdCompare = od(fid)
                            End If
                        End If
                        m_opCompare = CType(br.ReadInt32, calc.EMathsOp)
                        If br.ReadBoolean Then m_termCompare = calc.modCalc.gBrGetTerm(env, br)

                        m_SummaryType = CType(br.ReadInt32, ESummaryFunction)
                        If br.ReadBoolean Then
                            Dim fid As Int32 = br.ReadInt32
                            Dim od As calc.IObjDef = env.GetObjDef(m_uidListType, calc.EGhost.No)
                            If Not od Is Nothing Then
                                m_pdSummaryized = od(fid)
                            End If
                        End If

                    Case kt_current
                        m_uidListType = br.ReadInt64
                        m_uidListType_ghost = br.ReadInt64
                        If br.ReadBoolean Then m_termBaseList = calc.modCalc.gBrGetTerm(env, br)
                        If br.ReadBoolean Then
                            Dim fid As Int32 = br.ReadInt32
                            Dim od As calc.IObjDef = env.GetObjDef(m_uidListType, calc.EGhost.No)
                            If Not od Is Nothing Then
                                m_pdCompare = od(fid)
                            End If
                        End If
                        m_opCompare = CType(br.ReadInt32, calc.EMathsOp)
                        If br.ReadBoolean Then m_termCompare = calc.modCalc.gBrGetTerm(env, br)

                        m_SummaryType = CType(br.ReadInt32, ESummaryFunction)
                        If br.ReadBoolean Then
                            Dim fid As Int32 = br.ReadInt32
                            Dim od As calc.IObjDef = env.GetObjDef(m_uidListType, calc.EGhost.No)
                            If Not od Is Nothing Then
                                m_pdSummaryized = od(fid)
                            End If
                        End If

                        m_bSorted = br.ReadBoolean
                End Select
                Return True
            Catch ex As IO.IOException
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Builds the term and checks it can run against the context object type. Any error is shown in
    ''' an OK/Cancel box: OK returns Retry so the user stays in the dialog, and Cancel returns
    ''' Cancel.
    ''' </summary>
    Protected Overrides Function Event_OK() As EEventBtnResult
        Dim sError As String = ""
        m_resultTerm = GetTerm(sError)

        If sError = "" Then
            If m_resultTerm Is Nothing Then
                sError = "Unable to generate a term."
            End If

            If Not m_resultTerm Is Nothing And sError = "" Then
                Dim dt As New calc.CDataType(calc.EDataType.Obj, m_odContext.p_id)
                Dim bOK As Boolean = m_resultTerm.IsOkToExecute(dt, sError)
                If Not bOK Then
                    If sError = "" Then
                        sError = "Unable to generate a term."
                    End If

                    m_resultTerm = Nothing
                End If
            End If
        End If

        If sError = "" Then
            Return EEventBtnResult.OK
        Else
            If MyMsgBox(sError, MsgBoxStyle.OkCancel, "Error", Nothing) = MsgBoxResult.Ok Then
                Return EEventBtnResult.Retry
            Else
                Return EEventBtnResult.Cancel
            End If
        End If
    End Function

    ''' <summary>
    ''' Gives the ITermEdit interface a way to dispose the form.
    ''' </summary>
    Public Sub Dispose_() Implements ITermEdit.Dispose_
        Me.Dispose()
    End Sub

    Public ReadOnly Property p_termResult() As calc.CTerm
        Get
            Return m_resultTerm
        End Get
    End Property


    Friend m_resultTerm As calc.CTerm = Nothing
    ''' <summary>
    ''' Returns the term stored by Event_OK, which is Nothing until OK succeeds.
    ''' </summary>
    Private ReadOnly Property p_termEdited() As calc.CTerm Implements ITermEdit.GetTerm
        Get
            Return p_termResult
        End Get
    End Property

    Public ReadOnly Property p_Result() As EGenericDlgResult Implements ITermEdit.p_Result
        Get
            Return MyBase.p_Result
        End Get
    End Property

    ''' <summary>
    ''' Shows the dialog modally for ITermEdit and discards the base return value; callers read
    ''' p_Result and p_termResult afterwards.
    ''' </summary>
    Public Overloads Sub ShowDialog(ByVal owner As Control) Implements ITermEdit.ShowDialog
        MyBase.ShowDialog(owner)
    End Sub

#End Region


End Class
End Namespace
