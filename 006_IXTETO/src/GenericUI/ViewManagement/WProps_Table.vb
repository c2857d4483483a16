' Builds and edits an analysis table definition, of either Count or Summary type, on a properties
' page. The two radio buttons set the type, and each type gets its own ordered set of argument
' specs, which are loaded into the WArgumentList control. The constructor can refill those slots
' from an existing CSummaryTableDef. GetSummaryTableDef reads the terms back by the same
' positions, so MakeArgumentList, SetArguments and GetSummaryTableDef must agree on argument
' order. The field m_TableType is shared by all of them and decides which layout each one uses.
' Every change in the argument list prompts the parent container to review its buttons and raises
' Event_ArgListChanged.
Imports IXTETO.general.modGeneral
Imports IXTETO.UI_General.modStd_Resize
Imports IXTETO.UI_Page
Imports IXTETO.general
Imports IXTETO.calc.functions
Imports IXTETO.calc.modCalc
Imports IXTETO.calc
Imports IXTETO.Store
Namespace GenericUI.ViewManagement
    Partial Friend Class WProps_Table
        Inherits UI_Page.WProps
        ''' <summary>
        ''' Raised from OnEvent_ArgListChanging each time the argument list control reports that its
        ''' arguments changed.
        ''' </summary>
        Event Event_ArgListChanged As EventType_NoArgs

        Friend WithEvents c_rbtnSummarize As New System.Windows.Forms.RadioButton
        Friend WithEvents c_rbtnCount As New System.Windows.Forms.RadioButton
        ''' <summary>
        ''' The control's argument slots are replaced on every SetArguments call, and its status
        ''' alone decides p_IsVallid and p_status.
        ''' </summary>
        Private WithEvents c_ArgList As UI_calc.WArgumentList
        Friend Overrides ReadOnly Property p_AutoPosition() As UI_General.EAutoPosition
            Get
                Return UI_General.EAutoPosition.Centre
            End Get
        End Property
        ''' <summary>
        ''' The page counts as valid only when the argument list reports Complete.
        ''' </summary>
        Public Overrides ReadOnly Property p_IsVallid As Boolean
            Get
                Return c_ArgList.p_status = UI_calc.EArgListStatus.Complete
            End Get
        End Property
        ''' <summary>
        ''' Collection indexes start at 1. Count reads Root, List and Filter from slots 1 to 3.
        ''' Summary resolves Treatment from slot 1 and then reads slots 2 to 5. stdRet is assigned
        ''' only on an OK result, so the caller's previous value survives a failed resolve.
        ''' </summary>
        Friend Function GetSummaryTableDef(ByRef stdRet As CSummaryTableDef) As ETryOpenResult
            Dim toprRet As ETryOpenResult = ETryOpenResult.OK
            Dim avlArgList As Collection = GetArgumentList()
            Dim std As New CSummaryTableDef
            With std
                .m_TableType = m_TableType

                If m_TableType = ETableType.Count Then
                    .m_termHost = avlArgList.Item(1)
                    .m_termList = avlArgList.Item(2)
                    .m_termFilterCond = avlArgList.Item(3)
                ElseIf m_TableType = ETableType.Summary Then
                    Dim termListSummaryType As CTerm
                    termListSummaryType = avlArgList.Item(1)
                    ' The Treatment term is evaluated now with current, derived and sticky flags,
                    ' so the definition stores a plain integer rather than the term itself.
                    Dim updateArgs As New CUpdateArgs(p_db.GetUpdateCycleId(EWithRecalculation.Yes), _
                        EUpdateFlags.uflCurrent + EUpdateFlags.uflDerived + EUpdateFlags.uflSticky, Nothing)
                    Dim nvNotUsed As CEnum
                    Dim sResolveProblem As String = ""
                    ' On failure the text in sResolveProblem is dropped. The failure code is
                    ' returned and no other terms are copied.
                    toprRet = termListSummaryType.Resolve_try(Nothing, Nothing, updateArgs, sResolveProblem, nvNotUsed)
                    If toprRet = ETryOpenResult.OK Then
                        ' The enumeration returned through nvNotUsed supplies the integer kept as
                        ' m_ListSummaryType.
                        .m_ListSummaryType = nvNotUsed.m_nValue
                        .m_termHost = avlArgList.Item(2)
                        .m_termList = avlArgList.Item(3)
                        .m_termFilterCond = avlArgList.Item(4)
                        .m_termCalc = avlArgList.Item(5)
                    End If
                Else
                    gStop()
                End If
            End With
            ' A definition whose Treatment did not resolve is never handed back.
            If toprRet = ETryOpenResult.OK Then
                stdRet = std
            End If
            Return toprRet
        End Function
        Friend Function GetArgumentList() As Collection
            Return c_ArgList.GetArgumentList
        End Function
        ''' <summary>
        ''' The parent reviews its buttons before any listener hears of the change.
        ''' </summary>
        Protected Sub OnEvent_ArgListChanging(ByVal e As EventArgs)
            m_propertiesParent.ReviewButtenEnabling()
            RaiseEvent Event_ArgListChanged(Me, e)
        End Sub
        ''' <summary>
        ''' Only Complete is passed through; any other status of the control reads as Incomplete.
        ''' </summary>
        Public ReadOnly Property p_status() As UI_calc.EArgListStatus
            Get
                If c_ArgList.p_status = UI_calc.EArgListStatus.Complete Then
                    Return UI_calc.EArgListStatus.Complete
                End If
                Return UI_calc.EArgListStatus.Incomplete
            End Get
        End Property
        ''' <summary>
        ''' A std of Nothing starts the page as an empty Count table. Otherwise the stored type and
        ''' terms are loaded, and the matching radio button is checked.
        ''' </summary>
        Friend Sub New(ByVal store As Store.CStore, ByVal etContext As Element.CElementType, ByVal sPropId As String, ByVal std As CSummaryTableDef, ByVal propertiesParent As WGenericDlg_EPContainer)
            MyBase.New(store, sPropId, "Analysis Table", propertiesParent)
            m_etContext = etContext
            ' The list starts with no argument specs; SetArguments fills it below.
            c_ArgList = New UI_calc.WArgumentList(store, store, Nothing, etContext, Nothing, Nothing, calc.EExtendableArguments.No, 0)
            Me.Controls.Add(c_ArgList)
            c_rbtnCount.Text = "Analysis Type Count"
            c_rbtnCount.Width = 300
            Me.Controls.Add(c_rbtnCount)

            c_rbtnSummarize.Text = "Analysis Type Mathematical (Total, Mean etc..."
            c_rbtnSummarize.Width = 300
            Me.Controls.Add(c_rbtnSummarize)

            ' This must run after c_ArgList exists, because it writes into it, and before the type
            ' check below, because it sets m_TableType.
            SetArguments(std)
            If m_TableType = ETableType.Count Then
                c_rbtnCount.Checked = True
            ElseIf m_TableType = ETableType.Summary Then
                c_rbtnSummarize.Checked = True
            Else
                gStop()
            End If
            ' Runs once the final arguments are in place, so their enabling reflects the loaded
            ' terms.
            c_ArgList.ReviewParaEnabling()
        End Sub
        ''' <summary>
        ''' The specs follow m_TableType, so it is set before this is called. Summary is Treatment,
        ''' Root, List, Filter, ItemExpresion. Count is Root, List, Filter.
        ''' </summary>
        Private Function MakeArgumentList(ByVal TableType As ETableType) As Collection
            Dim col As New Collection()
            If m_TableType = ETableType.Summary Then

                ' Uses the same enumeration id as the literal that SetArguments rebuilds for slot
                ' 1.
                col.Add(New CArgument(New CDataType(EDataType.Enumeration, g_uidEnumListSummaryType), "Treatment", "An integer which selects how the list of item expression results will be summarized."))
                ' Root has a default of "this", meaning the context row.
                col.Add(New CArgument(New CDataType(EDataType.Obj), "Root", "The row where the list is. A value of 'this' means the context row will be used.", , New CDefault("this", "Reset root.")))
                col.Add(New CArgument(EDataType.ObjCollection, "List", "The composite field or chain of fields which defines the list.", 1))
                ' Filter has a default of TRUE, so every list item is included until the user
                ' narrows it.
                col.Add(New CArgument(New CDataType(EDataType.Bool), "Filter", "This is an expression which will be evaluated for each item on the list.  Only those which produce a 'true' result will be included in the summary.", 2, New CDefault("TRUE", "Reset 'Filter' to inlcude all.")))
                col.Add(New CArgument(EDataType.Number, "ItemExpresion", "The expression which will be used to get a value from each item in the filtered list.", 2))
            ElseIf m_TableType = ETableType.Count Then

                col.Add(New CArgument(New CDataType(EDataType.Obj), "Root", "The element where the list is. A value of 'This' means the context row will be used.", , New CDefault("this", "Reset root.")))
                col.Add(New CArgument(EDataType.ObjCollection, "List", "The composite field or chain of fields which defines the list.", 0))
                col.Add(New CArgument(New CDataType(EDataType.Bool), "Filter", "This is an expression which will be evaluated for each item on the list.  Only those which produce a 'true' result will be included in the summary.", 1, New CDefault("TRUE", "Reset 'Filter' to inlcude all.")))

            Else
                gStop()
            End If
            Return col
        End Function
        ''' <summary>
        ''' Switches the type and loads its specs with no values, which clears any earlier
        ''' arguments.
        ''' </summary>
        Private Sub SetArguments(ByVal TableType As ETableType)
            m_TableType = TableType
            c_ArgList.SetArgumentList(MakeArgumentList(TableType), Nothing)
        End Sub
        ''' <summary>
        ''' The stored integer summary type is wrapped back into a literal term, so slot 1
        ''' round-trips with what GetSummaryTableDef resolved.
        ''' </summary>
        Private Sub SetArguments(ByVal std As CSummaryTableDef)
            If std Is Nothing Then
                SetArguments(ETableType.Count)
            Else
                SetArguments(std.m_TableType)
                ' A definition without a root term starts the arguments of its type afresh.
                If Not std.m_termHost Is Nothing Then
                    Dim colArguments As New System.Collections.ObjectModel.Collection(Of CTerm)
                    If m_TableType = ETableType.Summary Then
                        ' For example, a stored m_ListSummaryType of 2 becomes a literal CEnum on
                        ' g_uidEnumListSummaryType with value 2.
                        colArguments.Add(New CTermLiteral(m_store, New CEnum(g_uidEnumListSummaryType, std.m_ListSummaryType)))
                        colArguments.Add(std.m_termHost)
                        colArguments.Add(std.m_termList)
                        colArguments.Add(std.m_termFilterCond)
                        colArguments.Add(std.m_termCalc)
                    ElseIf m_TableType = ETableType.Count Then
                        colArguments.Add(std.m_termHost)
                        colArguments.Add(std.m_termList)
                        colArguments.Add(std.m_termFilterCond)
                    Else
                        gStop()
                    End If
                    ' This replaces the empty list just loaded by SetArguments(type) with the same
                    ' specs plus the stored terms.
                    c_ArgList.SetArgumentList(MakeArgumentList(m_TableType), colArguments)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Another table type starts its own empty argument list; a click on the type already
        ''' chosen keeps the arguments.
        ''' </summary>
        Private Sub c_rbtnCount_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbtnCount.Click
            If m_TableType <> ETableType.Count Then SetArguments(ETableType.Count)
        End Sub

        Private Sub c_rbtnSummarize_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbtnSummarize.Click
            If m_TableType <> ETableType.Summary Then SetArguments(ETableType.Summary)
        End Sub

        ''' <summary>
        ''' Forwards every argument change from the control to the parent and to this page's own
        ''' listeners.
        ''' </summary>
        Private Sub c_ArgList_Event_ArgumentsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_ArgList.Event_ArgumentsChanged
            m_propertiesParent.ReviewButtenEnabling()
            OnEvent_ArgListChanging(New EventArgs)
        End Sub
        ''' <summary>
        ''' Stacks the parts from the top: hint and name, then the Summarize button, the Count
        ''' button, and the argument list, which fills the rest of the height.
        ''' </summary>
        Friend Overrides Sub Reformat()

            ReformatHintAndNameToTop()
            Dim gapY As Integer = 3
            SetToTopLeft(c_rbtnSummarize)
            ' Moves the top edge below the control just placed, so the next control starts under
            ' it.
            SetTopEdge(btm(c_rbtnSummarize))
            SetToTopLeft(c_rbtnCount)
            SetTopEdge(btm(c_rbtnCount))
            c_ArgList.Width = p_HGap
            SetToTopLeft(c_ArgList)
            ' For example, with p_BottomEdge at 400 and the list's top at 120, the list is 280
            ' high.
            c_ArgList.Height = p_BottomEdge - c_ArgList.Top
        End Sub
    End Class
End Namespace
