' Collects actions and applies them as one unit against a store. Actions are queued through the
' AddAction methods. Commit_AW_ex then resolves each action into its final actions, validates the
' list and performs it, and Undo_AW_ex and Redo_AW_ex replay the same list backwards or forwards.
' Each pass validates first and does nothing if any action objects. Each pass also shares one
' CManagementReview across its actions and ends by managing new fields and calling Review_AW on
' the dependent fields queued in m_zFolloupManagedFields.
Imports System.Collections.ObjectModel
Imports IXTETO.Element
Imports IXTETO.general

Namespace Store
Friend Class CTransaction
    Friend m_store As CStore
    Friend m_dbs As CDataBase
    Private m_zActions As New Collection
    Private m_iDataDictionaryVersion As Integer
    ''' <summary>
    ''' Dependent fields waiting for Review_AW, keyed by element unique id and field id (for example
    ''' "42.7") so that each field is queued once; redo and undo also run whatever commit queued
    ''' here.
    ''' </summary>
    Friend m_zFolloupManagedFields As New Collection


    Sub ClearHandlersToAvoidLeakage()
        Dim a As IAction
        For Each a In m_zActions
            a.ClearHandlersToAvoidLeakage()
        Next a
    End Sub

    Public Sub New(ByVal store As CStore)
        m_store = store
        m_dbs = store.m_dbs
        m_iDataDictionaryVersion = store.p_iDataDictionaryVersion

    End Sub
    ''' <summary>
    ''' Asks each action in order whether the operation is allowed and returns the first result that
    ''' is not OK; when all pass, a new CResult is returned.
    ''' </summary>
    Friend Function Validate_AR(ByVal tat As ETransactionActionType) As CResult
        Dim a As IAction

        For Each a In m_zActions
            Dim res As CResult
            res = a.Validate_AR(tat, m_store)
            If res.p_NRC <> eNRC.OK Then
                Return res
            End If
        Next a
        Return New CResult
    End Function


    ''' <summary>
    ''' Redo replays actions in their original order, and only when validation passes; the
    ''' validation result is returned either way.
    ''' </summary>
    Friend Function Redo_AW_ex() As CResult

        Dim a As IAction
        Dim res As CResult = Validate_AR(ETransactionActionType.ActionRedo)

        If res.p_NRC = eNRC.OK Then
            Dim mr As New CManagementReview
            For Each a In m_zActions
                a.ReDoAction_AW_ex(mr)
            Next a
            mr.MangageNewFields_Aw(m_store)
            FollowUpManagedFields_AW()
        End If
        Return res
    End Function

    Friend Function Undo_AW_ex() As CResult
        'Undos actions in reverse order and rolls back actions if one fails.

        Dim a As IAction
        Dim res As CResult = Validate_AR(ETransactionActionType.ActionUndo)

        If res.p_NRC = eNRC.OK Then

            ' Builds a reversed copy: each action is inserted before the key of the one added just
            ' before it, so actions A, B, C (keys 1, 2, 3) end up ordered C, B, A.
            Dim i As Integer = 0
            Dim zActionsReversed As New Collection
            For Each a In m_zActions
                If i = 0 Then
                    zActionsReversed.Add(a, (i + 1).ToString, , )
                Else
                    zActionsReversed.Add(a, (i + 1).ToString, i.ToString, )
                End If
                i += 1
            Next a

            Dim mr As New CManagementReview
            For Each a In zActionsReversed
                a.UndoAction_AW_ex(mr)
            Next a
            mr.MangageNewFields_Aw(m_store)
            FollowUpManagedFields_AW()

        End If

        Return res
    End Function
    Friend Function Commit_AW_ex() As CResult

        'Make sure all actions are properly resolved.
        Dim zActionsToBeCommited As Collection = m_zActions
        m_zActions = New Collection

        For Each a1 As IAction In zActionsToBeCommited
            Dim zPreAddingActions As Collection = a1.ResolveToAction_AR
            If zPreAddingActions IsNot Nothing Then
                For Each a2 As IAction In zPreAddingActions
                    m_zActions.Add(a2)
                Next a2
            End If
        Next a1


        ' Validation runs on the resolved list, and a failure returns before any action is
        ' performed.
        Dim res As CResult = Validate_AR(ETransactionActionType.AcitonDo)
        If res.p_NRC <> eNRC.OK Then Return res

        Dim mr As New CManagementReview
        For Each a As IAction In m_zActions
            a.DoAction_AW_ex(mr)
        Next a


        Dim e As CElement
        Dim f As CField
        ' For each valid altered field whose parent is still occupied, each managed dependency's
        ' field-id path is followed from the parent element to collect the dependent fields to
        ' queue.
        For Each f In mr.m_zAlteredStorageFields
            If f.p_bIsVallid AndAlso IsEiidOccupied(f.p_eiidParent) Then
                e = f.p_eiidParent.p_e
                Dim mgdep As CManagedDependency
                For Each mgdep In f.p_FieldDef.m_fielddesc.m_zMngdDependencies
                    Dim zDependantFields As Collection(Of CField) = New Collection(Of CField)
                    If GetDependantField_AR(e, mgdep.m_zFids, 0, zDependantFields) Then
                        For Each fDependant As CField In zDependantFields
                            If fDependant IsNot Nothing Then
                                Dim sKey As String = fDependant.p_eiidParent.p_iUniqueID.ToString + "." + fDependant.p_fid.ToString
                                If Not m_zFolloupManagedFields.Contains(sKey) Then
                                    m_zFolloupManagedFields.Add(New CManageAction(m_store, fDependant), sKey)
                                End If
                            Else
                                gStop()
                            End If
                        Next fDependant
                    End If
                Next mgdep
            End If
        Next f

        mr.MangageNewFields_Aw(m_store)
        FollowUpManagedFields_AW()

        Return New CResult

    End Function


    ''' <summary>
    ''' Walks a 1-based field-id path from eBase, with iAt as the 0-based step. At the last step the
    ''' field itself is added to zResult; earlier steps open the field and recurse into each element
    ''' it lists. For example, path (5, 9) adds field 9 of every element listed in field 5. A field
    ''' that fails to open adds nothing but still counts as success, and an empty path returns
    ''' False.
    ''' </summary>
    Function GetDependantField_AR(ByVal eBase As CElement, ByVal zFids As Collection, ByVal iAt As Integer, ByVal zResult As Collection(Of CField)) As Boolean

        If iAt = zFids.Count - 1 Then
            Dim f As CField = eBase.p_field(zFids(iAt + 1))
            zResult.Add(f)
        ElseIf iAt < zFids.Count Then
            Dim f As CField = eBase.p_field(zFids(iAt + 1))
            If f.EnsureOpen_try(False) = ETryOpenResult.OK Then
                Dim eiid As CEIID
                Dim bOk As Boolean
                For Each eiid In f.m_zeiidList
                    bOk = GetDependantField_AR(eiid.p_e, zFids, iAt + 1, zResult)
                    If bOk = False Then Return False
                Next eiid
            End If

        Else
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Calls Review_AW on each queued dependent field in insertion order and returns False at the
    ''' first one that returns False.
    ''' </summary>
    Function FollowUpManagedFields_AW() As Boolean
        Dim ma As CManageAction
        For Each ma In m_zFolloupManagedFields
            If ma.Review_AW = False Then Return False
        Next ma
    End Function

    ''' <summary>
    ''' A Nothing element is ignored rather than queued.
    ''' </summary>
    Friend Sub AddAction_Del(ByVal eDel As CElement)
        If eDel IsNot Nothing Then
            m_zActions.Add(New CActionElement_Delete(Me, eDel))
        End If
    End Sub
    Friend Sub AddAction_ChangeFields(ByVal eiidTarget As CEIID, ByVal fiDestination As CFieldImg)
        AddAction(New CActionChangeField(Me, eiidTarget, fiDestination))
    End Sub

    Friend Sub AddAction_New(ByVal eiidParent As CEIID, ByVal sParentField As String, ByVal eiNew As CElementImg, ByVal cp As eChildPos, Optional ByVal PostCreationHandler As Action_PostInitialElementCreation_PreSessionClosureHandler = Nothing)
        AddAction(New CActionElement_New(Me, eiNew, eiidParent, sParentField, cp, PostCreationHandler))
    End Sub

    Friend Sub AddAction_New(ByVal eiidParent As CEIID, ByVal sParentField As String, ByVal BackFields As CBackFields, ByVal cp As eChildPos, Optional ByVal PostCreationHandler As Action_PostInitialElementCreation_PreSessionClosureHandler = Nothing)
        AddAction(New CACtionElement_New_BackAdder(Me, BackFields, eiidParent, sParentField, cp, PostCreationHandler))
    End Sub

    Public Sub AddAction(ByVal a As IAction)
        m_zActions.Add(a)
    End Sub

End Class
End Namespace
