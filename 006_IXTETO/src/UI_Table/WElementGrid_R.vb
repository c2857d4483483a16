' A row-level element grid whose rows come from a list supplier, which subclasses install through
' SetEiidListMaker. SetRoot_try points the supplier at a new root object and clears the rows. When
' the supplier's cache is stale, UpdateValues_Do_try resolves the supplier to a ZObj list,
' compares it with the eiids already in the rows, and removes or adds rows to match. After that
' the base value update and the filter and sort step run. With no supplier, the members fall back
' to the base, return Nothing, or report an invalid open.
Imports ixteto.general
Imports ixteto.UI_General
Imports ixteto.UI_Page
Imports ixteto.Properties
Imports ixteto.calc
Imports ixteto.Storage
Imports ixteto.Element
Imports ixteto.GenericUI
Imports ixteto.Store

Namespace UI_Table
    'The Row Level
    Friend MustInherit Class WElementGrid_R
        Inherits WElementGrid
        ''' <summary>
        ''' Nothing until a subclass calls SetEiidListMaker; every member checks it before use.
        ''' </summary>
        Protected m_EiidListMaker As CListSupplier

        Public Overrides Sub DoClearHost()
            If m_EiidListMaker IsNot Nothing Then m_EiidListMaker.ClearHost()
        End Sub

        ''' <summary>
        ''' When a supplier exists, its answer replaces the base's.
        ''' </summary>
        Friend Overrides ReadOnly Property p_bIsInNeedOfInitializing() As Boolean
            Get
                If Not m_EiidListMaker Is Nothing Then
                    Return m_EiidListMaker.p_bIsInNeedOfInitializing
                End If
                Return MyBase.p_bIsInNeedOfInitializing
            End Get
        End Property


        ''' <summary>
        ''' The supplier's cache is cleared before the base depopulates, so the next update rebuilds
        ''' the row list.
        ''' </summary>
        Public Overrides Sub Depopulate()
            If Not (m_EiidListMaker Is Nothing) Then
                m_EiidListMaker.ClearCache()
            End If
            MyBase.depopulate()
        End Sub

        ''' <summary>
        ''' The root must not be Nothing. Selections are always cleared, but rows are cleared only
        ''' when the root is a different object by reference, so setting the same root again keeps
        ''' the rows. Without a supplier the result is Invallid.
        ''' </summary>
        Public Function SetRoot_try(ByVal objRoot As calc.IObj, ByVal SetHostMode As ESetHostMode, ByVal ua As CUpdateArgs) As ETryOpenResult
            gAssert(Not (objRoot Is Nothing))


            Dim paintbool As Integer = Me.SuspendDisplayUpdates
            Dim openresult As ETryOpenResult = ETryOpenResult.OK
            If Not (m_EiidListMaker Is Nothing) Then

                ClearSelections()

                'Are we pointing at the same eiid
                If p_eiidRoot IsNot objRoot Then
                    ClearMouseActivityStatusIndicators()
                    ClearRows()
                    m_EiidListMaker.SetRootEiid(m_store.p_eiidUserObjectRoot, objRoot)
                End If
            Else
                openresult = ETryOpenResult.Invallid
            End If
            ' paintbool carries the count from SuspendDisplayUpdates, so the suspend and the
            ' resume pair up.
            ResumeDisplayUpdates(paintbool, EResumeAtZeroPolicy.Never)
            MarkAsMissedDisplayUpdate()
            Return openresult
        End Function


        Public ReadOnly Property p_eiidRoot() As calc.IObj
            Get
                If m_EiidListMaker IsNot Nothing Then
                    Return m_EiidListMaker.p_eiidRoot
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ReadOnly Property p_EiidListMaker() As CListSupplier
            Get
                Return m_EiidListMaker
            End Get
        End Property

        Protected Sub SetEiidListMaker(ByVal EiidListMaker As CListSupplier)
            m_EiidListMaker = EiidListMaker

        End Sub

        Public Sub New(ByVal store As CStore, ByVal etContext As CElementType, ByVal env As IEnv, ByVal objPageContainer As IObj, ByVal StandardCmdManagerDisplayPolicy As EStandardCmdManagerDisplayPolicy, ByVal DisplayStyle As EDisplayStyle, ByVal weight As EWeight)
            MyBase.New(store, etContext, env, objPageContainer, StandardCmdManagerDisplayPolicy, DisplayStyle, weight)
        End Sub

        Friend Overrides Function UpdateDesign_try(ByVal ua As CUpdateArgs, ByRef Changed As EChanged) As ETryOpenResult
            Return MyBase.UpdateDesign_try(ua, Changed)
        End Function


        ''' <summary>
        ''' Steps are chained on openresult: each one runs only if all the steps before it returned
        ''' OK. With no supplier, OK is returned and nothing is done.
        ''' </summary>
        Public Overrides Function UpdateValues_Do_try(ByVal ua As CUpdateArgs, ByVal Update As EUpdate) As ETryOpenResult
            Dim openresult As ETryOpenResult = ETryOpenResult.OK
            If Not m_EiidListMaker Is Nothing Then
                ' The row list is rebuilt only when the supplier reports a stale cache; otherwise
                ' the base update runs on the existing rows.
                If m_EiidListMaker.p_bCacheNeedsUpdate(ua) Then

                    'Build a new list of ZObjs. This may or nay not be an EiidEnv.
                    Dim zobjlist As ZObj = Nothing
                    ' If the supplier cannot generate a list, zobjlist stays Nothing and the grid
                    ' is emptied further down.
                    If m_EiidListMaker.p_bAbleToGenerateList Then
                        If openresult = ETryOpenResult.OK Then
                            openresult = m_EiidListMaker.ResolveToZObj_try(ua, zobjlist)
                        End If
                    End If
                    'if we could not make a list of ZObjects, empty out the grid
                    If openresult = ETryOpenResult.OK Then
                        'Ok. We have a list of Element or EiidEnv and we want to add or subtract from the grid. 

                        If Not zobjlist Is Nothing Then
                            Dim ei As CEIID
                            'First, we will populate 'missingeiidlist' with Eiid's from the flatten list.
                            Dim missingeiidlist As New CEiidIndex(500)
                            'Second, we will populate 'removeeiidlist' with eiids in the grid
                            Dim removeeiidlist As New GenericUI.CHashtable_Eiid
                            Dim R As CRow_Element
                            For Each R In p_Rows
                                removeeiidlist.Add(R.p_eiidIndex)
                            Next

                            ' Example: rows hold A and B and the list holds B and C, so A is
                            ' removed and C is added. Nothing entries are skipped, and an eiid
                            ' already queued as missing is not queued again.
                            For Each ei In zobjlist
                                If Not ei Is Nothing Then
                                    If removeeiidlist.Contains(ei) Then
                                        removeeiidlist.Remove(ei)
                                    ElseIf Not missingeiidlist.Contains(ei) Then
                                        ' A new eiid must be occupied and its parent must be
                                        ' loaded before its row can be added; the first failure
                                        ' stops the loop before the grid is touched.
                                        openresult = ei.EnsureOccupied_try(Nothing, Nothing)
                                        If openresult = ETryOpenResult.OK Then
                                            openresult = ei.p_eiidAparant.EnsureLoaded_try(ECacheOlderSiblngs.No, Nothing, Nothing)
                                        End If
                                        If openresult = ETryOpenResult.OK Then
                                            missingeiidlist.Add(ei)
                                        End If
                                        If openresult <> ETryOpenResult.OK Then
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                            If openresult = ETryOpenResult.OK Then

                                If openresult = ETryOpenResult.OK Then
                                    ' Stale rows are removed before new ones are added; when
                                    ' nothing is missing, a calculations-and-content update runs.
                                    RemoveElementGroupd_WithPositiontRecovery(removeeiidlist)
                                    If missingeiidlist.Count > 0 Then
                                        openresult = AddElementGroupWithPositionalRecovery_try(missingeiidlist, ua)
                                    Else
                                        openresult = Update_try(ua, EUpdate.CalcsAndContent)
                                    End If
                                End If
                            End If
                        Else
                            ClearRows()
                        End If
                    End If
                    ' The supplier is told its cache is updated only after a fully successful
                    ' rebuild.
                    If openresult = ETryOpenResult.OK Then
                        m_EiidListMaker.Event_CacheUpdated(ua)
                    End If


                End If

                If openresult = ETryOpenResult.OK Then
                    openresult = MyBase.UpdateValues_Do_try(ua, Update)
                End If

                ' Filtering and sorting run last, on the final set of rows.
                If openresult = ETryOpenResult.OK Then
                    openresult = EnsurePrePopulationFilterAndSort_try(ua)
                End If
            End If

            Return openresult
        End Function

    End Class

End Namespace
