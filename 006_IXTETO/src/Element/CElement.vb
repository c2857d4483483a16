Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports IXTETO.General
Imports IXTETO.Storage
Imports IXTETO.UI_General
Imports IXTETO.UI_User
Imports IXTETO.Watching
Imports IXTETO.Wasp
Imports IXTETO.calc

Namespace Element

   ''' <summary>
   ''' Contains the field values for this element and its children (potentially)
   ''' </summary>
   Friend Class CElement
      Inherits CElementHeader

      Friend m_eiid As CEIID
      Friend m_zeiidDeleteds As Collection

      ' Child list is created by adding elements to... so that things ust pointers and counters
      ' And Element existance or not is always specified by the eiid boject (the pointer thing)

      ''' <summary>
      ''' Contains a list of all the fields in this element.
      ''' </summary>
      ''' <remarks>Even if a field has not yet been loaded, it still has an entry here.</remarks>
      Friend m_zFields As Dictionary(Of Integer, CField) = New Dictionary(Of Integer, CField)

      ' Stuff listed below here is not saved to the diskk it exists for the corse
      ' Purpose of tracking the state of this particular segment in RAM.

      ' Another approach would to make the element interna only


      Private m_zCachedCalcPropValues As Collection

      Private m_bNotUniquelyNamed As Boolean = False
      ' True if the Key of the element is not unique

      Private m_ElementFlags As EElementFlags

      Private m_iLastVallidatingSessionNumber As Integer = -1
      ' The Sequence Number Of the last session that verification occored on.

      Private m_iRowPosition As Integer = -1

      Private m_iChangeId As Integer = -1
      Private m_ChageType As EChageType = EChageType.None

      Public Function IsCommittedOrDescendandOfCommitted() As Boolean
         ' An element counts as frozen through its parent only when it sits in a freezable
         ' container field. The parent is tested for FieldsCommitted only.
         If Me.IsElementFlagValuesSet(EElementFlags.FieldsCommitted) Then
            Return True
         End If
         Return p_fContainer IsNot Nothing AndAlso p_fContainer.m_pd.p_bFreezable AndAlso p_eParent IsNot Nothing AndAlso p_eParent.IsDirectlyOrIndirectlyCommitted_AR
      End Function


      Public Sub InitAsEnumVal()
         ' Fills two fixed field ids only while still blank: the string one from the database
         ' identifier, the integer one from this element's unique id. Types lacking these fields
         ' are skipped.
         Dim fID As CField = Me.p_field(k_fidEnum_InitialDb)
         If fID IsNot Nothing Then
            If fID.p_flstr = "" Then
               fID.p_flstr = p_et.p_db.p_sIdentifier
            End If
         End If

         Dim fUniqueID As CField = Me.p_field(k_fidEnum_InitialId)
         If fUniqueID IsNot Nothing Then
            If fUniqueID.p_int64 = 0 Then
               fUniqueID.p_int64 = Me.p_Eiid.p_iUniqueID
            End If
         End If
      End Sub


      ' Probably should move back into CElementType
      Public Sub InitAnyDefaultValues()
         ' Applies defaults to unset fields and recurses into open composite child lists. An empty
         ' aggregate reference points at the lowest-id child of its type's enum field. A date
         ' flagged InitToDefaultValue still at the Date default gets the current local time. D8 is
         ' the only data type given a default here.
         For Each pair As KeyValuePair(Of Integer, CField) In Me.m_zFields
            Dim DefaultFieldDef As CFieldDef = pair.Value.p_FieldDef

            Dim fOut As CField = Nothing

            If pair.Value.p_dt = calc.EDataType.AggReference Then
               If IsEiidEmptyOrNothing(pair.Value.p_eiidRef) Then
                  Dim etEnum As CElementType = DefaultFieldDef.p_etRefType
                  If etEnum IsNot Nothing Then
                     Dim fEnumVal As CField = Me.m_dbs.GetEnumField(etEnum.m_uid)
                     If fEnumVal IsNot Nothing Then
                        pair.Value.p_eiidRef = fEnumVal.GetChildWithLowestId
                     End If
                  End If
               End If


            Else
               If (DefaultFieldDef.p_FieldDefFlags And FFieldDefFlags.InitToDefaultValue) <> 0 Then
                  Dim dt As EDataType = DefaultFieldDef.m_edt
                  Select Case dt
                     Case EDataType.D8
                        If pair.Value.p_date = Nothing Then
                           pair.Value.p_date = Now()
                        End If
                  End Select
               End If
            End If

            ' Only lists already open are visited.
            If (pair.Value.p_dt = EDataType.CompRefCol AndAlso pair.Value.p_bIsOpen) Then
               For Each eiid As CEIID In pair.Value.m_zeiidAparantList
                  eiid.p_e.InitAnyDefaultValues()
               Next
            End If
         Next
      End Sub


      Public Property p_iRowPosition() As Integer
         Get
            Return m_iRowPosition
         End Get
         Set(ByVal Value As Integer)
            m_iRowPosition = Value
         End Set
      End Property

      Friend ReadOnly Property p_bIsCommissionRoot() As Boolean
         ' This function is intended to help managing freeze/unfreeze rights
         ' If a rows parent is not frozen, and this row is not freezable then the user is allowed
         ' to freeze it. Freezing a row that is not freezable allows if to be frozen later.
         Get
            ' Precondition: p_eParent and p_fContainer are set. Returns False only when the parent
            ' has a committed bit and this element lives in a freezable container field, that is,
            ' when it is frozen through its parent.
            If Me.p_eParent.IsElementFlagValuesSet(EElementFlags.AnyCommitted) Then
               If Me.p_fContainer.IsFieldDefFlagsSet(FFieldDefFlags.Freezable) Then
                  Return False
               End If
            End If


            Return True
         End Get
      End Property

      Friend ReadOnly Property p_bVallidUncommitRoot() As Boolean
         Get
            ' And evaluates both operands, so p_bIsCommissionRoot is always read and a parent is
            ' required. DoCmd_UncommitEiids_val calls this only for elements with a parent.
            If Me.IsElementFlagValuesSet(EElementFlags.AnyCommitted) And Me.p_bIsCommissionRoot Then
               Return True
            Else
               Return False
            End If
         End Get
      End Property


      Friend ReadOnly Property p_bVallidCommitRoot() As Boolean
         ' This function is intended to help manage freeze/unfreeze rights
         ' If the work that is done to make elements in the target system itentically equal, is such that
         ' if it is commited, then unfreezing to modify it runs the risk of undoing all the other imports
         ' performed on the same day this flag is intended to help manage that risk.
         Get
            ' Already frozen fields never make a valid target. A type that is not committable, or
            ' a Nothing type, also gives False.
            If Not Me.IsElementFlagValuesSet(EElementFlags.FieldsCommitted) AndAlso
                  Me.p_et IsNot Nothing AndAlso Me.p_et.p_bCommitable Then
               Return True
            End If
            Return False
         End Get
      End Property

      Public Shared Function DoCmd_UncommitEiids_val(ByVal store As IXTETO.Store.CStore, ByVal zEiids As Collection) As EOpenResult
         ' Unfreezes the selected rows after a permission check and user prompt. Returns OK with
         ' nothing changed when permission is denied, nothing needs unfreezing, or the user
         ' cancels.
         Dim eor As EOpenResult = EOpenResult.OK
         If Not store.AffirmWritePermissions(UI_User.EUserPermissions.FreezeData, IXTETO.Store.CStore.EReviewWithUser.Yes) Then
            ' rights denied, explanatins given
         Else
            ' Stage 1: Check for freeze rights and present appropirate messages
            Dim bContimintationInSelectionBlocksFreeze As Boolean = False ' Freezing a sheet would not work because one is parent to another
            Dim bSomeAreButAlsoAreNotCommited As Boolean = False ' some rows are frozen or empty
            Dim bSomeAreCommitable As Boolean = False ' some rows have freezable calculations. Allow user to pick.

            For Each eiid As CEIID In zEiids
               If eiid.p_bIsOccupied Then
                  ' A row frozen through a frozen parent cannot be unfrozen on its own; one such
                  ' row blocks the whole selection.
                  If eiid.p_e.p_eParent IsNot Nothing AndAlso Not eiid.p_e.p_bVallidUncommitRoot Then
                     bContimintationInSelectionBlocksFreeze = True
                  End If

                  If eiid.p_e.IsElementFlagValuesSet(EElementFlags.AnyCommitted) Then
                     bSomeAreButAlsoAreNotCommited = True
                  End If
               Else
                  ' Rows not in memory count as possibly frozen, so an unloaded selection still
                  ' reaches the write session.
                  bSomeAreButAlsoAreNotCommited = True
               End If

               ' A committable type anywhere in the selection is what makes the calculation
               ' question worth asking.
               If Not IsEiidEmptyOrNothing(eiid) AndAlso eiid.p_et.p_bCommitable Then
                  bSomeAreCommitable = True
               End If
            Next

            Dim sError As String = ""

            If bContimintationInSelectionBlocksFreeze Then
               sError = "Parent is frozen."
            End If


            If bSomeAreButAlsoAreNotCommited And sError = "" Then

               Dim bDoUnfreeze As Boolean = True

               ' Track what state we leave the total object in
               Dim efNew As EElementFlags = EElementFlags.FieldsCommitted


               ' efNew lists the bits to clear. No clears FieldsCommitted only and leaves
               ' calculated values frozen. Yes, or a selection with no committable type, clears
               ' both.
               If bSomeAreCommitable Then
                  Dim msb As MsgBoxResult = MyMsgBox("Do you want to unfreeze the calculations as well as the data?", MsgBoxStyle.YesNoCancel, "Unfreeze Calculations?", Nothing)
                  If msb = MsgBoxResult.Cancel Then
                     bDoUnfreeze = False
                  ElseIf msb = MsgBoxResult.No Then

                  Else ' msb = MsgBoxResult.Yes
                     efNew = efNew Or EElementFlags.CalcsCommitted
                  End If
               Else
                  ' Force the total to be either all frozen or all unfrozen by making the calcs unfrozen in the
                  ' event that the fields are
                  efNew = efNew Or EElementFlags.CalcsCommitted
               End If

               If bDoUnfreeze = True Then

                  Dim idSession As Integer = store.p_db.StartWriteSession(True)
                  eor = idSessionToEor(idSession)


                  If eor = EOpenResult.OK Then
                     Dim UpdateArgs As New CUpdateArgs(store.p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Calculate, Nothing)

                     ' Every row is loaded before any is changed, so a deleted row stops the
                     ' command before anything is unfrozen.
                     For Each eiid As CEIID In zEiids
                        ' Once we are write locked lets see if the ellement got deleted
                        eor = TorToEor(eiid.EnsureOccupied_try(Nothing, Nothing))
                        If eor <> EOpenResult.OK Then
                           sError = "Rows may have been deleted on another machine."
                           Exit For
                        End If
                     Next

                     If eor = EOpenResult.OK Then
                        ' A failure part way leaves earlier rows unfrozen; the session is still
                        ' ended below.
                        For Each eiid As CEIID In zEiids
                           If eiid.p_e IsNot Nothing Then
                              eor = TorToEor(eiid.p_e.UnCommit_try(efNew))
                              If eor <> EOpenResult.OK Then
                                 Exit For
                              End If
                           End If
                        Next
                     End If
                     store.p_db.EndWriteSession(idSession)
                  End If

                  ' Cleared once the user has confirmed, even when the session could not be
                  ' started or the change failed.
                  store.Transaction_ClearUndoRedoList()
                  If eor = EOpenResult.OK Then
                     ' A system update is requested only after full success.
                     store.RequestSystemUpdate_val()
                  End If
               End If
            End If


            If sError <> "" Then
               MyMsgBox(sError, MsgBoxStyle.OkOnly, "Unable to Unfreeze Row(s)", Nothing)
            End If

         End If

         Return eor
      End Function


      Public Shared Function DoCmd_CommitEiids_val(ByVal store As IXTETO.Store.CStore, ByVal zeiids As Collection) As EOpenResult
         ' Freezes the selected rows and their freezable children. Requires Data write permission.
         ' Users without CommissionSupervisor permission are warned they cannot undo it.
         Dim eor As EOpenResult = EOpenResult.OK
         If Not store.AffirmWritePermissions(EUserPermissions.Data, IXTETO.Store.CStore.EReviewWithUser.Yes) Then
            ' rights denied, explanatins given
         Else
            SetFeedBackFlag(FBrabeVikFeatureFlags.CommitRow)

            Dim bTargetIsNotVallid As Boolean = False
            Dim bSomeAreButAlsoAreNotCommited As Boolean = False
            ' The scan stops at the first row not yet frozen or not in memory, so rows after it
            ' are not checked as freeze targets. A row already frozen counts as not a valid
            ' target, because p_bVallidCommitRoot requires FieldsCommitted to be clear.
            For Each eiid As CEIID In zeiids
               If eiid.p_bIsOccupied Then
                  If Not eiid.p_e.p_bVallidCommitRoot Then
                     bTargetIsNotVallid = True
                  End If
                  If Not eiid.p_e.IsElementFlagValuesSet(EElementFlags.FieldsCommitted) Then
                     bSomeAreButAlsoAreNotCommited = True
                     Exit For
                  End If
               Else
                  bSomeAreButAlsoAreNotCommited = True
                  Exit For
               End If
            Next

            Dim sError As String = ""
            If bTargetIsNotVallid Then
               sError = "One or more rows is not a vallid freeze target."
            End If


            If bSomeAreButAlsoAreNotCommited And sError = "" Then
               ' Defaults to Yes, so supervisors freeze without being asked.
               Dim iResult As Microsoft.VisualBasic.MsgBoxResult = MsgBoxResult.Yes
               If Not store.CheckLocalUserPermission(EUserPermissions.CommissionSupervisor, EVolume.Quiet) Then
                  iResult = MyMsgBox("Are you sure you want to freeze this row(s)?" & vbCrLf & "You do not have UNfreeze rights and will not be able to undo this action without someone who has.", MsgBoxStyle.YesNo, "Are you sure you want to freeze this row?", Nothing)
               End If

               If iResult = MsgBoxResult.Yes Then
                  Dim idSession As Integer = store.p_db.StartWriteSession(True)
                  eor = idSessionToEor(idSession)
                  If eor = EOpenResult.OK Then
                     Dim UpdateArgs As New CUpdateArgs(store.p_db.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Calculate, Nothing)

                     ' Every row is loaded before any is frozen, so a deleted row stops the
                     ' command before anything changes.
                     For Each eiid As CEIID In zeiids

                        ' Once we are write locked lets see if the ellement got deleted
                        eor = TorToEor(eiid.EnsureOccupied_try(Nothing, Nothing))
                        If eor <> EOpenResult.OK Then
                           sError = "Rows may have been deleted on another machine."
                           Exit For
                        End If
                     Next

                     If eor = EOpenResult.OK Then
                        For Each eiid As CEIID In zeiids
                           If eiid.p_e IsNot Nothing Then
                              ' All rows share one UpdateArgs, so their calculations resolve in
                              ' the same update cycle.
                              eor = TorToEor(eiid.p_e.Commit_try(UpdateArgs))
                              If eor <> EOpenResult.OK Then
                                 Exit For
                              End If
                           End If
                        Next
                     End If

                     store.p_db.EndWriteSession(idSession)
                  End If

                  ' Cleared once the user has confirmed, whether or not the freeze succeeded.
                  store.Transaction_ClearUndoRedoList()
                  If eor = EOpenResult.OK Then
                     store.RequestSystemUpdate_val()
                  End If
               End If
            End If


            If sError <> "" Then
               MyMsgBox(sError, MsgBoxStyle.OkOnly, "Unable to Freeze Row(s)", Nothing)
            End If
         End If

         Return eor
      End Function


      Public Function IsDirectlyOrIndirectlyCommitted_AR() As Boolean
         ' Tests only this element's own FieldsCommitted bit; ancestors are not consulted.
         Return IsElementFlagValuesSet(EElementFlags.FieldsCommitted)
      End Function

      Friend Function Commit_val() As EOpenResult
         Dim eor As EOpenResult = EOpenResult.OK

         ' Freezes this element in its own write session. The update arguments are made after
         ' AdvanceIdCycle, so they take the cycle current after the advance.
         Dim idSession As Integer = m_dbs.StartWriteSession(True)
         eor = idSessionToEor(idSession)
         If eor = EOpenResult.OK Then
            m_dbs.AdvanceIdCycle()

            Dim UpdateArgs As New CUpdateArgs(m_dbs.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Calculate, Nothing)

            eor = TorToEor(Commit_try(UpdateArgs))

            m_dbs.EndWriteSession(idSession)
         End If
         Return eor

      End Function


      Public Function IsOrContainsCommittedRow_AR() As Boolean

         If Me.IsElementFlagValuesSet(EElementFlags.AnyCommitted) Then
            Return True
         End If

         For Each pair As KeyValuePair(Of Integer, CField) In Me.m_zFields

            If pair.Value.m_pd.p_st = EStorageType.EiidCompRef Then
               Dim toR As ETryOpenResult = pair.Value.EnsureOpen_try(True)
               If toR <> ETryOpenResult.OK Then
                  Return False
               End If

               For Each eiid As CEIID In pair.Value.m_zeiidList
                  If eiid.p_e.IsOrContainsCommittedRow_AR Then
                     Return True
                  End If
               Next
            End If
         Next

         Return False


      End Function

      ''' <summary>
      ''' Default property: e() tests AnyCommitted; e(flags) tests any of the given bits.
      ''' </summary>
      Default Public ReadOnly Property p_Flag(ByVal ElementFlags As EElementFlags) As Boolean
         Get
            Return Me.IsElementFlagValuesSet(ElementFlags)
         End Get
      End Property

      Public ReadOnly Property p_bIsCommtableType() As Boolean
         Get
            Return Me.p_et.p_bCommitable
         End Get
      End Property


      Public ReadOnly Property p_bIsRootCommittable() As Boolean
         Get
            Return p_et.IsElementTypeFlagsSet(EElementTypeFlags.Commitable)
         End Get
      End Property

      Friend Function Commit_try(ByVal ua As CUpdateArgs) As ETryOpenResult
         ' Note: the session is steped in the calling code.. we assume we are already in a session 

         Dim toR As ETryOpenResult = ETryOpenResult.OK

         ' Accual commit begins here. make sure this element is open.
         toR = EnsureOpen_try(False)
         If toR = ETryOpenResult.OK Then

            ' Has the top level been commited already.. if so, skip it.
            If Not Me.IsElementFlagValuesSet(EElementFlags.CalcsCommitted) Or Not Me.IsElementFlagValuesSet(EElementFlags.FieldsCommitted) Then

               If Not Me.IsElementFlagValuesSet(EElementFlags.CalcsCommitted) Then
                  ' Step 1: Freeze all calculated so the fields are good for posterity
                  For Each calcPropDef As CCalculationPropertyDef In p_et.p_zCalcPropDefs
                     ' If we have a field cached, we can try to freeze it.
                     If calcPropDef.m_fdiCache <> 0 And calcPropDef.IsFieldDefFlagsSet(FFieldDefFlags.Freezable) Then
                        Dim fCache As CField = Me.p_field(calcPropDef.m_fdiCache)

                        If fCache IsNot Nothing Then
                           ' attempt to replace value with static
                           Dim val As Object
                           toR = calcPropDef.m_term.Resolve_try(Me.m_eiid, New CResAssist(Me.m_eiid), ua, "", val)

                           ' A general failure is treated as success and the value is still
                           ' stored, so an unresolvable calculation does not block the freeze. A
                           ' lost readable session or any other failure stops the loop.
                           Select Case toR
                              Case ETryOpenResult.GeneralFailure
                                 ' General failures are not considered reasons to abort.
                                 toR = ETryOpenResult.OK
                              Case ETryOpenResult.NoReadableSession
                                 Exit For
                           End Select

                           If toR <> ETryOpenResult.OK Then
                              Exit For
                           End If

                           ' failure to calculate should not be a reason to stop the commit process
                           ' if none was cached it would not be reevaluated either
                           fCache.SetValue(val, CField.ESetAsDirty.Yes)
                        End If
                     End If
                  Next
               End If



               ' The bits are set only when every cached calculation was handled.
               If toR = ETryOpenResult.OK Then
                  ' Mark that both calcs and fields have been frozen.
                  Me.m_ElementFlags = Me.m_ElementFlags Or EElementFlags.FieldsCommitted Or EElementFlags.CalcsCommitted
                  ' Flags are stored in the field body, so marking the fields dirty is what gets
                  ' the new bits written.
                  Me.SetFieldsAsDirty(CField.EFieldDirtyType.ChangeInSimpleField) ' YUP this is nessasary
               End If

               ' mark as comitted 1. its calcs 2. its fields 
               ' Go to children
               ' Find Aggrigate columns 

               For Each fieldDef As CFieldDef In p_et.p_zFieldDefs
                  ' If this is an aggrivate field, iterate through all the sub-elements in this list
                  If fieldDef.IsFieldDefFlagsSet(FFieldDefFlags.Freezable) And fieldDef.p_dt = EDataType.CompRefCol Then
                     Dim rfld As CField = Me.p_field(fieldDef.m_fid)
                     If rfld IsNot Nothing Then

                        toR = rfld.EnsureOpen_try(False)
                        If toR = ETryOpenResult.OK Then
                           For Each eiid As CEIID In rfld.m_zeiidList
                              toR = eiid.p_e.Commit_try(ua)
                              If toR <> ETryOpenResult.OK Then
                                 Exit For
                              End If
                           Next
                        End If
                     End If
                  End If

                  If toR <> ETryOpenResult.OK Then
                     Exit For
                  End If
               Next
            End If
         End If

         Return toR
      End Function

      Friend Function UnCommit_val(ByVal ElementFlags As EElementFlags) As EOpenResult
         Dim eor As EOpenResult = EOpenResult.OK
         ' Unfreezes this element in its own write session, clearing only the bits passed in.
         Dim idSession As Integer = m_dbs.StartWriteSession(True)
         eor = idSessionToEor(idSession)
         If eor = EOpenResult.OK Then
            m_dbs.AdvanceIdCycle()

            Dim UpdateArgs As New CUpdateArgs(m_dbs.GetUpdateCycleId(EWithRecalculation.Yes), EUpdateFlags.Calculate, Nothing)

            eor = TorToEor(UnCommit_try(ElementFlags))

            m_dbs.EndWriteSession(idSession)
         End If
         Return eor

      End Function


      Friend Function UnCommit_try(ByVal ElementFlags As EElementFlags) As ETryOpenResult
         ' Clears the given bits on this element and on every element in its freezable child
         ' lists. An element with no committed bit is taken as the top of an unfrozen subtree, and
         ' its children are not visited. Example: passing FieldsCommitted alone leaves
         ' CalcsCommitted set, so frozen calculated values stay in use.
         Dim toR As ETryOpenResult = ETryOpenResult.OK

         ' just like in the gatehrigng... be carful that edge elementes dont get deleted durring the gatherong cycl
         toR = Me.EnsureOpen_try(False)

         ' If the top element is uncommited then assuem all descendands are also UnCommitted

         If toR = ETryOpenResult.OK AndAlso Me.IsElementFlagValuesSet(EElementFlags.AnyCommitted) Then


            If toR = ETryOpenResult.OK Then
               ' Bits not named in ElementFlags are kept.
               Me.m_ElementFlags = Me.m_ElementFlags And Not ElementFlags
               ' As in Commit_try, marking the fields dirty is what writes the changed flags.
               Me.SetFieldsAsDirty(CField.EFieldDirtyType.ChangeInSimpleField)
            End If

            For Each et_ As CFieldDef In p_et.p_zFieldDefs
               If et_.IsFieldDefFlagsSet(FFieldDefFlags.Freezable) And et_.p_dt = EDataType.CompRefCol Then
                  Dim rfld As CField = Me.p_field(et_.m_fid)

                  If rfld IsNot Nothing Then
                     toR = rfld.EnsureOpen_try(False)
                     If toR = ETryOpenResult.OK Then
                        For Each eiid As CEIID In rfld.m_zeiidList
                           toR = eiid.p_e.UnCommit_try(ElementFlags)
                           If toR <> ETryOpenResult.OK Then
                              Exit For
                           End If
                        Next
                     End If
                  End If
               End If

               If toR <> ETryOpenResult.OK Then
                  Exit For
               End If

            Next

         End If

         Return toR


      End Function


      Friend Function IsElementFlagValuesSet(ByVal ElementFlags As EElementFlags) As Boolean
         ' True when any bit of ElementFlags is set, not only when all are. Callers needing both
         ' bits test them separately, as Commit_try does.
         Return (Me.m_ElementFlags And ElementFlags) <> 0
      End Function


      Friend Sub GetSideSizes(ByRef iTotLeft As Integer, ByRef iTotRight As Integer)
         ' Sides not occupied in memory count as 0, so the sizes are exact only when both sides
         ' are loaded.
         iTotLeft = 0
         iTotRight = 0

         If Me.m_eiidLeft.p_bIsOccupied Then
            iTotLeft = Me.p_eiidLeft.p_e.p_iNumInListSegment
         End If

         If Me.m_eiidRight.p_bIsOccupied Then
            iTotRight = Me.p_eiidRight.p_e.p_iNumInListSegment
         End If
      End Sub

      ''' <summary>
      ''' Verifies one side, loading it first when needed, and returns its segment size. An empty
      ''' side returns 0, the function's default value. A side that cannot be loaded disconnects the
      ''' database and throws CException_DbDisconnected.
      ''' </summary>
      Private Shared Function VerifySide_AR_ex(ByVal eiidSide As CEIID, ByVal s As CSession, ByVal zeCompromized As Collection) As Integer
         If Not eiidSide.p_bEmpty Then
            If eiidSide.p_bIsOccupied Then
               eiidSide.p_e.Verify_AR_Ex(s, CElement.EForceSidesVerify.No, zeCompromized)
            Else
               ' A loaded but unoccupied CEIID may not yet know its record was deleted, so that
               ' state is refreshed before occupying it.
               If eiidSide.p_bIsLoaded And Not eiidSide.p_bIsOccupied Then
                  ' check if EIID is no longer occupied but not known yet
                  eiidSide.EnsureLoadedDeletedStateIsVallid_try(ECacheOlderSiblngs.No)
               End If

               If eiidSide.EnsureOccupied_try(zeCompromized, Nothing) <> ETryOpenResult.OK Then
                  s.p_db.DisconnectFromDiskError()
                  Throw New CException_DbDisconnected
               End If

               ' A freshly loaded side gets both of its own sides verified, not a full
               ' Verify_AR_Ex.
               eiidSide.p_e.VerifySides_AR_Ex(s, ESide.Both, zeCompromized)

            End If
            Return eiidSide.p_e.p_iNumInListSegment
         End If
      End Function

      Friend Function CreateChildrenCounts() As Integer
         ' Rebuilds counts bottom-up for the whole subtree. Every non-empty side must be loaded. A
         ' leaf gets 1; a node with subtrees of 2 and 3 gets 6.
         Dim LeftChildrenSize, RightChildrenSize As Integer

         If Not Me.m_eiidLeft.p_bEmpty Then
            gAssert(Me.m_eiidLeft.p_bIsOccupied, "")
            LeftChildrenSize = Me.p_eiidLeft.p_e.CreateChildrenCounts()
         End If

         If Not Me.m_eiidRight.p_bEmpty Then
            gAssert(Me.m_eiidRight.p_bIsOccupied, "")
            RightChildrenSize = Me.p_eiidRight.p_e.CreateChildrenCounts()
         End If

         Me.p_iNumInListSegment = LeftChildrenSize + RightChildrenSize + 1

         Return Me.p_iNumInListSegment
      End Function

      ''' <summary>
      ''' Recomputes the list segment size from the vertex counts of the sides rather than the number of apparant children.
      ''' </summary>
      ''' <param name="s">The session that has an open file</param>
      ''' <param name="Sides">Which sides are we verifiying?</param>
      ''' <remarks>
      ''' Uses the vertex counts rather than the number of apparant children. This is
      ''' because the Sides might not be fully loaded in RAM. (For ver speed)
      ''' </remarks>
      Friend Sub VerifySides_AR_Ex(ByVal s As CSession, ByVal Sides As ESide, ByVal zeLeftBehind As Collection)
         ' Requested sides are verified and their sizes reloaded. The other side uses the size
         ' cached on its CEIID, which avoids loading it. Example: a verified left of 4 and a
         ' cached right of 2 give 7.
         Dim SideTotals As Integer = 0

         If ((Sides And ESide.Left) <> 0) Then
            SideTotals += CElement.VerifySide_AR_ex(Me.m_eiidLeft, s, zeLeftBehind)
         ElseIf IsEiidOccupied(m_eiidLeft) Then
            SideTotals += m_eiidLeft.p_iListSegmentSize
         End If

         If ((Sides And ESide.Right) <> 0) Then
            SideTotals += CElement.VerifySide_AR_ex(Me.m_eiidRight, s, zeLeftBehind)
         ElseIf IsEiidOccupied(m_eiidRight) Then
            SideTotals += m_eiidRight.p_iListSegmentSize
         End If

         ' Both side flags are cleared, whichever sides were passed in.
         Me.m_bSidesDirty = ESide.None

         Me.p_iNumInListSegment = SideTotals + 1

      End Sub

      Friend Enum ERedoLstSegSz
         BackToFanRoot
         LocalOnly

      End Enum

      Friend Sub RedoListSegmentSize(ByVal rlss As ERedoLstSegSz)
         ' Counts only the direct sides. BackToFanRoot repeats the recount up each back link so
         ' every ancestor reflects the change.
         Dim iLL, iRL As Integer
         Me.GetSideSizes(iLL, iRL)

         Me.p_iNumInListSegment = iLL + iRL + 1

         If rlss = ERedoLstSegSz.BackToFanRoot Then
            If Not Me.p_eiidBack.p_bEmpty Then
               Me.p_eiidBack.p_e.RedoListSegmentSize(ERedoLstSegSz.BackToFanRoot)
            End If
         End If

      End Sub

      Friend Sub SideEvent_SideDirty(ByVal eiidSide As CEIID)
         ' Sides are matched by object identity. A different CEIID instance for the same element
         ' matches neither side and is ignored.
         If eiidSide Is m_eiidLeft Then
            SideEvent_SideDirty(ESide.Left)
         ElseIf eiidSide Is m_eiidRight Then
            SideEvent_SideDirty(ESide.Right)
         End If
      End Sub

      Friend Sub InvalidateFields()
         Me.m_bFieldsDirty = True
         Me.SetHeaderAsDirty()
      End Sub

      Friend Sub SideEvent_SideDirty(ByVal Side As ESide)

         Me.m_bSidesDirty = Me.m_bSidesDirty Or Side
         Me.SetHeaderAsDirty()
      End Sub

      Public Property p_eiidOrderDown() As CEIID
         Get
            Return m_eiidOrderDown
         End Get
         Set(ByVal Value As CEIID)
            m_eiidOrderDown = Value
            Me.SetHeaderAsDirty()
         End Set
      End Property

      Friend Property p_eiidBack() As CEIID
         Get
            Return m_eiidBack
         End Get
         Set(ByVal Value As CEIID)
            m_eiidBack = Value
            Me.SetHeaderAsDirty()
         End Set
      End Property

      Friend Property p_eiidLeft() As CEIID
         Get
            Return m_eiidLeft
         End Get
         Set(ByVal Value As CEIID)
            m_eiidLeft = Value
            Me.SetHeaderAsDirty()
         End Set
      End Property

      Friend Property p_eiidRight() As CEIID
         Get
            Return m_eiidRight
         End Get
         Set(ByVal Value As CEIID)
            m_eiidRight = Value
            Me.SetHeaderAsDirty()
         End Set
      End Property

      Public Property p_eiidOrderUp() As CEIID
         Get
            Return m_eiidOrderUp
         End Get
         Set(ByVal Value As CEIID)
            m_eiidOrderUp = Value
            Me.SetHeaderAsDirty()
         End Set
      End Property

      Friend Sub SetHeaderAsDirty()
         ' Dirtiness climbs the fan. A node with a parent reports through SideEvent_SideDirty,
         ' which calls back into this method. Only the fan root, whose back link is empty, tells
         ' its container field.
         Me.m_bHeaderDirty = True

         If m_eiidBack.p_bIsOccupied Then
            m_eiidBack.p_e.SideEvent_SideDirty(Me.p_Eiid)
         ElseIf m_eiidContainer.p_bIsOccupied And p_fContainer IsNot Nothing Then
            p_fContainer.ChildEvent_ChildDirty()

         End If
      End Sub

      Friend Sub HeaderIsollate()
         ' Finds a leaf of this list's fan that can be moved into the gap this element leaves. If
         ' this element is itself that leaf, nothing is moved.
         Dim eNewRoot As CElement = Me.p_fContainer.p_eiidRef.p_e.GetFurthestFromListFan()
         If eNewRoot Is Me Then
            eNewRoot = Nothing
         Else
            ' The leaf is cut out now because ReplaceInFanWith asserts that the incoming element
            ' has no sides and no back link.
            eNewRoot.CutFromEdgeOffFan()
         End If

         ' Get the field contiaining THIS element so as to remove it from the list 
         Dim fieldContainer As CField = Me.m_eiidContainer.p_e.p_field(Me.m_fidContainerProp)

         ' Update the element tha is tracking this version so it still knows the latest version, and so its flags remain valid
         gAssert(fieldContainer IsNot Nothing, _
           "Can not delete element because can not find its container property.")

         gAssert(fieldContainer.p_st = EStorageType.EiidCompRef, _
           "Can not delete element because its parent is not a composite reference.")

         gAssert(fieldContainer.p_bIsOpenOrOpening, _
           "Can not delete element because its parent field is not opened.")


         Me.SetHeaderAsDirty()

         ' An empty order-down link marks the head of the list, which is also the fan root held in
         ' the container field.
         If Me.p_eiidOrderDown.p_bEmpty Then
            ' This is the head of the list
            Dim eiidNewFirst As CEIID = Me.p_eiidOrderUp
            Me.p_eiidOrderUp = m_dbs.m_eiidEmpty
            ' The next element becomes the field's head before the fan links are rearranged.
            fieldContainer.p_eiidRef = eiidNewFirst

            If Not eiidNewFirst.p_bEmpty Then
               eiidNewFirst.p_e.p_eiidOrderDown = m_dbs.m_eiidEmpty
            End If

            ' The new head must end up at the root. If the detached leaf is not the new head, the
            ' leaf first takes the new head's fan position. The new head then takes this element's
            ' place at the root.
            If eNewRoot IsNot Nothing Then
               If eiidNewFirst.p_e IsNot eNewRoot Then
                  eiidNewFirst.p_e.ReplaceInFanWith(eNewRoot)
               End If
               Me.ReplaceInFanWith(eiidNewFirst.p_e)
            Else
               ' No leaf was detached, so this element was the only node in the fan.
               Me.CutFromEdgeOffFan()
            End If

         Else
            Dim eNewLast As CElement = Me.p_eiidOrderDown.p_e

            ' Middle or tail of the list: the neighbours are joined across this element.
            eNewLast.p_eiidOrderUp = Me.p_eiidOrderUp
            If Not Me.p_eiidOrderUp.p_bEmpty Then
               Me.p_eiidOrderUp.p_e.p_eiidOrderDown = eNewLast.p_Eiid
            End If

            ' The detached leaf takes this element's fan place. Without one, this element is the
            ' leaf and must have no sides.
            If eNewRoot IsNot Nothing Then
               Me.ReplaceInFanWith(eNewRoot)
            Else
               gAssert(Me.m_eiidLeft.p_bEmpty)
               gAssert(Me.m_eiidRight.p_bEmpty)
               Me.CutFromEdgeOffFan()
            End If

         End If


         ' Do not set the parent child relationship here.
         Me.m_eiidContainer = New CEIID(Nothing)
         ' With container, order links and container property cleared, the element no longer
         ' claims a place in any list. Its segment count returns to a single node.
         Me.p_eiidOrderUp = New CEIID(Nothing)
         Me.m_eiidOrderDown = New CEIID(Nothing)
         Me.m_fidContainerProp = -1
         Me.p_iNumInListSegment = 1

         ' Integrity error caused by the fact that this element was not on
         ' RefImg as the child fo the List 
         fieldContainer.RemakeEiidList()


      End Sub

      Friend Sub ReplaceSideWith(ByVal eiidSide As CEIID, ByVal eiidReplacement As CEIID)
         If Me.m_eiidLeft Is eiidSide Then
            Me.p_eiidLeft = eiidReplacement

         ElseIf Me.p_eiidRight Is eiidSide Then
            Me.p_eiidRight = eiidReplacement
         Else
            modGeneral.gStop()
         End If

         If Not eiidReplacement.p_bEmpty Then
            gAssert(eiidReplacement.p_bIsOccupied)
            ' The side is stored before the replacement's back link is set. Setting the back link
            ' dirties the replacement's header, and SideEvent_SideDirty here matches it by
            ' reference only once it is this node's side. Recounting then climbs from the
            ' replacement through this node to the fan root.
            eiidReplacement.p_e.p_eiidBack = Me.m_eiid
            eiidReplacement.p_e.RedoListSegmentSize(ERedoLstSegSz.BackToFanRoot)
         Else
            Me.RedoListSegmentSize(ERedoLstSegSz.BackToFanRoot)
         End If
      End Sub


      Friend Sub ReplaceInFanWith(ByVal e As CElement)

         gAssert(e.p_eiidLeft.p_bEmpty)
         gAssert(e.p_eiidRight.p_bEmpty)
         gAssert(e.p_eiidBack.p_bEmpty)

         ' The old parent is read before the back link is cleared; it is repointed to e last.
         Dim eb As CElement = Me.m_eiidBack.p_e

         e.p_eiidLeft = p_eiidLeft
         If Not e.p_eiidLeft.p_bEmpty Then e.p_eiidLeft.p_e.p_eiidBack = e.p_Eiid
         e.p_eiidRight = p_eiidRight
         If Not e.p_eiidRight.p_bEmpty Then e.p_eiidRight.p_e.p_eiidBack = e.p_Eiid
         e.p_eiidBack = Me.p_eiidBack
         ' The count is copied, not recomputed, because e now holds exactly the subtree this node
         ' had.
         e.p_iNumInListSegment = Me.p_iNumInListSegment

         p_eiidLeft = New CEIID(Nothing)
         p_eiidRight = New CEIID(Nothing)
         p_eiidBack = New CEIID(Nothing)
         p_iNumInListSegment = 1


         If Not eb Is Nothing Then eb.ReplaceSideWith(m_eiid, e.p_Eiid)

      End Sub


      Friend Sub CutFromEdgeOffFan()
         ' Removes a leaf from the fan and redoes the counts up to the root. Only a node with no
         ' sides may be cut. A node with no parent just has its count reset to 1.
         gAssert(m_eiidRight.p_bEmpty)
         gAssert(m_eiidLeft.p_bEmpty)

         Dim eb As CElement = Me.m_eiidBack.p_e

         If eb IsNot Nothing Then
            gAssert(Not eb Is Nothing)
            eb.ReplaceSideWith(m_eiid, New CEIID(Nothing))
            Me.p_eiidBack = New CEIID(Nothing)
            If eb IsNot Nothing Then
               eb.RedoListSegmentSize(ERedoLstSegSz.BackToFanRoot)
            End If
         End If
         p_iNumInListSegment = 1

      End Sub

      Friend Sub SetFieldsAsDirty(ByVal fdt As CField.EFieldDirtyType)
         ' ChangeInSimpleField also notifies watchers; the child kinds only mark dirty. Every kind
         ' marks the fields dirty, raises the local update version and dirties the header.
         Select Case fdt
            Case CField.EFieldDirtyType.ChangeInSimpleField
               If Me.m_eiid.p_bIsOccupied Then
                  Me.m_eiid.p_e.Event_WatchableChange(EChageType.ElementFieldValuesChanged, m_dbs.GetNextChangeId)
               End If

            Case CField.EFieldDirtyType.ChangeInChildElement

            Case CField.EFieldDirtyType.ChangeInChildElementList

            Case Else
               modGeneral.gStop()
         End Select


         Me.m_bFieldsDirty = True
         Me.IncrementLocalUpdateVersion()

         Me.SetHeaderAsDirty()
      End Sub


      Friend Function GetFurthestFromListFan() As CElement
         ' Descends toward the larger side until a leaf is reached, with ties going right.
         ' Example: sizes 3 and 3 follow the right side; 4 and 2 follow the left.
         Dim iLL, iRL As Integer
         Me.GetSideSizes(iLL, iRL)

         If iLL + iRL > 0 Then
            If iLL > iRL Then
               Return Me.p_eiidLeft.p_e.GetFurthestFromListFan
            Else
               Return Me.p_eiidRight.p_e.GetFurthestFromListFan
            End If
         Else
            Return Me.m_eiid.p_e

         End If
      End Function


      Friend ReadOnly Property p_sSideDescription() As String
         Get
            Return Me.m_eiid.p_sDescription & " HD=" & Me.m_eiid.p_e.p_bHeaderDirty.ToString & " SD+" & Me.m_eiid.p_e.p_bSidesDirty.ToString & "SD =" & Me.m_iSideVersion_Left.ToString.Trim & "," & Me.m_iSideVersion_Right.ToString.Trim & " FD " & Me.m_iFieldsVersion.ToString.Trim
         End Get
      End Property

      Friend Sub PrintFan()
         g_Log.Log("FAN FAN FAN FAN FAN FAN " & p_sSideDescription)
         Me.PrintSides()
      End Sub


      Private Sub PrintSides()
         g_Log.IncIndent()

         If Not Me.m_eiidLeft.p_bEmpty Then
            gAssert(Me.m_eiidLeft.p_bIsOccupied)
            g_Log.Log("Left - " & Me.m_eiidLeft.p_e.p_sSideDescription)
            Me.m_eiidLeft.p_e.PrintSides()
         Else
            g_Log.Log("Left - Empty ")

         End If

         If Not Me.m_eiidRight.p_bEmpty Then
            gAssert(Me.m_eiidRight.p_bIsOccupied)
            g_Log.Log("Right - " & Me.m_eiidRight.p_e.p_sSideDescription)
            Me.m_eiidRight.p_e.PrintSides()
         Else
            g_Log.Log("Right - Empty ")

         End If

         g_Log.DecIndent()
      End Sub

      Friend Sub Event_FieldsReloaded()
         ' Fields just read from disk match storage, so the dirty flag is cleared while watchers
         ' are still told the values changed.
         If Me.m_eiid.p_bIsOccupied Then
            Me.m_eiid.p_e.Event_WatchableChange(EChageType.ElementFieldValuesChanged, m_dbs.GetNextChangeId)
         End If


         Me.m_bFieldsDirty = False
         Me.IncrementLocalUpdateVersion()

      End Sub

      Friend Function AssertListFanIntegrity(ByVal zList As Collection) As Integer
         ' Recursively checks that each side's back link points here and that each count equals
         ' left + right + 1. Returns the subtree size.
         Dim seLeft As Integer = 0
         Dim seRight As Integer = 0


         If Not zList Is Nothing Then
            ' Each visited element is removed from zList by key, leaving only the entries this fan
            ' did not reach. Collection.Remove throws if a key is absent, so zList must hold every
            ' node's key.
            zList.Remove(Me.m_eiid.p_sKey)
         End If

         If Not Me.m_eiidLeft.p_bEmpty Then
            gAssert(Me.m_eiidLeft.p_bIsOccupied)
            seLeft = Me.m_eiidLeft.p_e.p_iNumInListSegment
            gAssert(Me.m_eiidLeft.p_e.p_eiidBack Is Me.m_eiid, "I am not my childs parent.")
            gAssert(seLeft = Me.m_eiidLeft.p_e.AssertListFanIntegrity(zList))
         End If

         If Not Me.m_eiidRight.p_bEmpty Then
            gAssert(Me.m_eiidRight.p_bIsOccupied)
            seRight = Me.m_eiidRight.p_e.p_iNumInListSegment
            gAssert(Me.m_eiidRight.p_e.p_eiidBack Is Me.m_eiid, "I am not my childs parent.")
            gAssert(seRight = Me.m_eiidRight.p_e.AssertListFanIntegrity(zList))
         End If

         If Me.p_fContainer.p_eiidRef.p_e Is Me Then
            gAssert(Me.p_eiidBack.p_bEmpty, "Head of list is not fan root.")
         End If

         gAssert(seLeft + seRight + 1 = Me.p_iNumInListSegment, "List segment size out of sync.")
         Return seLeft + seRight + 1
      End Function

      Friend Sub AddElementToListFanAtClosestSpace(ByVal e As CElement)
         ' Adds e as a new leaf by descending into the smaller side, with ties going right, to
         ' keep the fan roughly balanced. Example: sizes 1 and 2 descend left. Only fan links
         ' change; the caller sets the order links.
         Dim iLeft, iRight As Integer
         GetSideSizes(iLeft, iRight)

         If iLeft < iRight Then
            If Not Me.m_eiidLeft.p_bEmpty Then
               gAssert(Me.m_eiidLeft.p_bIsOccupied)
               Me.m_eiidLeft.p_e.AddElementToListFanAtClosestSpace(e)
            Else
               Me.m_eiidLeft = e.p_Eiid
               ' Order matters here. The side must be stored before setting e's back link. That
               ' setter dirties e's header, which reports to this node through
               ' SideEvent_SideDirty, and that method only recognises e if it is already this
               ' node's side.
               e.p_eiidBack = Me.m_eiid
               Me.RedoListSegmentSize(ERedoLstSegSz.BackToFanRoot)
            End If
         Else
            If Not m_eiidRight.p_bEmpty Then
               gAssert(Me.m_eiidRight.p_bIsOccupied)
               Me.m_eiidRight.p_e.AddElementToListFanAtClosestSpace(e)
            Else
               m_eiidRight = e.p_Eiid
               ' Same ordering as the left branch: the right side is stored first so the dirty
               ' report from e's new back link is matched to the right side.
               e.p_eiidBack = Me.m_eiid
               Me.RedoListSegmentSize(ERedoLstSegSz.BackToFanRoot)
            End If
         End If
      End Sub


      Public Function p_bIsVallid() As Boolean
         If IsEiidEmptyOrNothing(m_eiid) Then Return False
         Return m_eiid.p_e Is Me
      End Function


      Public Property p_iLastVallidatingSessionNumber() As Integer
         Get
            Return m_iLastVallidatingSessionNumber
         End Get
         Set(ByVal Value As Integer)
            m_iLastVallidatingSessionNumber = Value
         End Set
      End Property

      Public Property p_bNotUniquelyNamed() As Boolean
         Get
            Return m_bNotUniquelyNamed
         End Get
         Set(ByVal Value As Boolean)
            m_bNotUniquelyNamed = Value
         End Set
      End Property

      Friend Function MakeSheetCheckState() As TestScript.CCheckState

         Dim cs As New TestScript.CCheckState(Me.p_Eiid.p_sDescription, Nothing)

         ' Make substates for each field of this element
         For Each field As KeyValuePair(Of Integer, CField) In Me.m_zFields
            cs.AddSubState(field.Value.MakeSheetCheckState, 0)
         Next

         Return cs

      End Function


      ' Note now that this function CAN resolve things by name.. it should not be able to
      ' Revert to the few special cases of peudoIids
      Friend Function GetCalculatedPropertyValue_try_ornot(ByVal idPropDef As Integer, ByVal ua As calc.CUpdateArgs, ByRef value As Object, ByRef sError As String) As ETryOpenResult
         ' Frozen calculations read their cache field; the others are resolved and cached per
         ' property id, keyed by idPropDef as a string. An unknown id returns OK with value
         ' unchanged.
         Dim toR As ETryOpenResult = ETryOpenResult.OK

         ' Attempt to find the propperty... if not a field, then treat it like calcpropdef
         ' For the moment we are going to only fully support propperty definions that already are stored in the datadictinary
         Dim cpd As CCalculationPropertyDef = Me.p_et.p_CalcPropDef(idPropDef)

         If cpd IsNot Nothing Then
            ' In the general case... the calculatd element fiels do not have to exist.
            ' Therefor they should be created on demand
            If Me.IsElementFlagValuesSet(EElementFlags.CalcsCommitted) And cpd.IsFieldDefFlagsSet(FFieldDefFlags.Freezable) Then
               Dim f As CField = Me.p_field(cpd.m_fdiCache)
               If f IsNot Nothing Then
                  toR = f.GetLoadedValue_try_ornot(value, ua)
               End If
            Else
               Dim t As CTerm = cpd.m_term
               If t IsNot Nothing Then

                  ' Created on first use, so elements that never compute a property hold no cache.
                  If Me.m_zCachedCalcPropValues Is Nothing Then
                     Me.m_zCachedCalcPropValues = New Collection
                  End If

                  Dim cpvc As CCachedCalcPropValue
                  If Me.m_zCachedCalcPropValues.Contains(idPropDef.ToString) Then
                     cpvc = CType(Me.m_zCachedCalcPropValues(idPropDef.ToString), CCachedCalcPropValue)
                  Else
                     cpvc = New CCachedCalcPropValue
                     Me.m_zCachedCalcPropValues.Add(cpvc, idPropDef.ToString)
                  End If

                  ' If this is called with no update cycle info.. the cached value is returned as is.
                  ' A value never worked out is worked out on first use, even in a pass that only
                  ' binds (a row added on connect), so the stored inputs are shown, not Nothing.
                  If ua IsNot Nothing AndAlso (ua.RequiresRecalc(cpvc.m_idCycle) Or cpvc.m_idCycle = 0) Then
                     toR = t.Resolve_try(Me.m_eiid, New CResAssist(Me.m_eiid), ua, sError, value)
                     If toR = ETryOpenResult.OK Then
                        cpvc.m_cache = value
                        cpvc.m_idCycle = ua.m_idCycle
                     End If
                  End If

                  ' Always returns the cached value. A failed resolve therefore yields the
                  ' previous cycle's value, or Nothing on first use, while toR reports the
                  ' failure. Without ua the cache is returned without refreshing.
                  value = cpvc.m_cache

               End If
            End If

         End If

         Return toR

      End Function


      Friend ReadOnly Property m_iUniqueId() As Integer
         Get
            Return Me.m_eiid.p_iUniqueID
         End Get
      End Property


      Friend Sub MarkAsNonGarbage(ByVal id As calc.CUpdateArgs, Optional ByVal AllDescendants As EAllDescendants = EAllDescendants.No)
         ' When a element is marked as non-garbish, the process is repeated for each decendand of that element
         m_eiid.MarkAsNonGarbage(id, AllDescendants)
      End Sub

      Friend ReadOnly Property p_bIsSafeFromGarbageCollection(ByVal id As Integer) As Boolean
         Get
            ' Safe only with exactly the current pass id; a mark left from an earlier pass does
            ' not count.
            Return Me.m_eiid.p_iGarbageCollectionCycleMark = id
         End Get
      End Property


      Friend Sub UnloadUnmarkedSubElements(ByVal idMark As Integer, ByVal iChangeId As Integer)
         ' Garbage pass. A list whose children all lack the current mark is unloaded whole.
         ' Otherwise the list stays open and only marked children are descended into, so their
         ' unmarked lists can be unloaded. An empty list is never closed.
         For Each field As KeyValuePair(Of Integer, CField) In Me.m_zFields
            Dim f As CField = field.Value

            If field.Value.p_st = EStorageType.EiidCompRef Then
               If field.Value.p_bIsOpenOrOpening Then
                  ' Detect if ALL children in this list quailify for closure
                  Dim bCloseList As Boolean = True

                  ' Helps close lists where element(s) are skatting about and can not be finnaly closed
                  ' In this case it is better to not close the list, but to close each element that is unused.

                  bCloseList = f.m_zeiidList.Count > 0
                  For Each eiid As CEIID In f.m_zeiidList
                     If eiid.p_bIsOccupied Then
                        If eiid.p_e.p_bIsSafeFromGarbageCollection(idMark) Then
                           bCloseList = False
                        End If
                     Else
                        gStop()
                     End If
                  Next


                  If bCloseList Then
                     g_Log.Log("ElLife", ell.Info, "Garbage collection - closing field of - " & field.Value.m_zeiidList.Count.ToString)
                     field.Value.Unload(EUnloadDepth.AllDescendants, iChangeId)
                  Else
                     ' We dont' know if any of the element(s) in the list can be closed,
                     ' so we just close down those individual elements that are not used
                     For Each eiid As CEIID In field.Value.m_zeiidList
                        gAssert(eiid.p_bIsOccupied)
                        If eiid.p_e.p_bIsSafeFromGarbageCollection(idMark) Then
                           eiid.p_e.UnloadUnmarkedSubElements(idMark, iChangeId)
                        End If
                     Next
                  End If
               End If
            End If
         Next

      End Sub


      Friend ReadOnly Property p_eContainer() As CElement
         Get
            If m_eiidContainer IsNot Nothing AndAlso Not m_eiidContainer.p_bEmpty Then
               Return m_eiidContainer.p_e
            End If
            Return Nothing
         End Get
      End Property

      Friend Function TestOnly_FindElementInTree(ByVal sKey As String) As CElement
         ' Case-insensitive key match, depth first through composite lists in list order; opens
         ' each list it visits.
         If Me.p_sKey.ToLower = sKey.ToLower Then
            Return Me
         End If

         For Each pair As KeyValuePair(Of Integer, CField) In Me.m_zFields
            Dim f As CField = pair.Value
            If f.p_st = EStorageType.EiidCompRef Then
               f.EnsureOpen_try(False)

               Dim eiid As CEIID = f.p_eiidRef
               Do While eiid.p_bIsOccupied
                  Dim e As CElement = eiid.p_e.TestOnly_FindElementInTree(sKey)
                  If e IsNot Nothing Then
                     Return e
                  End If
                  eiid = eiid.p_Next
               Loop
            End If
         Next

         Return Nothing


      End Function

      ''' <summary>
      ''' Walks the list from the field's head. Returns -1 when this element is not found, and 0
      ''' when the container is not loaded.
      ''' </summary>
      Friend ReadOnly Property p_iSiblingPos() As Integer
         Get
            gAssert(p_eiidContainer IsNot Nothing, "")
            If p_eiidContainer IsNot Nothing Then
               ' O if failure

               ' Search loop blows up if not a valid list
               If p_eiidContainer.p_bIsOccupied Then
                  Dim eiid As CEIID = p_fContainer.p_eiidRef
                  Dim i As Integer = 0
                  Do While eiid.p_bIsOccupied

                     If Not eiid Is m_eiid Then
                        eiid = eiid.p_Next
                        i += 1
                     Else
                        Return i
                     End If
                  Loop
                  Return -1
               Else
                  ' All elements of list that are not open are assumed to be at the head of
                  ' the list. their are none left and right of them
                  Return 0
               End If
            End If
         End Get
      End Property


      Friend Sub LoadLocalFieldsFromCollectionOfFieldImages(ByVal zFieldImgs As Collection, ByVal zRefImgs As Collection(Of CRefImg))

         ' A remote aggregate reference cannot be resolved yet, so the field is cleared and a
         ' CRefImg is queued for PostProcessImgRefs. Images for field ids the type lacks are
         ' ignored.
         For Each fieldImage As CFieldImg In zFieldImgs
            Dim field As CField = Me.p_field(fieldImage.m_fid)

            If field IsNot Nothing Then
               If fieldImage.m_ImgStength = EImgStength.Remote And field.p_st = EStorageType.EiidAgrRef Then
                  field.p_eiidRef = Me.m_dbs.m_eiidEmpty
                  If zRefImgs IsNot Nothing And fieldImage.m_Agr_uidType <> Nothing Then
                     zRefImgs.Add(New CRefImg(fieldImage, field))
                  End If
               Else
                  field.ReloadLocalFromImage(fieldImage)
               End If
            End If
         Next
      End Sub


      Friend ReadOnly Property p_fieldContainer() As CField
         Get
            If Not Me.m_eiidContainer.p_bEmpty Then
               Return Me.m_eiidContainer.p_e.p_field(Me.m_fidContainerProp)
            Else
               Return Nothing
            End If
         End Get
      End Property

      Public ReadOnly Property p_sPropertyKeyVal() As String
         Get
            If Me.p_et.p_bIsKeyed Then
               Return Me.p_fval_Key
            Else
               Return ""
            End If
         End Get

      End Property


      ''' <summary>
      ''' Writes the fields of an element to disk
      ''' </summary>
      ''' <param name="file"></param>
      ''' <remarks></remarks>
      Public Shared Sub WriteElementDataToDiskk_WithoutGlobalization_ex(ByVal db As CDataBase, ByVal file As CChangor_Seekable, ByVal ElementFlags As EElementFlags, ByVal zFields As Dictionary(Of Integer, CField), ByVal zdeDirty As Collection)
         ' Body layout: a length slot, each field in dictionary order, the element flags as an
         ' Integer, then the check value 12321 as a Short. ReadElementDataFromDisk_io reads the
         ' same sequence.
         Try

            g_Log.Log("Write", ell.Verbose, "Write Fields ")

            ' Start of the record, kept so the length can be patched in once the body size is
            ' known.
            Dim iLenPos As Long = file.Position

            ' Placeholder for the length, overwritten below. On read it is consumed as iReserved
            ' and not used.
            file.Write(0)

            ' Fields carry no ordering of their own here. Writer and reader both walk dictionaries
            ' filled in the order of the type's field definitions, so the two orders must stay the
            ' same or the body is read out of step.
            For Each field As KeyValuePair(Of Integer, CField) In zFields

               ' The first field that cannot be written ends the write as a disconnect; the
               ' remaining fields are not written.
               If Not field.Value.Att_WriteToDisk(file, zdeDirty) Then
                  Throw New CException_DbDisconnected
               End If
            Next

            file.Write_io(CInt(ElementFlags))

            ' Check value read back and asserted after the flags. A mismatch shows the reader and
            ' writer disagree on the field layout.
            file.Write_io(CShort(12321))

            ' Measured from the placeholder, so the length includes the length slot itself.
            ' Example: a placeholder at position 100 and a write position of 130 after the check
            ' value stores 30.
            Dim l As Integer = CInt(file.Position - iLenPos)

            ' Saved so writing resumes after this record once the length has been patched at the
            ' start.
            Dim iPos As Long = file.BaseStream.Position

            file.SeekTo_io(iLenPos)
            file.Write(l)
            file.SeekTo_io(iPos)

            g_Log.Log("Write", ell.Verbose, " ")

         Catch io As IO.IOException
            ' Any IO failure disconnects the database and surfaces as CException_DbDisconnected,
            ' the same exception raised for a failed field write.
            db.Disconnect("Disk access error.")
            Throw New CException_DbDisconnected
         End Try
      End Sub


      ' Handles the ersolution of global ids for deendant eiids 
      Public Sub Ex_gWriteFieldsToDiskk_WithGlobalization(ByVal db As CDataBase, ByVal zdeDirty As Collection)
         ' Eiids are globalized before any bytes are written, so the body holds global ids.
         For Each field As KeyValuePair(Of Integer, CField) In Me.m_zFields
            field.Value.GlobalizeAnyEiids_ex(zdeDirty)
         Next

         ' Asume that access to the file has already been aquired
         Dim wsi As IWritableSession = db.p_WriteableSessionIterface
         If wsi IsNot Nothing Then
            Dim file As CChangor_Seekable = wsi.GetElementRecChangor_ex(p_et, Me.p_Eiid.p_iRec, ERecBits.Body)
            CElement.WriteElementDataToDiskk_WithoutGlobalization_ex(db, file, m_ElementFlags, m_zFields, zdeDirty)
         Else
            modGeneral.gStop()
            Throw New CException_DbDisconnected
         End If

      End Sub


      Public Sub Init_AssumesDb()
         Me.m_eiid = m_dbs.m_eiidEmpty
      End Sub


      Friend Sub Event_WatchableChange(ByVal ChageType As EChageType, ByVal iChangeId As Integer)
         ' Dispatches at most once per change id and change type, then passes ChildChanged to the
         ' container with the same id. Example: two ElementFieldValuesChanged calls with id 7
         ' dispatch once. A following ElementUnloaded with id 7 dispatches again because that type
         ' bit is new. Any call with id 8 starts over with only its own type remembered.
         Dim bDispachEvent As Boolean = False

         ' Does not yet solve the problem of showing excessive numbers of data rows.
         If Me.m_iChangeId <> iChangeId Then
            Me.m_iChangeId = iChangeId
            Me.m_ChageType = ChageType
            bDispachEvent = True
         ElseIf ((ChageType Or Me.m_ChageType) <> Me.m_ChageType) Then
            ' not a new cycle, but new event types are being announced for the first time. dispach them.
            bDispachEvent = True
            Me.m_ChageType = Me.m_ChageType Or ChageType
         End If

         If bDispachEvent Then
            ' Only the type passed in this call is announced, not the accumulated set.
            DistributeChangeToWatchers(New CChangeEventDescription_Element(ChageType, Me.p_Eiid))

            ' The container receives the same change id, so a parent reached from several changed
            ' children dispatches ChildChanged once for that id. Propagation ends at an element
            ' without a container.
            If p_eContainer IsNot Nothing Then
               Me.IncrementLocalUpdateVersion()

               p_eContainer.Event_WatchableChange(EChageType.ChildChanged, iChangeId)

            End If

            Me.p_Eiid.OnWatchableChange(iChangeId)
         End If
      End Sub

      Friend ReadOnly Property p_sLocalInstKey() As String
         Get
            Return Me.p_Eiid.p_sLocalInstKey
         End Get
      End Property

      ''' <param name="iSiblingPos">A  value of &lt; 0 is interpreted as add to front of list</param>
      Friend Function CreateNewChildElement_AW_ex(ByVal placementmode As EPlacementMode, ByVal eiSource As CElementImg, ByVal fidTargetField As Integer, ByVal iSiblingPos As Integer, Optional ByVal zCreatedImgs As Collection(Of CCreatedImg) = Nothing, Optional ByVal zRefImgs As Collection(Of CRefImg) = Nothing) As CElement

         ' declare these as late as possible in order to aid in debuggin
         Dim eiid As CEIID
         ' Creates a child from an image, attaches it at iSiblingPos in fidTargetField, then
         ' creates the image's children. With TryToRecover, an image CEIID that is neither
         ' occupied nor local reuses its record when that record is free; otherwise a new local
         ' CEIID is made. Created pairs go to zCreatedImgs so PostProcessImgRefs can resolve
         ' references afterwards.
         Dim eiidRecovered As CEIID = Nothing

         ' Only look for EIID if in the events of somekind are to be attemped
         If eiSource.p_bHasEiid Then
            Dim eiidImageEiid As CEIID = eiSource.GetEiid(Me.m_dbs)

            If placementmode = EPlacementMode.TryToRecover And Not eiidImageEiid.p_bIsOccupied And Not eiidImageEiid.p_bIsLocalElementInstance Then
               ' Lets try to recover this record!
               eiidRecovered = eiidImageEiid
            End If
         End If

         If eiidRecovered IsNot Nothing Then

            ' Here we either recover the dead record or
            ' Note we can not just blow away unique info... there could be Eiid's 
            ' Which are global have yielded pointers to us that we just skatted into cases
            ' where we  holding a mere local name when these ponters were tring to rally behind us
            ' Just give it the new global name to follow...
            ' Having such a local name without a global name in some records is accaptetd.

            Select Case eiidRecovered.Ex_GetRecordStatus()
               Case CEIID.ERecordStatus.NoRecordBecauseElementIsLocal
                  gStop() ' This code not desigined for this case

                  eiid = eiidRecovered.p_et.MakeNewLocalEIID_Att

               Case CEIID.ERecordStatus.RecordIsVAllid 'This may help diagnose duplicate record error
                  gStop() ' This code not desigined for this case
                  eiid = eiidRecovered.p_et.MakeNewLocalEIID_Att

               Case CEIID.ERecordStatus.RecordIsOccupiedByAnotherUniqueID
                  eiid = eiidRecovered.p_et.MakeNewLocalEIID_Att

               Case CEIID.ERecordStatus.RecordIsFree
                  ' Remove the EIID from the list of deleted ids to be reassigned at commit time.
                  eiidRecovered.SetAsRecovered()
                  eiid = eiidRecovered


               Case Else
                  modGeneral.gStop()

            End Select

            ' Recorded only when the image has an element type id and a CEIID was obtained.
            If (zCreatedImgs IsNot Nothing And eiSource.m_uidElementType <> Nothing And eiid IsNot Nothing) Then
               zCreatedImgs.Add(New CCreatedImg(eiSource, eiid))
            End If

         Else
            ' In the other case.. a default value is not possible... return nothing then
            Dim et As CElementType = m_dbs.m_DataDictionary.GetElementType(eiSource.m_uidElementType)

            If et IsNot Nothing Then
               eiid = et.MakeNewLocalEIID_Att()

               If (zCreatedImgs IsNot Nothing And eiSource.m_uidElementType <> Nothing) Then
                  zCreatedImgs.Add(New CCreatedImg(eiSource, eiid))
               End If

            End If
         End If

         ' No CEIID could be obtained, because of an unknown element type or an unmatched record
         ' status; this is reported as a disconnect.
         If eiid Is Nothing Then
            Throw New CException_DbDisconnected
         End If

         Dim e As CElement = New CElement(True, eiid, m_dbs, "")
         ' Fields are loaded before the element joins the tree. Children are created only after
         ' attaching, so they are placed in order.
         e.LoadVersionsFromElementImg(eiSource)

         ' This function is the only case where the fields of the image are loaded before thet are attached 
         ' into the larger structe...
         e.LoadLocalFieldsFromCollectionOfFieldImages(eiSource.m_zFieldImgs, zRefImgs)

         ' ----------------------------------------------------------------------------- 
         ' This code must match the code in WriteInstanceChild
         ' I broke it out this way for some reason, might not be nessasary,
         ' but be aware of this fact.
         ' -----------------------------------------------------------------------------

         ' Note that -1 means unknown value
         Me.SetAgrCompProperty_AW(e, fidTargetField, iSiblingPos)

         ' We preform this step now to preserv the location of all the children.
         e.ApplyImageChildren_AW_ex(eiSource, placementmode, zCreatedImgs, zRefImgs)

         Return e
      End Function

      ''' <summary>
      ''' Backet by CreateNewChildElement_AW
      ''' </summary>
      ''' <param name="eiSource"></param>
      ''' <returns></returns>
      ''' <remarks>
      ''' The only situation where you have to worry about recreating the list
      ''' order is if the new opbject is not yet in its permanent position in
      ''' a list. So in this case we can just add it in order then preserve its
      ''' order if there is more to the change than that.
      ''' </remarks>
      Public Function ApplyImageChildren_AW_ex(ByVal eiSource As CElementImg, ByVal placementmode As EPlacementMode, ByVal zCreatedImgs As Collection(Of CCreatedImg), ByVal zRefImgs As Collection(Of CRefImg)) As EOpenResult

         ' I need a target property from the create. 
         For Each fieldImage As CFieldImg In eiSource.m_zFieldImgs

            If fieldImage.p_st = EStorageType.EiidCompRef Then

               ' If we have children load them...
               For Each eiImg As CElementImg In fieldImage.m_zChildren

                  ' -999 appends at the end of the list, so children keep the image's order.
                  Me.CreateNewChildElement_AW_ex(placementmode, eiImg, fieldImage.m_fid, -999, zCreatedImgs, zRefImgs)

               Next
            End If
         Next

         Return EOpenResult.OK

      End Function

      Public Shared Function GetCreatedImgFromList(ByVal zCreatedImgs As Collection(Of CCreatedImg), ByVal ri As CRefImg) As CCreatedImg
         ' Matches original record, unique id and original type id together. The first match wins;
         ' Nothing when none matches.
         For Each cri As CCreatedImg In zCreatedImgs
            If cri.m_iRecOrignal = ri.m_iRecOrignal And cri.m_iUinqueId = ri.m_iUinqueId And cri.m_uidOriginal = ri.m_uidOriginal Then
               Return cri
            End If
         Next

         Return Nothing
      End Function

      Public Shared Sub PostProcessImgRefs(ByVal zCreatedImgs As Collection(Of CCreatedImg), ByVal zRefImgs As Collection(Of CRefImg))
         ' A reference with no created match keeps the empty CEIID set when its field image was
         ' loaded.
         For Each ri As CRefImg In zRefImgs
            Dim cri As CCreatedImg = GetCreatedImgFromList(zCreatedImgs, ri)
            If cri IsNot Nothing Then
               ri.m_fRef.p_eiidRef = cri.m_eiid
            End If
         Next

      End Sub


      Public Function ApplyImageChildren_AW(ByVal eiSource As CElementImg, ByVal placementmode As EPlacementMode, ByVal zCreatedImgs As Collection(Of CCreatedImg), ByVal zRefImgs As Collection(Of CRefImg)) As EOpenResult
         Try
            Me.ApplyImageChildren_AW_ex(eiSource, placementmode, zCreatedImgs, zRefImgs)
            Return EOpenResult.OK
         Catch exc_dbd As CException_DbDisconnected
            Return EOpenResult.Disconnected
         End Try

      End Function


      Public Function CreateNewChildElement_AW(ByVal et As IXTETO.Element.CElementType, ByVal fidTargetProperty As Integer, ByVal iChildPos As Integer) As CElement
         Dim e As CElement = Nothing
         ' NoReadableSession becomes Exception_SessionClosed; any other failure returns Nothing.
         Select Case CreateNewChildElement_AW(et, fidTargetProperty, iChildPos, e)
            Case ETryOpenResult.NoReadableSession
               Throw New Exception_SessionClosed
            Case ETryOpenResult.OK
               Return e

            Case Else
               Return Nothing
         End Select
      End Function


      Public Function CreateNewChildElement_AW(ByVal et As IXTETO.Element.CElementType, ByVal fidTargetProperty As Integer, ByVal iChildPos As Integer, ByRef eRet As CElement) As ETryOpenResult
         Dim fTargetProperty As CField
         Dim sKey As String = ""

         fTargetProperty = Me.p_field(fidTargetProperty)

         If fTargetProperty IsNot Nothing Then
            If fTargetProperty.p_st = EStorageType.EiidAgrRef Then
               gStop()

            End If
            Return Me.CreateNewChildElement_AW(et, "", fTargetProperty.p_sName, iChildPos, eRet)
         Else
            Return ETryOpenResult.GeneralFailure
         End If
      End Function

      Public Function CreateNewChildElement_AW(ByVal et As IXTETO.Element.CElementType, ByVal sTargetProperty As String, ByVal iChildPos As Integer) As CElement
         Dim e As CElement = Nothing
         Select Case CreateNewChildElement_AW(et, "", sTargetProperty, iChildPos, e)
            Case ETryOpenResult.NoReadableSession
               Throw New Exception_SessionClosed
            Case ETryOpenResult.OK
               Return e

            Case Else
               Return Nothing
         End Select
      End Function

      Public Function CreateNewChildElement_AW(ByVal et As IXTETO.Element.CElementType, ByVal sKey As String, ByVal sTargetProperty As String, ByVal iChildPos As Integer) As CElement
         Dim e As CElement = Nothing
         Select Case CreateNewChildElement_AW(et, sKey, Me.GetFieldGIDFromFieldName(sTargetProperty), iChildPos, e)
            Case ETryOpenResult.NoReadableSession
               Throw New Exception_SessionClosed
            Case ETryOpenResult.OK
               Return e

            Case Else
               Return Nothing
         End Select
      End Function

      Public Function CreateNewChildElement_AW(ByVal et As IXTETO.Element.CElementType, ByVal sKey As String, ByVal sTargetProperty As String, ByVal iChildPos As Integer, ByRef eRet As CElement) As ETryOpenResult
         Return Me.CreateNewChildElement_AW(et, sKey, Me.GetFieldGIDFromFieldName(sTargetProperty), iChildPos, eRet)
      End Function

      Public Function CreateNewChildElement_AW(ByVal et As IXTETO.Element.CElementType, ByVal sKey As String, ByVal fidTargetProperty As Integer, ByVal iChildPos As Integer, ByRef eRet As CElement) As ETryOpenResult
         ' This sub assumes exclusive access to the file

         Dim toR As ETryOpenResult = ETryOpenResult.OK
         ' AllwaysCopy never takes the recovery path, so a fresh local CEIID is always made.
         eRet = Me.CreateNewChildElement_AW_ex(EPlacementMode.AllwaysCopy, New CElementImg(et), fidTargetProperty, iChildPos, Nothing, Nothing)

         If eRet Is Nothing Then
            toR = ETryOpenResult.GeneralFailure
         End If

         If et.p_bIsKeyed Then
            eRet.p_sKey = sKey
         End If

         Return toR
      End Function


      ''' <summary>
      ''' A simple structure dump to the debug window of this object and all its children
      ''' </summary>
      ''' <remarks></remarks>
      Public Sub LogStructure(ByVal ll As ell, Optional ByVal bSeparator As Boolean = True)

         If bSeparator Then
            g_Log.Log("Logging Structure ----------------------------------------")
         End If

         g_Log.Log("eiid = " & p_Eiid.p_sDescription & " Key = " & p_sKey)

         If ll >= ell.Debug Then
            g_Log.Log(" SV-" & Me.m_iSideVersion_Left.ToString.Trim & "," & Me.m_iSideVersion_Right.ToString.Trim)
            g_Log.Log(" FV-" & Me.m_iFieldsVersion.ToString.Trim)
            g_Log.Log(" eC=" & Me.p_eiidContainer.p_sDescription)
            g_Log.Log(" ContFld=" & Me.m_fidContainerProp.ToString)

         End If
         g_Log.Log("")


         g_Log.IncIndent()
         For Each field As KeyValuePair(Of Integer, CField) In Me.m_zFields
            If field.Value.p_st <> EStorageType.EiidCompRef Then
               If ll >= ell.Debug Then
                  g_Log.Log(field.Value.p_sDescription)
               End If
            Else
               g_Log.Log(field.Value.p_sDescription & " cvc = " & field.Value.m_iCompVerCounter.ToString.Trim)
               g_Log.IncIndent()
               If field.Value.m_bOpen Then
                  Dim eiid As CEIID = field.Value.p_eiidRef
                  Do While Not eiid.p_bEmpty
                     eiid.p_e.LogStructure(ll, False)
                     eiid = eiid.p_Next
                  Loop
               Else
                  g_Log.Log("Closed")
               End If
               g_Log.DecIndent()
            End If
         Next

         g_Log.DecIndent()

      End Sub

      Friend Sub Isollate()
         Me.HeaderIsollate()
      End Sub

      Friend ReadOnly Property p_et() As CElementType
         Get
            Return Me.p_Eiid.p_et
         End Get
      End Property

      Friend ReadOnly Property p_sElementType() As String
         Get
            Return p_et.m_sName
         End Get
      End Property



      Public Function Try_EnsureParentListOpen() As ETryOpenResult
         ' Elements of the type named System, and elements without a container, report OK without
         ' opening anything.
         If m_eiid.p_et.m_sName <> "System" Then
            If Me.p_fContainer Is Nothing Then
               Return ETryOpenResult.OK
            Else
               Return Me.p_fContainer.EnsureOpen_try(False)
            End If
         Else
            Return ETryOpenResult.OK
         End If

      End Function

      ''' <summary>
      ''' Removes this element, synchronizestheir own reference,
      ''' assumes that the container is open.
      ''' </summary>
      ''' <remarks></remarks>
      Public Function Delete_AW() As EOpenResult
         ' Deletes children first, then unlinks this element from list and fan and predeletes its
         ' CEIID. An element already predeleted returns OK untouched. Watchers are unregistered on
         ' every result except Disconnected, including a failure while deleting children.
         Dim eor As EOpenResult = EOpenResult.OK

         If Not p_Eiid.p_bIsPreDeleted Then

            ' Every child list is opened fully so all descendants can be deleted.
            If Me.EnsureOpen_try(True) <> ETryOpenResult.OK Then
               m_dbs.DisconnectFromDiskError()
               eor = EOpenResult.Disconnected
            End If

            If eor = EOpenResult.OK Then
               ' Close all subelemnts of this element that might be reffereced else where

               For Each ft As KeyValuePair(Of Integer, CField) In Me.m_zFields
                  If ft.Value.p_st = EStorageType.EiidCompRef Then
                     eor = ft.Value.DeleteAllChildren_AR_Att
                     If eor <> EOpenResult.OK Then
                        Exit For
                     End If
                  End If
               Next

               If eor = EOpenResult.OK Then
                  gAssert(m_zeiidDeleteds Is Nothing)
                  Me.Isollate()
                  ' Warning: the following code may not be absolutely correct.
                  Me.m_eiid.PreDelete(m_dbs.GetNextChangeId)

               End If

               If eor <> EOpenResult.Disconnected Then
                  Me.UnRegisterAllWatchers()
               End If
            End If
         End If

         Return eor


      End Function


      Public Sub SetRecAsClean()
         Me.SetHeaderAsClean()

         For Each field As KeyValuePair(Of Integer, CField) In Me.m_zFields
            field.Value.SetFieldAsClean()
         Next

      End Sub


      Public Sub Ex_WriteToDisk(ByVal zdeDirty As Collection)
         ' Writes the header, the body, or both, depending on which is dirty. Requires a write
         ' session. The element must no longer be local, which is asserted.
         g_Log.IncIndent()

         Dim writableSession As CSession = m_dbs.p_WriteableSession
         Dim wsi As IWritableSession = m_dbs.p_WriteableSessionIterface

         g_Log.Log("Write", ell.Info, "WriteElement " & Me.p_Eiid.p_sDescription & ", to Side ")

         g_Log.IncIndent()

         ' HAVE to do this command BEFORE GLOBALIZATION as well as afterwards
         gAssert(Not Me.p_bIsLocal)

         If Me.p_bHeaderDirty Then
            WriteHeaderToFile_WithGlobalization_exx(wsi, Me.p_et, Me.p_Eiid.p_iRec, zdeDirty, Me.m_iUniqueId)
         End If

         If Me.p_bFieldsDirty Then
            Me.Ex_gWriteFieldsToDiskk_WithGlobalization(m_dbs, zdeDirty)
         End If

         g_Log.DecIndent()
         g_Log.DecIndent()

      End Sub

      Friend Function TryGetChildElement(ByVal sField As String, ByVal index As Integer, ByRef eRet As CElement) As ETryOpenResult
         Dim f As CField = Me.p_field(sField)

         If f Is Nothing Then
            Return ETryOpenResult.GeneralFailure
         Else
            Return f.TryGetChildElement(index, eRet)

         End If
      End Function

      Friend Function TryGetChildElement(ByVal sField As String, ByVal sKey As String, ByRef eRet As CElement) As ETryOpenResult
         Dim f As CField = Me.p_field(sField)

         If f Is Nothing Then
            Return ETryOpenResult.GeneralFailure
         Else
            Return f.TryGetChildElement(sKey, eRet)

         End If
      End Function

      ''' <summary>
      ''' Expects the field to be open
      ''' </summary>
      ''' <param name="sProperty"></param>
      ''' <param name="index"></param>
      ''' <value> </value>
      Public ReadOnly Property p_Child_Unsafe(ByVal sProperty As String, ByVal index As Integer) As CElement
         Get
            Dim e As CElement
            sProperty = sProperty.ToLower
            Dim f As CField = Me.GetProperty(sProperty)
            gAssert(f IsNot Nothing, "Can not get child from field because the field does not exist.")
            e = f.p_ChildElement_Unsafe(index)

            Return e
         End Get
      End Property


      Public Property p_sKey() As String
         Get
            ' Elements without the key field read as an empty string and ignore writes.
            Dim f As CField = Me.p_fKey
            If f IsNot Nothing Then
               gAssert(f.p_dt = calc.EDataType.Str)
               Return f.p_flstr
            Else
               Return ""
            End If
         End Get
         Set(ByVal sName As String)
            Dim f As CField = Me.p_fKey
            If f IsNot Nothing Then
               gAssert(f.p_dt = calc.EDataType.Str)
               f.p_flstr = sName
            End If
         End Set
      End Property

      ''' <summary>
      '''  Changes the contents of all the fields int he element to act
      '''  like it
      ''' </summary>
      Public Sub RedoAllFields(ByVal iChangeId As Integer, ByVal RecValues As CRecValues)
         ' Rebuilds m_zFields in the order of the type's field definitions, reusing existing field
         ' objects by id. New fields take RecValues when given, otherwise their default. Fields
         ' whose ids are no longer defined are dropped, and children of their open lists are
         ' unloaded while they still name that field as container.
         Dim f_ As CField

         Dim fdOld As Dictionary(Of Integer, CField) = Me.m_zFields
         Me.m_zFields = New Dictionary(Of Integer, CField)

         Dim fvs As CFieldValues = Nothing
         If RecValues IsNot Nothing Then
            fvs = RecValues.GetFieldValues(Me.m_eiid.p_iUniqueID)
         End If

         ' Recreate its fields completely
         For Each fdef As CFieldDef In Me.p_et.p_zFieldDefs
            f_ = Nothing
            ' The following code makes a caching field if the record values are present
            If fdOld.ContainsKey(fdef.m_fid) Then
               f_ = fdOld.Item(fdef.m_fid)
               ' Remove it from the garbage list. This has to be done this wax becouse it would be to
               ' expensive to relook up each field after iterateing in the next loop.
               fdOld.Remove(fdef.m_fid)
            Else
               ' Read it ftom the record cache
               ' This could be done more efficiently, but it starts a cold cache... that is 
               ' corectness at the expense of optimization
               f_ = New CField(fdef, Me)


               If fvs IsNot Nothing Then
                  ' Handle it from the cach 
                  Dim sv As CStorageValue = CType(fvs.m_zMyValues(fdef.m_fid.ToString), CStorageValue)
                  ' Not marked dirty, since the value comes from stored record values.
                  f_.SetStorageValue(sv.m_value, CField.ESetAsDirty.No)
               Else

                  f_.SetWithDefault()
               End If
            End If

            Me.m_zFields.Add(fdef.m_fid, f_)
         Next


         ' The field is about to be deleted so all data should be unliked.
         ' This simplys cleans up the turd eiids of deleted children.
         For Each field As KeyValuePair(Of Integer, CField) In fdOld
            ' fdOld now holds only fields the type no longer defines.
            f_ = field.Value

            If f_.p_st = EStorageType.EiidCompRef Then
               If f_.p_bIsOpenOrOpening Then
                  ' This is a garbage collection, so this step is not nessasary
                  ' But its handy to be reminded of this.
                  For Each eiid As CEIID In f_.m_zeiidList
                     If eiid.p_bIsOccupied Then
                        eiid.p_e.UnloadIfOrphanOf(f_, iChangeId)
                     End If
                  Next
               End If

            End If
         Next

      End Sub


      Private Sub UnloadIfOrphanOf(ByVal fSubject As CField, ByVal iChangeId As Integer)
         ' Unloads this element and, depth first, its open descendants, but only when its
         ' container is fSubject or it has none. An element that has moved to another field is
         ' kept together with its subtree.
         Dim fContainer As CField = p_fContainer

         If fContainer Is fSubject Or fContainer Is Nothing Then

            For Each field As KeyValuePair(Of Integer, CField) In Me.m_zFields
               If field.Value.p_st = EStorageType.EiidCompRef Then
                  If field.Value.p_bIsOpenOrOpening Then
                     ' This is a garbage collection, so this step is not nessasary
                     ' But its handy to be reminded of this.
                     For Each eiid As CEIID In field.Value.m_zeiidList
                        If eiid.p_bIsOccupied Then
                           eiid.p_e.UnloadIfOrphanOf(field.Value, iChangeId)
                        End If
                     Next
                  End If
               End If
            Next

            Me.m_eiid.Unload(EUnloadDepth.InstanceOnly, iChangeId)
         End If
      End Sub


      ' Debug only function 
      Friend ReadOnly Property p_sEiidKey() As String
         Get
            Return Me.m_eiid.p_sKey
         End Get
      End Property

      Friend ReadOnly Property p_eiidContainer() As CEIID
         Get
            Return m_eiidContainer
         End Get
      End Property

      Friend Sub SetContainer(ByVal fieldContainer As CField)
         ' Nothing clears the container link without dirtying the header. Setting a container
         ' records the owning element and field id, and dirties the header so the change is
         ' written.
         If fieldContainer Is Nothing Then
            Me.m_eiidContainer = Nothing
         Else
            Me.m_eiidContainer = fieldContainer.m_eiidParent
            Me.m_fidContainerProp = fieldContainer.m_pd.m_fid
            Me.SetHeaderAsDirty()
         End If
      End Sub

      Friend ReadOnly Property p_Eiid() As CEIID
         Get
            Return m_eiid
         End Get
      End Property

      Friend Sub AssertElementTreeIsClean()

      End Sub

      Friend Sub CleanElementTree()
         ' Forgetting the last change id means the next change event of any type is dispatched
         ' again.
         Me.m_iChangeId = -1

         If Me.p_bFieldsDirty Then
            For Each field As KeyValuePair(Of Integer, CField) In Me.m_zFields
               If field.Value.p_st = EStorageType.EiidCompRef Then
                  If field.Value.m_bOpen Then
                     For Each eiid As CEIID In field.Value.m_zeiidList
                        eiid.p_e.CleanElementTree()
                     Next
                  End If
               End If
            Next

         End If

         Me.SetHeaderAsClean()

      End Sub

      ''' <summary>
      ''' Checks if this element has a unique key. 
      ''' If the key is not unique it generates a unique key by appending the lowest
      ''' possible integer to the key as  '(#)'
      ''' </summary>
      ''' <remarks></remarks>
      Friend Sub EnsureKeyIsUnique_AssumeWrite()
         ' Does nothing outside a write session. An empty key, or one already used by another
         ' element in the container, is replaced by MakeNextQuickKey. An empty key uses the type
         ' name as its base.
         If p_et.p_bIsKeyed And m_dbs.p_WriteableSession IsNot Nothing Then
            Dim fieldContainer As CField = Me.p_fContainer
            gAssert(Not fieldContainer Is Nothing)

            If Not fieldContainer Is Nothing AndAlso _
               (fieldContainer.IsKeyInList(Me.p_sKey, Me) Or Me.p_sKey = "") Then

               Dim sKeyBase As String = Me.p_sKey
               If sKeyBase = "" Then
                  sKeyBase = p_et.p_sName
               End If

               Me.p_sKey = fieldContainer.MakeNextQuickKey(sKeyBase)
            End If
         End If
      End Sub


      Friend Sub Ex_CommitToDisk(ByVal zeRecordsWritten As Collection, ByVal zdeDirty As Collection)
         ' This is where the file level --globalization things are handled
         Dim bSucess As Boolean = True

         If p_Eiid.p_bIsLocalElementInstance Then
            bSucess = p_Eiid.Att_GlobalizeSelf(zdeDirty)
         End If

         If bSucess Then
            ' A clean side keeps its version, so readers skip reverifying it.
            If Me.p_bSidesDirty = ESide.None Then
            Else
               ' update the sides versions of every element changed or added.
               ' Renew the dirty saving integrity to the side sand versions!
               If (Me.p_bSidesDirty And ESide.Left) <> 0 Then
                  Me.m_iSideVersion_Left = ModularlyIncShort(Me.m_iSideVersion_Left)
               End If
               If (Me.p_bSidesDirty And ESide.Right) <> 0 Then
                  Me.m_iSideVersion_Right = ModularlyIncShort(Me.m_iSideVersion_Right)
               End If
               ' This edit marks globalization as succeful/failed... based on the success of the original
               bSucess = Me.Att_CommitSidesToDisk(zeRecordsWritten, zdeDirty)
            End If

            If bSucess Then
               ' Raising m_iFieldsVersion after committing children is what makes other readers
               ' reload the fields, since Verify_AR_Ex compares it with the stored header.
               If Me.p_bFieldsDirty Then

                  ' 8 Store the fields
                  For Each field As KeyValuePair(Of Integer, CField) In Me.m_zFields

                     ' 8.1 extract eiid list dirty records and write them before dumping the fields
                     field.Value.Ex_CommitChildrenToDisk(zeRecordsWritten, zdeDirty)
                  Next

                  ' 9 Update the fields dirty 
                  Me.m_iFieldsVersion += 1

               End If


               If Me.p_bIsRecordDirty Then
                  Me.Ex_WriteToDisk(zdeDirty)
                  ' Lists the elements whose records reached disk.
                  zeRecordsWritten.Add(Me)
               End If
            End If
         End If

         If Not bSucess Then
            Throw New CException_DbDisconnected
         End If
      End Sub

      Private Sub InstanciateEmptyFieldsFromType(ByVal et As CElementType, ByVal sKey As String)
         Me.m_zFields = CElement.gInstanciateEmptyFieldsFromType(Me, et.m_ElementTypeDef, sKey)
      End Sub

      Shared Function gInstanciateEmptyFieldsFromType(ByVal eParent As CElement, ByVal etd As CElementTypeDef, ByVal sKey As String) As Dictionary(Of Integer, CField)
         Dim zFields As Dictionary(Of Integer, CField) = New Dictionary(Of Integer, CField)
         Dim f As CField

         Dim ftft As CField


         For Each fdef As CFieldDef In etd.p_zFieldDefs

            If eParent IsNot Nothing Then
               f = New CField(fdef, eParent)
            Else
               f = New CField(etd.m_tmParent.m_dbs, fdef)
               f.SetWithDefault()
            End If

            If fdef.p_bIsKey And sKey <> "" Then
               f.p_flstr = sKey
            End If

            zFields.Add(fdef.m_fid, f)

            ftft = f


         Next

         Return zFields
      End Function


      Public Sub New(ByVal bIsDirty As Boolean, ByVal eiid As IXTETO.Element.CEIID, ByVal db As CDataBase, Optional ByVal sKey As String = "")
         MyClass.New(db)
         ' The key is lowered before use, so keys given here are stored in lower case.
         sKey = sKey.ToLower

         If bIsDirty Then
            Me.SetHeaderAsDirty()
            Me.SetFieldsAsDirty(CField.EFieldDirtyType.ChangeInSimpleField)
         End If


         Me.m_eiid = eiid
         eiid.SetLoadedElement(Me)

         InstanciateEmptyFieldsFromType(m_eiid.p_et, sKey)


      End Sub

      Public Function BuildSideTreeVersionArray(ByVal iLevel As Integer) As CSideRec
         ' Snapshots record, unique id and versions for this node and, for iLevel further levels,
         ' its loaded sides of the same element type. iLevel 0 gives one node; iLevel 2 covers up
         ' to 7.
         Dim er As New CSideRec(Me.m_eiid.p_iRec, Me.m_eiid.p_iUniqueID, Me.m_iSideVersion_Left, Me.m_iSideVersion_Right, Me.m_iFieldsVersion)

         If iLevel >= 1 Then

            If IsEiidOccupied(m_eiidLeft) AndAlso Me.m_eiidLeft.p_et Is p_et Then
               er.m_SideRec_Left = Me.m_eiidLeft.p_e.BuildSideTreeVersionArray(iLevel - 1)
            End If
            If IsEiidOccupied(m_eiidRight) AndAlso Me.m_eiidRight.p_et Is p_et Then
               er.m_SideRec_Right = Me.m_eiidRight.p_e.BuildSideTreeVersionArray(iLevel - 1)
            End If

         End If

         Return er

      End Function

      ''' <summary>
      ''' This constructor is specifically designed for receiving an mmeory extracted image
      ''' Shared to both the function that makes a new object from memory, as well as the one
      ''' That copys an existing object based on a image rec.
      ''' </summary>
      ''' <param name="db"></param>
      ''' <remarks>Does not assign an eiid</remarks>
      Public Sub New(ByVal db As CDataBase)
         '--- Initializes myself as a dirty database object ------------------------------

         Me.m_dbs = db

         ' m_eiid starts as the database's shared empty CEIID rather than Nothing.
         Me.Init_AssumesDb()

         modElement.IncElementCount()


      End Sub

      ''------------------------------------------------------------------------------------
      ''' <summary>
      ''' Creates a new element from a record in memory. Note that this function is not in charge
      ''' of deciding to cach the ellement assocated with this object. This is handled externally.
      ''' </summary>
      '''
      Public Function io_InitFromSession(ByVal eiid As CEIID, ByVal s As CSession, ByVal zeCompromized As Collection, ByVal CacheOlderSiblngs As ECacheOlderSiblngs) As EDiskLoadResult
         ' Assume Header Is Loaded

         Dim res As EDiskLoadResult = EDiskLoadResult.OK

         ' Loads in the info specified by the header
         gAssert(Not eiid.p_bEmpty, "Could not create new element because eiid was empty.")

         ' Loads a new element from its record. An empty record gives RecordIsDeleted. A record
         ' holding another unique id gives RecordOutOfDate. In both cases no fields are created.
         Me.m_eiid = eiid

         Dim iUid As Integer = -1
         Dim elh As New CElementHeader
         Select Case Me.p_et.DoReadElementRecHeader_io(eiid.p_iRec, 0, 0, elh, iUid, CacheOlderSiblngs)
            ' If it IS empty, we have a problem...  
            Case ERecType.Empty
               res = EDiskLoadResult.RecordIsDeleted
            Case Else
               ' A reused record slot is detected by comparing the stored unique id with the
               ' CEIID's.
               If iUid <> eiid.p_iUniqueID Then
                  res = EDiskLoadResult.RecordOutOfDate
               End If
         End Select

         If res = EDiskLoadResult.OK Then
            ' Let's use this to set various instance-specific variables
            ' Eiid Is assumed to be loaded into the EIID field
            Me.ApplyScratchHeader(elh, zeCompromized)


            ' Instanciate all the fields from the image in  file

            Me.InstanciateEmptyFieldsFromType(p_Eiid.p_et, "")

            ' Let's use this to set various instance-specific variables
            ' Element Must be loaded into the m_eiid.p_er field
            Me.GetFieldsFromFile_io(s, zeCompromized, EVerify.No, CacheOlderSiblngs)

            ' Header and body were just read from disk, so the header starts clean.
            Me.SetHeaderAsClean()
         End If
         Return res

      End Function


      Friend Property p_eFieldVal(ByVal sField As String) As Long
         Get
            Dim f As CField = Me.GetProperty(sField)
            gAssert(f.p_st = EStorageType.Int)

            gAssert(f IsNot Nothing, "Can not set field '" & sField & "' because it does not exist.")
            Return f.p_int64

         End Get
         Set(ByVal Value As Long)
            Dim f As CField = Me.GetFieldCheckedForChange(sField)
            gAssert(f.p_st = EStorageType.Int)

            f.p_int64 = Value
            Me.SetHeaderAsDirty()

         End Set
      End Property


      Friend Property p_eiidAgrFieldVal(ByVal sField As String) As CEIID
         Get
            Dim f As CField = Me.GetProperty(sField)
            gAssert(f.p_st = EStorageType.EiidAgrRef)

            gAssert(f IsNot Nothing, "Can not set field '" & sField & "' because it does not exist.")
            Return f.p_eiidRef

         End Get
         Set(ByVal Value As CEIID)
            Dim f As CField = Me.GetFieldCheckedForChange(sField)
            gAssert(f.p_st = EStorageType.EiidAgrRef)

            f.p_eiidRef = Value
            Me.SetHeaderAsDirty()

         End Set
      End Property

      Friend Property p_eiidCompFieldVal(ByVal sField As String) As CEIID
         Get
            Dim f As CField = Me.GetProperty(sField)
            gAssert(f.p_st = EStorageType.EiidCompRef, "")

            gAssert(f IsNot Nothing, "Can not set field '" & sField & "' because it does not exist.")
            Return f.p_eiidRef

         End Get
         Set(ByVal Value As CEIID)
            Dim f As CField = Me.GetFieldCheckedForChange(sField)
            gAssert(f.p_st = EStorageType.EiidCompRef)

            f.p_eiidRef = Value
            Me.SetHeaderAsDirty()

         End Set

      End Property


      Private Function GetFieldCheckedForChange(ByVal fidField As Integer) As CField
         Dim f As CField = Me.GetProperty(fidField)

         ' This code is just used to make sure that the line gets broken at an interesting line.

         Return f

      End Function

      Private Function GetFieldCheckedForChange(ByVal sField As String) As CField
         Dim f As CField = Me.GetProperty(sField)


         ' This code is just used to make sure that the line gets broken at an interesting line.

         Return f

      End Function

      Public Property p_fval_date(ByVal sField As String) As Date
         Get
            Dim f As CField = Me.GetProperty(sField)

            gAssert(f IsNot Nothing, _
             "Can not get field '" & sField & "' because it does not exist.")
            gAssert(f.p_dt = calc.EDataType.D8)
            gAssert(f.p_st = EStorageType.D8)

            Return f.p_date
         End Get
         Set(ByVal Value As Date)
            Dim f As CField = Me.GetProperty(sField)

            gAssert(f IsNot Nothing, _
             "Can not get field '" & sField & "' because it does not exist.")
            gAssert(f.p_dt = calc.EDataType.D8)
            gAssert(f.p_st = EStorageType.D8)

            f.p_date = Value
            Me.SetHeaderAsDirty()
         End Set
      End Property

      Public Property p_fval_enum_i(ByVal sField As String) As Integer
         Get
            Dim f As CField = Me.GetProperty(sField)

            gAssert(f IsNot Nothing, "Can not get field '" & sField & "' because it does not exist.")
            Return f.p_int32
         End Get
         Set(ByVal Value As Integer)
            Dim f As CField = Me.GetFieldCheckedForChange(sField)

            gAssert(f.m_pd.m_pt = PType.Enum, "Can not set field '" & sField & "' because it is not an enumeration type.")

            f.p_int32 = Value
            Me.SetHeaderAsDirty()
         End Set
      End Property

      Friend ReadOnly Property p_value(ByVal fid As Integer) As Object
         Get
            Dim f As CField = Me.p_field(fid)
            If f IsNot Nothing Then
               Return f.p_value
            Else
               Return Nothing
            End If
         End Get
      End Property

      Public Property p_fval_AgrRef(ByVal fid As Integer) As CEIID
         Get
            Dim f As CField = Me.GetProperty(fid)
            If f IsNot Nothing Then
               Return f.p_eiidRef
            Else
               Return Nothing
            End If

         End Get
         Set(ByVal Value As CEIID)
            Dim f As CField = Me.GetFieldCheckedForChange(fid)

            If f IsNot Nothing Then
               f.p_eiidRef = Value
               Me.SetHeaderAsDirty()
            End If
         End Set

      End Property

      Public Property p_fval_AgrRef(ByVal sField As String) As CEIID
         Get
            Dim f As CField = Me.GetProperty(sField)

            gAssert(f IsNot Nothing, "Can not get field '" & sField & "' because it does not exist.")
            Return f.p_eiidRef

         End Get
         Set(ByVal Value As CEIID)
            Dim f As CField = Me.GetFieldCheckedForChange(sField)

            gAssert(f IsNot Nothing, "Can not set field '" & sField & "' because it does not exist.")
            gAssert(f.m_pd.m_pt = PType.rdRelObjPtr, "Can not set field '" & sField & "' because it is not an aggregate type.")
            f.p_eiidRef = Value
            Me.SetHeaderAsDirty()

         End Set
      End Property

      Public Property p_fval_enum(ByVal sField As String) As String
         Get
            Dim f As CField = Me.GetProperty(sField)

            gAssert(Not f Is Nothing, "Can not get field '" & sField & "' because it does not exist.")
            Return f.p_ent.p_sEnum(f.p_int32)

         End Get
         Set(ByVal sValue As String)
            Dim f As CField = Me.GetFieldCheckedForChange(sField)

            gAssert(f.m_pd.m_pt = PType.Enum, "Can not set field '" & sField & "' because it is not an enumeration type.")
            gAssert(f.m_iCompVerCounter >= 0)

            f.p_int32 = f.p_ent.p_iVal(sValue)
            Me.SetHeaderAsDirty()

         End Set
      End Property


      Public Property p_fval_int64(ByVal sField As String) As Long
         Get
            Dim f As CField = Me.GetProperty(sField)
            If f IsNot Nothing Then
               Return f.p_int64
            Else
               gStop()
               Return 0
            End If
         End Get
         Set(ByVal value As Long)
            Dim f As CField = Me.GetFieldCheckedForChange(sField)

            gAssert(f.p_dt = calc.EDataType.Int, _
             "Can not set field '" & sField & "' because it is not an int type.")

            f.p_int64 = value

            Me.SetHeaderAsDirty()

         End Set
      End Property

      Public Property p_fval_int32(ByVal sField As String) As Integer
         Get
            ' Values outside Integer range read as 0 instead of throwing.
            Try
               Return CInt(p_fval_int64(sField))
            Catch ovfex As OverflowException
               Return 0
            End Try

         End Get
         Set(ByVal value As Integer)
            p_fval_int64(sField) = value
         End Set
      End Property


      Public Property p_fval_duration(ByVal sField As String) As Long
         Get
            Dim f As CField = Me.GetProperty(sField)

            gAssert(f IsNot Nothing, _
             "Can not get field '" & sField & "' because it does not exist.")

            gAssert(f.p_dt = calc.EDataType.Duration, _
             "Can not get field '" & sField & "' because it is not a duration type.")

            Return f.p_int64


         End Get
         Set(ByVal value As Long)
            Dim f As CField = Me.GetFieldCheckedForChange(sField)

            gAssert(f IsNot Nothing, _
             "Can not set field '" & sField & "' because it does not exist.")

            gAssert(f.p_dt = calc.EDataType.Duration, _
             "Can not get field '" & sField & "' because it is not a duration type.")

            f.p_int64 = value

            Me.SetHeaderAsDirty()

         End Set
      End Property

      Public Property p_fval_bool(ByVal sField As String) As Boolean
         Get
            Dim f As CField = Me.GetProperty(sField)

            ' For Agr calcualtions all propperties are non default (but trivial) values intialy
            ' extra code is inserted there to filter trivial code..
            If f IsNot Nothing AndAlso f.p_bool Then
               Return True
            Else
               Return False
            End If
         End Get
         Set(ByVal value As Boolean)
            Dim f As CField = Me.GetFieldCheckedForChange(sField)


            If f IsNot Nothing Then
               gAssert(f IsNot Nothing, _
                "Can not set field '" & sField & "' because it does not exist.")

               gAssert(f.p_dt = calc.EDataType.Bool, _
                "Can not set field '" & sField & "' because it is not a boolean type.")

               f.p_bool = value
               Me.SetHeaderAsDirty()
            End If

         End Set
      End Property

      Public Property p_fval_float(ByVal sField As String) As Double
         Get
            Dim f As CField = Me.GetProperty(sField)

            gAssert(f IsNot Nothing, _
             "Can not get field '" & sField & "' because it does not exist.")

            gAssert(f.p_dt = calc.EDataType.Float, _
             "Can not get field '" & sField & "' because it is not a float type.")

            Return f.p_float
         End Get
         Set(ByVal Value As Double)
            Dim f As CField = Me.GetFieldCheckedForChange(sField)

            gAssert(f.p_dt = calc.EDataType.Float, _
             "Can not set field '" & sField & "' because it is not a float type.")

            f.p_float = Value
            Me.SetHeaderAsDirty()

         End Set
      End Property

      Public ReadOnly Property p_fKey() As CField
         Get
            Return Me.p_field(k_fidKey)
         End Get
      End Property

      Public Property p_fval_Key() As String
         Get
            Dim f As CField = Me.p_fKey

            gAssert(f IsNot Nothing, "Can not get key field because it does not exist.")

            If f IsNot Nothing Then
               Return f.p_flstr
            Else
               Return ""
            End If
         End Get
         Set(ByVal Value As String)
            ' Direct key writes are limited to the field's fixed length, which is asserted.
            Dim f As CField = Me.GetFieldCheckedForChange(k_fidKey)

            If f IsNot Nothing Then

               gAssert(f.m_pd.m_pt = PType.Str4000, _
                "Can not set key field because it is not a string type.")
               gAssert(Len(Value) <= f.m_pd.m_iFixedDataLen, _
                "Can not set key field because string is too long.")

               f.p_flstr = Value
               Me.SetHeaderAsDirty()
            End If


         End Set
      End Property

      Public Property p_fval_str(ByVal sField As String) As String
         Get
            Dim f As CField = Me.GetProperty(sField)


            gAssert(f IsNot Nothing, _
             "Can not get field '" & sField & "' because it does not exist.")

            If f IsNot Nothing Then
               Return f.p_flstr
            Else
               Return ""
            End If

         End Get
         Set(ByVal sValue As String)
            Dim f As CField = Me.GetFieldCheckedForChange(sField)

            If f IsNot Nothing Then
               gAssert(f.m_pd.m_pt = PType.Str4000, _
                "Can not set field '" & sField & "' because it is not a string type.")
               gAssert(Len(sValue) <= f.m_pd.m_iFixedDataLen, _
                "Can not set field '" & sField & "' because string is too long.")

               f.p_flstr = sValue
               Me.SetHeaderAsDirty()
            End If

         End Set

      End Property


      Public Sub Event_Unloading(ByVal iChangeId As Integer)
         Event_WatchableChange(EChageType.ElementUnloaded, iChangeId)
      End Sub

      Public Enum ECheckDepth
         ForceOpen
         AsFound
      End Enum

      Public Enum EForceSidesVerify
         Yes
         No
      End Enum

      ''' <summary>
      ''' For each open composite list, asserts fan integrity, that the head has no order-down link,
      ''' that each child points back to this element and field, and that each next element's
      ''' order-down is the current one. ForceOpen opens closed lists first; AsFound skips them.
      ''' </summary>
      Friend Sub CheckIntegrityOfTree_Unsafe(Optional ByVal cd As IXTETO.Element.CElement.ECheckDepth = ECheckDepth.AsFound)
         For Each field As KeyValuePair(Of Integer, CField) In Me.m_zFields
            If field.Value.p_st = EStorageType.EiidCompRef Then
               If cd = CElement.ECheckDepth.ForceOpen Then
                  field.Value.EnsureOpen_Unsafe(False)
               End If

               If field.Value.p_bIsOpenOrOpening Then
                  field.Value.AssertListFanIntegrity()
                  Dim eiid As CEIID = field.Value.p_eiidRef
                  If Not eiid.p_bEmpty Then
                     gAssert(eiid.p_e.p_eiidOrderDown.p_bEmpty)
                  End If

                  Do While Not eiid.p_bEmpty

                     eiid.p_e.CheckIntegrityOfTree_Unsafe(cd)
                     Dim eiidNext As CEIID = eiid.p_Next


                     gAssert(eiid.p_e.p_eiidContainer Is Me.m_eiid)
                     gAssert(eiid.p_e.m_fidContainerProp = field.Value.m_pd.m_fid)

                     If Not eiidNext.p_bEmpty Then
                        gAssert(CObj(eiidNext.p_e.p_eiidOrderDown) Is CObj(eiid))
                     End If
                     eiid = eiidNext


                  Loop


               End If

            End If
         Next
      End Sub

      Public Shared Sub ReadElementDataFromDisk_io(ByVal EiidManager As IEiidManager, ByVal acc As CAccessor, ByRef ElementFlags As EElementFlags, ByVal zFields As Dictionary(Of Integer, CField), ByVal zeCompromized As Collection, Optional ByVal Verify As EVerify = EVerify.No)
         Dim iReserved As Integer = 0
         ' Consumes the length slot. Fields are read in sequence, so the stored length is not
         ' needed.
         acc.Read_io(iReserved)

         Dim s As Short
         Dim iElementFlags As Integer
         ' Must follow the same field order used when writing. See
         ' WriteElementDataToDiskk_WithoutGlobalization_ex.
         For Each pair As KeyValuePair(Of Integer, CField) In zFields
            pair.Value.ReadFromDisk_io(EiidManager, acc, zeCompromized, Verify)
         Next

         acc.Read_io(iElementFlags)
         ' Flags are cast back without checking; bits are kept as stored.
         ElementFlags = CType(iElementFlags, EElementFlags)

         acc.Read_io(s)
         ' Only asserted. The fields and flags already read stay in place either way.
         gAssert(s = 12321, "Unable to load element because data is corrupted.")

      End Sub


      Friend ReadOnly Property p_eProtectionStatus() As EPS
         Get
            If Me.p_bIsLocal Then
               Return EPS.UnderProtection
            Else
               Return EPS.None
            End If
         End Get
      End Property


      Public Sub UnloadChildren(ByVal UnloadDepth As EUnloadDepth, ByVal iChangeId As Integer)
         For Each pair As KeyValuePair(Of Integer, CField) In Me.m_zFields
            If pair.Value.p_st = EStorageType.EiidCompRef Then
               pair.Value.Unload(UnloadDepth, iChangeId)
            End If
         Next


      End Sub


      Private Sub MakeListOfDescendants(ByVal zEiid As Collection)

         Dim f As CField
         Dim zEiidsFinnaly As New Collection

         For Each pair As KeyValuePair(Of Integer, CField) In Me.m_zFields
            f = pair.Value
            If f.p_st = EStorageType.EiidCompRef Then
               If f.m_zeiidList IsNot Nothing Then
                  For Each eiid As CEIID In f.m_zeiidList
                     If eiid.p_bIsOccupied Then
                        eiid.p_e.MakeListOfDescendants(zEiid)
                     End If
                     If Not zEiid.Contains(eiid.p_sLocalInstKey) Then
                        ' This is nesseasary becouse some elements lists can be complix... i.e. making a formula uncomitable
                        ' causes this list to potentially incldue a node multiple times in a list
                        zEiid.Add(eiid, eiid.p_sLocalInstKey)
                     End If
                  Next
               End If

            End If
         Next

      End Sub

      Friend Function UnloadIfOrphaned_AR_ex(ByVal iChangeId As Integer) As Boolean
         ' Snapshots the children before this element may be unloaded. This element is unloaded if
         ' its open container no longer lists it, then each snapshot child is checked the same
         ' way. Returns whether this element was unloaded.
         Dim zEiidsFinnaly As New Collection

         For Each pair As KeyValuePair(Of Integer, CField) In Me.m_zFields
            Dim f As CField = pair.Value
            If f.p_st = EStorageType.EiidCompRef Then
               If f.p_bIsOpenOrOpening Then
                  For Each eiid As CEIID In f.m_zeiidList
                     If Not zEiidsFinnaly.Contains(eiid.p_sLocalInstKey) Then
                        ' This is nesseasary becouse some elements lists can be complix... i.e. making a formula uncomitable
                        ' causes this list to potentially incldue a node multiple times in a list
                        zEiidsFinnaly.Add(eiid, eiid.p_sLocalInstKey)
                     End If
                  Next
               End If
            End If
         Next

         ' Another Set of code is needed, think of the race cars in OLG.
         ' if a body gets calc detached it should be removed from the tree
         ' but we dont have to look for the parent becouse its siblings will
         ' Work just fine.


         ' This assures that the elements that really need to get Unloaded are filtered to 
         Me.p_Eiid.EnsureOccupiedStateIsVallid_Ex()

         Dim bUnloadThis As Boolean = False
         If Me.p_Eiid.p_bIsOccupied Then
            Dim f As CField = Me.p_fContainer

            If f IsNot Nothing Then
               If f.p_bIsOpenOrOpening Then
                  If Not f.p_bIsChild(Me.p_Eiid) Then
                     bUnloadThis = True
                  End If
               End If
            End If
         End If

         If bUnloadThis Then
            Me.p_Eiid.Unload(EUnloadDepth.InstanceOnly, iChangeId)
         End If

         ' Iterate through all the perri children 
         For Each eiid As CEIID In zEiidsFinnaly
            If eiid.p_bIsLoaded Then
               If eiid.p_bIsOccupied Then
                  eiid.p_e.UnloadIfOrphaned_AR_ex(iChangeId)
               Else
                  ' perform and undetected unload... element has probably already benn unloaded
                  ' but unknown to us yet.
                  eiid.EnsureOccupiedStateIsVallid_Ex()
                  eiid.Unload(EUnloadDepth.InstanceOnly, iChangeId)
               End If
            End If
         Next

         Return bUnloadThis

      End Function

      Public Sub GetFieldsFromFile_io(ByVal s As CSession, ByVal zeCompromized As Collection, ByVal Verify As EVerify, Optional ByVal CacheOlderSiblngs As ECacheOlderSiblngs = ECacheOlderSiblngs.No)

         ' A missing session is raised as IOException, which Verify_AR_Ex turns into a disconnect.
         If s IsNot Nothing Then ' my be null, if this this all we are doing... say doing this for a delete somehow mapping to a field with out a file
            Dim acc As CAccessor
            acc = s.GetElementRecAccessor_io(p_et, p_Eiid.p_iRec, ERecBits.Body, CacheOlderSiblngs)
            ReadElementDataFromDisk_io(m_dbs, acc, m_ElementFlags, m_zFields, zeCompromized, Verify)

         Else
            Throw New IO.IOException("Connection unavailable")
         End If

      End Sub

      Public Function GetProperty(ByVal fidProperty As Integer) As CField
         Return Me.p_field(fidProperty)
      End Function

      Public Function GetProperty(ByVal sProperty As String) As CField
         Return Me.p_field(sProperty)
      End Function


      Public Function SetAgrCompProperty_AW(ByVal eNew As CElement, ByVal fidParentProperty As Integer, ByVal ListPos As Integer) As EOpenResult
         Dim ret As ETryOpenResult = SetAgrCompProperty_try(eNew, fidParentProperty, ListPos)

         If ret = ETryOpenResult.OK Then
            Return EOpenResult.OK
         Else
            Return EOpenResult.GeneralFailure
         End If

      End Function


      ''' <summary>
      ''' Assume that all new elements are owned read only (which they are).
      ''' Read only until they are made part of the main tree. then this function make it dirty
      ''' and comitts the change by allowing it to be written to the file (Via UpdateDirtyElements)
      ''' </summary>
      ''' <param name="eNew"></param>
      ''' <param name="fidParentProperty"></param>
      ''' <param name="ListPos"></param>
      ''' <remarks></remarks>
      Private Function SetAgrCompProperty_try(ByVal eNew As CElement, ByVal fidParentProperty As Integer, ByVal ListPos As Integer) As ETryOpenResult
         ' Attaches eNew at ListPos: 0 or a negative other than -999 inserts at the front, while -999 or a position at or past
         ' the end appends. Other values insert after the element at ListPos - 1. Returns
         ' GeneralFailure for a missing field, a type that does not match the field's reference
         ' type, or a list that cannot be opened.
         Dim fTargetProperty As CField
         Dim toR As ETryOpenResult = ETryOpenResult.OK


         fTargetProperty = Me.p_field(fidParentProperty)

         If fTargetProperty Is Nothing Then
            Return ETryOpenResult.GeneralFailure
         End If

         ' do not prime a list unless it is cumpulsary

         If fTargetProperty.m_pd.m_uidRefElementType <> Nothing Then
            ' Should not need to mamage these kind of errors... intergrity is more imortant
            If eNew.p_et.m_uid <> fTargetProperty.m_pd.m_uidRefElementType Then
               gStop()
               toR = ETryOpenResult.GeneralFailure
            End If
         End If


         If toR = ETryOpenResult.OK Then
            toR = fTargetProperty.EnsureOpen_try(False)
         End If

         If toR = ETryOpenResult.OK Then

            ' Let all the sub-element know who they are
            eNew.SetContainer(fTargetProperty)

            gAssert(Not Me.m_dbs.p_WriteableSession Is Nothing)

            ' With a write session, keyed elements are queued so a unique key is assigned later,
            ' rather than renamed here.
            If eNew.p_et.p_bIsKeyed Then
               If Not Me.m_dbs.p_WriteableSession Is Nothing Then
                  Me.m_dbs.p_WriteableSessionIterface.AddToListOfEiidsRequiringUniueKey_AW(eNew.p_Eiid)
               Else
                  ' We are about to asign a unique key to this element it that temporary name is not yet uniqe
                  If fTargetProperty.IsKeyInList(eNew.p_sKey, Nothing) Or eNew.p_sKey = "" Then
                     Dim sKeyBase As String
                     sKeyBase = eNew.p_sKey
                     If sKeyBase = "" Then
                        sKeyBase = eNew.p_et.p_sName
                     End If

                     eNew.p_sKey = fTargetProperty.MakeNextQuickKey(sKeyBase)
                  End If
               End If
            End If

            ' Kick the new booger into the fan

            If fTargetProperty.p_eiidRef.p_bEmpty Then
               ' Nothing is at the front of this list, so make it the first itme
               fTargetProperty.p_eiidRef = eNew.p_Eiid

            ElseIf ListPos = 0 Or (ListPos < 0 And ListPos <> -999) Then
               ' We are adding at the front of the list
               ' Insert back into the list at the front
               Dim eOldRoot As CElement = fTargetProperty.p_eiidRef.p_e
               ' The old head must be first in order.
               gAssert(eOldRoot.p_eiidOrderDown.p_bEmpty)

               eOldRoot.p_eiidOrderDown = eNew.p_Eiid
               eNew.p_eiidOrderUp = eOldRoot.p_Eiid

               ' eNew takes the old head's root position in the fan, then the old head is re-added
               ' as a leaf, so the list head stays the fan root.
               Dim ef As CElement = fTargetProperty.p_eiidRef.p_e
               If ef IsNot Nothing Then
                  ' Must relike to head node
                  ef.ReplaceInFanWith(eNew)
                  ' Otherwise We have already set up eNew to automaticaly have a worthy replacement
                  eNew.AddElementToListFanAtClosestSpace(ef)
               Else
                  ' Assume that the new elment has no children
                  ' It just reresents a change in list order
                  eNew.RedoListSegmentSize(ERedoLstSegSz.BackToFanRoot)

               End If

               ' The field's head is switched only after order and fan links agree.
               fTargetProperty.p_eiidRef = eNew.p_Eiid

            ElseIf ListPos = -999 Or ListPos >= fTargetProperty.p_iNumChildren Then
               ' If this is the last child in the list

               ' Look for the last child. The plan is the add the new child at this point
               Dim eLast As CElement = fTargetProperty.p_LastChild
               ' Add eNew after the last child
               eLast.p_eiidOrderUp = eNew.p_Eiid
               ' Order links are set before the fan insert. Fan position does not follow list
               ' order.
               eNew.p_eiidOrderDown = eLast.p_Eiid
               fTargetProperty.p_eiidRef.p_e.AddElementToListFanAtClosestSpace(eNew)
            Else
               ' If is a run of the midl case
               ' Make plass by reworkath the orderup eiid for the element that preceds this node
               Dim eiid As CEIID = CType(fTargetProperty.m_zeiidList.Item(ListPos - 1), CEIID)

               ' First we collet all the eElements that are involved in this switch
               ' And make sure that this is infact a good place for them to go
               Dim e1 As CElement = eiid.p_e
               gAssert(Not e1 Is Nothing)
               Dim eiid2 As CEIID = e1.p_eiidOrderUp
               Dim e2 As CElement
               If Not eiid2.p_bEmpty Then
                  e2 = eiid2.p_e
                  gAssert(Not e2 Is Nothing)
               End If

               ' Now create a space between elements 1 and 2 and insert the new element
               ' accordingly
               eNew.p_eiidOrderDown = eiid
               eNew.p_eiidOrderUp = eiid2
               If e2 IsNot Nothing Then
                  e2.p_eiidOrderDown = eNew.p_Eiid
               End If

               e1.p_eiidOrderUp = eNew.p_Eiid


               fTargetProperty.p_eiidRef.p_e.AddElementToListFanAtClosestSpace(eNew)

            End If

            ' Checked after every kind of insert, before the flat list is remade.
            fTargetProperty.AssertListFanIntegrity()

            If g_Log.IsLevel("Read", ell.Verbose) Then
               fTargetProperty.p_eiidRef.p_e.PrintFan()
            End If

            fTargetProperty.RemakeEiidList()
            ' Dirtying the new element reports up the fan to the field so the insert gets written.
            eNew.SetHeaderAsDirty()

         End If

         Return toR

      End Function


      Public Shared Function SidesToString(ByVal Side As ESide) As String
         Dim s As String = ""

         Select Case Side
            Case ESide.None
               s = "None"
            Case ESide.Left
               s = "Left"
            Case ESide.Right
               s = "Right"
            Case ESide.Both
               s = "Both"
         End Select

         Return s
      End Function

      Friend Sub Verify_AR_Ex(ByVal s As CSession, ByVal ForceSidesVerify As EForceSidesVerify, ByVal zeCompromized As Collection)

         g_Log.IncIndent()
         Try
            ' Set first, so the session number is recorded even when verification fails.
            Me.p_iLastVallidatingSessionNumber = s.p_iSessionNumber

            gAssert(Not Me.p_bIsLocal, "should never be called upon to verify a local element.")

            g_Log.Log("Read", ell.Info, "Verify - " & Me.m_eiid.p_sDescription)
            g_Log.IncIndent()

            Dim elh As New CElementHeader 'This is not worth putting into the cache system
            Dim iUid As Integer = -1
            s.CacheSideTree_io(Me)

            ' Have to call the DoRead_RecHeader becouse we dont know the right cache to use
            Dim ert As ERecType = p_et.DoReadElementRecHeader_io(m_eiid.p_iRec, 0, 0, elh, iUid, ECacheOlderSiblngs.No)

            If iUid <> Me.m_iUniqueId Or ert = ERecType.Empty Then
               ' Mark it as uneeded AND currently unloaded
               g_Log.Log("Read", ell.Verbose, "Record has been reused by different unique ID.")
               gAssert(False)
               Me.m_eiid.MarkAsLoadedDeleted()
            Else
               ' Versions are compared here, before ApplyScratchHeader overwrites the local
               ' versions with the stored ones. Locally dirty sides are always reverified as well.
               Dim Sides As ESide = Me.p_bSidesDirty
               If ForceSidesVerify = EForceSidesVerify.Yes Then
                  Sides = ESide.Both
               Else
                  If elh.m_iSideVersion_Left <> Me.m_iSideVersion_Left Then
                     Sides = Sides Or ESide.Left
                  End If

                  If elh.m_iSideVersion_Right <> Me.m_iSideVersion_Right Then
                     Sides = Sides Or ESide.Right
                  End If
               End If

               ' We potentially only need to reload all the fields if any of this elements children
               ' have been closed. This can take place via UnloadGarbage
               Dim bVerifyAllFields As Boolean = (elh.m_iFieldsVersion <> Me.m_iFieldsVersion) Or Me.p_bFieldsDirty
               g_Log.Log("Read", ell.Verbose, "Sides=" & SidesToString(Sides) & " Fields=" & bVerifyAllFields.ToString)


               ' Sets the value of all teh versions on the element to those verified as compatible
               ' (our current versions)
               Me.ApplyScratchHeader(elh, zeCompromized)
               Me.Event_HeaderReloaded()

               ' With no side to reverify, only this node's count is redone from its direct sides,
               ' without climbing to the fan root.
               If Sides <> ESide.None Then
                  Me.VerifySides_AR_Ex(s, Sides, zeCompromized)
               Else
                  ' Premise: If the left and right side have not been compermised, but calculations in other
                  ' elements detemined that the list segment size has changed, then here the list size counter
                  ' is adjusted bsed on that info.
                  Me.RedoListSegmentSize(ERedoLstSegSz.LocalOnly)
               End If

               ' We potentially only need to reload all the fields if any of this elements children
               ' have been closed. This can take place via UnloadGarbage
               If bVerifyAllFields Then
                  ' Rereads in verify mode; afterwards only child lists reported out of date are
                  ' verified.
                  Me.GetFieldsFromFile_io(s, zeCompromized, EVerify.Yes, ECacheOlderSiblngs.No)

                  For Each fieldPair As KeyValuePair(Of Integer, CField) In Me.m_zFields
                     If fieldPair.Value.p_st = EStorageType.EiidCompRef Then
                        If fieldPair.Value.p_bChildrenOutOfDate Then
                           fieldPair.Value.VerifyChildren_AR_Ex(s, zeCompromized)
                        End If
                     End If
                  Next

                  ' Backet the event from the time before the eleemnt properites were loaded in.
                  Me.Event_FieldsReloaded()
               End If
            End If

            g_Log.DecIndent()
         Catch io As IO.IOException
            Me.m_dbs.DisconnectFromDiskError()
            Throw New CException_DbDisconnected
         End Try
         g_Log.DecIndent()


      End Sub


      Friend ReadOnly Property GetFieldGIDFromFieldName(ByVal sField As String) As Integer
         Get
            Return Me.p_et.GetFieldGIDFromFieldName(sField)
         End Get
      End Property

      Friend ReadOnly Property GetFieldNameFromFieldGID(ByVal fid As Integer) As String
         Get
            Return Me.p_et.GetFieldNameFromFieldGID(fid)
         End Get
      End Property

      Public Function EnsureFieldOpen_try(ByVal sTargetField As String, Optional ByVal bAll As Boolean = False) As ETryOpenResult
         Return EnsureFieldOpen_try(GetFieldGIDFromFieldName(sTargetField), bAll)
      End Function

      Public Function EnsureFieldOpen_try(ByVal fidTargetField As Integer, Optional ByVal bAll As Boolean = False) As ETryOpenResult
         gAssert(Me.p_Eiid.p_bIsOccupied)

         Dim f As CField = Me.p_field(fidTargetField)

         If f Is Nothing Then
            Return ETryOpenResult.GeneralFailure
         Else
            ' Non-list fields need no opening and always report OK.
            If f.p_st = EStorageType.EiidCompRef Then
               Return f.EnsureOpen_try(bAll)
            Else
               Return ETryOpenResult.OK
            End If
         End If
      End Function


      Friend ReadOnly Property p_bIsLocal() As Boolean
         Get
            Return m_eiid.p_bIsLocalElementInstance
         End Get
      End Property

      ' Interface used by calculation engine... returns interface to fields AND calc pseudo fields.
      Friend ReadOnly Property p_IField(ByVal fid As Integer) As IField
         Get
            ' Real fields come first. Two fixed ids map to the type's index and parent-list
            ' property definitions, and any other id is tried as a calculated property. Returns
            ' Nothing when none match. Each call creates a new pseudo field.
            Dim ret As IField = Me.p_field(fid)

            ' cannit oversriede member... but we can preopertie it
            If ret Is Nothing Then
               If fid = k_fid_ElementType_Index Then
                  ret = New CField_Pseudo(Me.p_et.m_propdefIndex, Me.p_Eiid)
               End If
            End If

            If ret Is Nothing Then
               If fid = k_fid_ElementType_ParentList Then
                  ret = New CField_Pseudo(Me.p_et.p_pdParentList, Me.p_Eiid)
               End If
            End If

            If ret Is Nothing Then
               Dim cpd As CCalculationPropertyDef = Me.p_et.p_CalcPropDef(fid)
               If cpd IsNot Nothing Then
                  ret = New CField_Pseudo(cpd, Me.p_Eiid)
               End If
            End If

            Return ret
         End Get
      End Property

      Friend ReadOnly Property p_field(ByVal fidField As Integer) As CField
         Get
            If m_zFields.ContainsKey(fidField) Then
               Return m_zFields.Item(fidField)
            Else
               Return Nothing
            End If
         End Get
      End Property

      Friend ReadOnly Property p_field(ByVal sField As String) As CField
         Get
            ' Names resolve through the type; an unknown name gives Nothing.
            Dim pd As CFieldDef = Me.p_et.p_FieldDef(sField)

            If pd Is Nothing Then
               Return Nothing
            Else
               Return Me.p_field(pd.m_fid)
            End If

         End Get
      End Property


      ''' <summary>
      ''' Forces the creation of fields if they dont already exist
      ''' Also makes sure that these fields are primed from disk according to bPrime
      ''' It would be a good optimization to have a this kind of call that does not
      ''' modify the structure of fields
      ''' </summary>
      ''' <param name="bAll"></param>
      ''' <remarks></remarks>
      Friend Function EnsureOpen_try(ByVal bAll As Boolean) As ETryOpenResult
         ' With bAll False nothing is opened and OK is returned. The element must be occupied,
         ' which is asserted. With bAll True every composite list is opened, stopping at the first
         ' failure.
         Dim toR As ETryOpenResult = ETryOpenResult.OK

         gAssert(Me.p_Eiid.p_bIsOccupied)

         If bAll Then
            For Each field As KeyValuePair(Of Integer, CField) In Me.m_zFields
               If field.Value.m_pd.p_st = EStorageType.EiidCompRef Then
                  toR = field.Value.EnsureOpen_try(bAll)

                  If toR <> ETryOpenResult.OK Then
                     Exit For
                  End If
               End If
            Next
         End If

         Return toR
      End Function


      Public Class CCachedCalcPropValue
         ''' <summary>
         ''' One cached calculated value and the update cycle it was computed in.
         ''' </summary>
         Friend m_idCycle As Integer = 0
         Friend m_cache As Object
      End Class


      Public Class CField_Pseudo
         Implements IField

         ''' <summary>
         ''' Field view over a property with no stored field. Values are read through the parent
         ''' CEIID when asked; SetValue only calls modGeneral.gStop and stores nothing.
         ''' </summary>
         Protected m_PropDef As calc.IPropDef
         Protected m_eiidParent As CEIID

         Public Overridable ReadOnly Property p_term() As CTerm Implements IField.p_term
            Get
               If Not modElement.IsEiidEmptyOrNothing(m_eiidParent) Then
                  Dim cpd As CCalculationPropertyDef = Me.m_eiidParent.p_et.p_CalcPropDef(Me.m_PropDef.p_id)
                  If cpd IsNot Nothing Then
                     Return cpd.m_term
                  End If
               Else
                  gStop()
               End If

               Return Nothing
            End Get
         End Property


         Public Function Getvalue_try(ByRef valRet As Object, ByVal ua As CUpdateArgs) As ETryOpenResult Implements IField.Getvalue_try
            Return m_eiidParent.GetObjPropertyValue_try_ornot(Me.m_PropDef.p_id, ua, valRet)
         End Function

         ' Handed both teh database to the owner element and the type of the propperty this
         ' Is intended to represent
         Public Sub New(ByVal PropDef As calc.IPropDef, ByVal eiidParent As CEIID)
            Me.m_PropDef = PropDef
            Me.m_eiidParent = eiidParent
         End Sub

         ' Returns truw if the object propery it is linked to is present in the database.
         Public Function p_bIsVallid() As Boolean Implements IField.p_bIsVallid
            ' And evaluates both operands, so m_PropDef must be set even when the parent is
            ' unoccupied.
            Return Me.m_eiidParent.p_bIsOccupied And Me.m_PropDef.p_bIsVallid
         End Function


         Public ReadOnly Property p_eiidParent() As CEIID Implements IField.p_eiidParent
            Get
               Return Me.m_eiidParent
            End Get
         End Property

         Public ReadOnly Property p_pdParent() As calc.IPropDef Implements IField.p_pdParent
            Get
               Return Me.m_PropDef
            End Get
         End Property


         Public Sub SetValue(ByVal value As Object) Implements IField.SetValue
            modGeneral.gStop()
         End Sub


      End Class

      Friend Enum eDeletionStatus
         Deleted
         Undeleted
      End Enum

      Public Enum ERecordStatus
         Empty
         OccupiedByDifferentUniqueID
         OccupiedBySameUniqueID
      End Enum

   End Class

End Namespace
