' Transaction actions that change stored elements, each following the IAction cycle of validate,
' resolve, then do, redo or undo. ResolveToAction_AR turns a request into the concrete actions
' that will run. The ref-list populator compares a term's result with a field's rows and produces
' delete and new-element actions. The sparse edit finds or creates the cell at an X/Y pair and
' produces a field change or a new element, while the new-element and field-change actions resolve
' to themselves. New elements are created through their parent element and then get deferred
' references fixed, enum and default values set, and the management review notified; field changes
' keep a snapshot of the old value so that undo can reload it.
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Storage
Imports IXTETO.UI_Sparse
Imports IXTETO.UI_General
Imports IXTETO.general.modGeneral
Imports IXTETO.Element
Imports IXTETO.UI_Nav
Imports IXTETO.UI_Vis
Imports IXTETO.UI_ControlForm
Imports CustomActions


Namespace Store
    ''' <summary>
    ''' Brings the rows of a reference-list field in line with the object set a term computes for a
    ''' context element. Its do, redo and undo call gStop and change nothing themselves; the work is
    ''' done by the delete and new-element actions that ResolveToAction_AR returns.
    ''' </summary>
    Friend Class CActionElement_PopulateRefList
        Implements IAction
        Private m_termPoplator As CTerm
        Private m_tParent As CTransaction
        Private m_eiidContext As CEIID
        Private m_fdTarget As CFieldDef

        ''' <summary>
        ''' All four arguments are stored unchecked, and Validate_AR rejects the action if any of
        ''' them is Nothing.
        ''' </summary>
        Public Sub New(ByVal tParent As CTransaction, ByVal eiidContext As CEIID, ByVal fdTarget As CFieldDef, ByVal termPopolator As CTerm)
            m_tParent = tParent
            m_termPoplator = termPopolator
            m_eiidContext = eiidContext
            m_fdTarget = fdTarget
        End Sub
        Public Sub ClearHandlersToAvoidLeakage() Implements IAction.ClearHandlersToAvoidLeakage

        End Sub
        Public Sub DoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.DoAction_AW_ex
            gStop()
        End Sub
        Public Sub ReDoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.ReDoAction_AW_ex
            gStop()
        End Sub
        Public Sub UndoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.UndoAction_AW_ex
            gStop()
        End Sub

        Public Function Validate_AR(ByVal tat As ETransactionActionType, ByVal store As CStore) As CResult Implements IAction.Validate_AR
            ' A missing piece yields a bare error result with no message, so the caller cannot
            ' tell which check failed.
            If (m_termPoplator Is Nothing) Or (m_eiidContext Is Nothing) Or (m_fdTarget Is Nothing) Or (m_tParent Is Nothing) Then Return New CResult(eNRC.Err)
            If Not m_fdTarget.p_bIsVallid() Then Return New CResult(eNRC.Err)

            If Not (IsEiidNotEmpty(m_eiidContext) And m_eiidContext.p_bIsvallid) Then Return New CResult(eNRC.Err)
            Dim res As String = ""
            ' The term must accept an object of the context element's type as input; the reason it
            ' writes to res is discarded.
            If Not m_termPoplator.IsOkToExecute(New CDataType(calc.EDataType.Obj, m_eiidContext.p_et.m_uid), res) Then
                Return New CResult(eNRC.Err)
            End If
            Return New CResult(eNRC.OK)
        End Function

        ''' <summary>
        ''' Returns Nothing on any load, open, resolve or type failure, and an empty collection when
        ''' the rows already match the term's result. Deletions come before additions in the
        ''' returned collection.
        ''' </summary>
        Public Function ResolveToAction_AR() As Collection Implements IAction.ResolveToAction_AR
            Dim eiidExisting As CEIID
            Dim eiNew As CElementImg
            Dim fiRac As CFieldImg
            Dim f As CField = Nothing
            Dim v As Object = Nothing
            Dim zo As ZObj
            Dim colRet As New Collection
            If IsEiidNotEmpty(m_eiidContext) Then
                If m_eiidContext.EnsureLoaded_try(ECacheOlderSiblngs.No, Nothing, Nothing) <> ETryOpenResult.OK Then Return Nothing
            End If
            f = m_eiidContext.p_e.p_field(m_fdTarget.p_id)
            If f Is Nothing Then Return Nothing
            If f.EnsureOpen_try(False) <> ETryOpenResult.OK Then Return Nothing

            If m_termPoplator Is Nothing Then Return Nothing
            Dim sRes As String = ""
            ' The term is resolved with calculation and recalculation turned on, and its value
            ' comes back through v.
            If m_termPoplator.Resolve_try(m_eiidContext, New calc.CResAssist(m_eiidContext), m_tParent.m_dbs.MakeAdvancedUpdateArgs(calc.EUpdateFlags.Calculate, EWithRecalculation.Yes), sRes, v) <> ETryOpenResult.OK Then
                Return Nothing
            End If
            If Not IsType(v, GetType(calc.ZObj)) Then Return Nothing
            zo = v
            ' The object set must refer to the same element type the target field refers to; a
            ' mismatch produces no actions at all.
            If zo.p_uidRefObj <> m_fdTarget.p_uidAparantRef Then Return Nothing

            'decide which elements to delete
            Dim colEiidsToDelete As New Collection
            ' Builds a map from the unique id of each row's referenced element to the row itself.
            ' Example: rows pointing at A and B, with a term result of B and C, give the map {A,
            ' B}; B is then removed from the map and C is added, so row A is deleted and a new row
            ' for C is created.
            For Each eiid As CEIID In f.m_zeiidList
                eiidExisting = eiid.p_e.p_fval_AgrRef(k_fidRef_Ref)
                If eiidExisting IsNot Nothing Then
                    ' If two rows reference the same element, only the first is entered, so the
                    ' later duplicate is neither matched nor deleted.
                    If Not colEiidsToDelete.Contains(eiidExisting.p_iUniqueID.ToString) Then
                        colEiidsToDelete.Add(eiid, eiidExisting.p_iUniqueID.ToString)
                    End If
                End If
            Next
            Dim colEiidNewAdditions As New Collection
            For Each eiid As CEIID In zo
                ' An element the term still yields keeps its existing row by being removed from
                ' the deletion map; anything not already present is queued once for addition.
                If colEiidsToDelete.Contains(eiid.p_iUniqueID.ToString) Then
                    colEiidsToDelete.Remove(eiid.p_iUniqueID.ToString)
                Else
                    If Not colEiidNewAdditions.Contains(eiid.p_iUniqueID.ToString) Then
                        colEiidNewAdditions.Add(eiid, eiid.p_iUniqueID.ToString)
                    End If
                End If
            Next

            For Each eiidDelete As CEIID In colEiidsToDelete
                ' The delete action is given the row element, not the element the row references.
                colRet.Add(New CActionElement_Delete(m_tParent, eiidDelete.p_e))
            Next

            For Each eiidToAdd As CEIID In colEiidNewAdditions
                ' Each new row is an image of the field's reference type whose k_fidRef_Ref field
                ' points at the wanted element. If the image has no such field, that addition is
                ' skipped without an error.
                eiNew = New CElementImg(m_fdTarget.p_etRefType)
                fiRac = eiNew.p_fimg(k_fidRef_Ref)
                If fiRac IsNot Nothing Then
                    fiRac.SetAgrRef(eiidToAdd)
                    ' The new row is placed in the context element's target field, found by name,
                    ' with child position -999.
                    colRet.Add(New CActionElement_New(m_tParent, eiNew, m_eiidContext, m_fdTarget.p_sName, -999))
                End If
            Next
            Return colRet
        End Function


    End Class
    ''' <summary>
    ''' Writes one value into a sparse grid stored as child rows of a field, where each row holds an
    ''' X reference, a Y reference and a cell value. Resolving produces either a change to an
    ''' existing cell or a new row; do, redo and undo call gStop.
    ''' </summary>
    Friend Class CActionElement_SparseEdit
        Implements IAction
        Private m_NewContent As CNewContent
        Private m_tParent As CTransaction
        Private m_eiidParent As CEIID
        Private m_fdParent As CFieldDef

        ''' <summary>
        ''' When fParent is Nothing the parent element and field def stay unset, and p_bIsVallid
        ''' then reports a problem.
        ''' </summary>
        Public Sub New(ByVal fParent As CField, ByVal tParent As CTransaction, ByVal NewContent As CNewContent)
            m_NewContent = NewContent
            m_tParent = tParent
            If fParent IsNot Nothing Then
                m_eiidParent = fParent.p_eiidParent
                m_fdParent = fParent.p_FieldDef
            End If

        End Sub
        Public Sub ClearHandlersToAvoidLeakage() Implements IAction.ClearHandlersToAvoidLeakage

        End Sub

        Public Sub DoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.DoAction_AW_ex
            gStop()
        End Sub
        Public Sub ReDoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.ReDoAction_AW_ex
            gStop()
        End Sub
        Public Sub UndoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.UndoAction_AW_ex
            gStop()
        End Sub

        ''' <summary>
        ''' Returns an empty string when the edit can proceed, otherwise a message for the user. It
        ''' is evaluated at resolve time, which is why Validate_AR does no checks of its own.
        ''' </summary>
        Public Function p_bIsVallid() As String

            If (m_eiidParent Is Nothing) Or (m_NewContent.m_sparse_eiidX Is Nothing) Or (m_NewContent.m_sparse_eiidY Is Nothing) Or (m_fdParent Is Nothing) Or (m_NewContent.m_sparcedesc_Edit Is Nothing) Then Return "Unkown Problem"
            If Not m_eiidParent.p_bIsvallid Then Return "The data structure has been changed."
            If Not m_fdParent.p_bIsVallid Then Return "The data structure has been changed."
            If m_NewContent.m_sparse_eiidX.p_bEmpty Or m_NewContent.m_sparse_eiidY.p_bEmpty Then Return "The data base may have been changed on another machine."

            Return ""
        End Function


        Public Function ResolveToAction_AR() As Collection Implements IAction.ResolveToAction_AR

            ' Any failure further down, including a value the cell field rejects, falls through to
            ' return Nothing.
            If p_bIsVallid() = "" Then
                With m_NewContent.m_sparcedesc_Edit
                    If m_eiidParent.EnsureLoaded_try(ECacheOlderSiblngs.No, Nothing, Nothing) = ETryOpenResult.OK Then
                        Dim fParent As CField = m_eiidParent.p_e.p_field(m_fdParent.m_fid)
                        If fParent IsNot Nothing Then
                            If fParent.EnsureOpen_try(False) = ETryOpenResult.OK Then

                                'find out if the cell exists
                                Dim eiidCell As CEIID = Nothing
                                ' The remembered existing cell is trusted only if it is occupied,
                                ' lives in this parent field and points at the same X and Y. Is
                                ' compares object identity, so the match needs the same CEIID
                                ' instances, not merely equal ones.
                                Dim eiidCellExisting As CEIID = m_NewContent.m_sparse_eiidExisting
                                If (eiidCellExisting IsNot Nothing) Then
                                    If eiidCellExisting.p_bIsOccupied Then
                                        If eiidCellExisting.p_e.p_fieldContainer Is fParent Then
                                            If eiidCellExisting.p_e.p_fval_AgrRef(.m_fidXref) Is m_NewContent.m_sparse_eiidX AndAlso eiidCellExisting.p_e.p_fval_AgrRef(.m_fidYref) Is m_NewContent.m_sparse_eiidY Then
                                                eiidCell = eiidCellExisting
                                            End If
                                        End If
                                    End If
                                End If


                                If eiidCell Is Nothing Then
                                    ' Fallback linear scan that takes the first child row whose X
                                    ' and Y references are identical to the requested pair.
                                    For Each eiidChild As CEIID In fParent.m_zeiidList
                                        If eiidChild.p_e.p_fval_AgrRef(.m_fidXref) Is m_NewContent.m_sparse_eiidX Then
                                            If eiidChild.p_e.p_fval_AgrRef(.m_fidYref) Is m_NewContent.m_sparse_eiidY Then
                                                eiidCell = eiidChild
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If

                                Dim etRefType As CElementType = fParent.p_FieldDef.p_etRefType
                                If etRefType IsNot Nothing Then
                                    If eiidCell IsNot Nothing Then
                                        Dim f As New CFieldImg(etRefType.p_FieldDef(.m_fidCell))
                                        ' Setting with high strictness returns False when the
                                        ' value does not fit the cell's field def, and no action
                                        ' is produced in that case.
                                        If f.SetWithObject(m_NewContent.m_sparse_value, CFieldImg.EStrictness.High) Then
                                            Dim colRet As New Collection
                                            colRet.Add(New CActionChangeField(m_tParent, eiidCell, f))
                                            Return colRet
                                        End If
                                    Else
                                        ' No row exists at this X/Y pair yet, so a complete row
                                        ' image is built with both references and the value. All
                                        ' three field images must exist before anything is set.
                                        Dim colRet As New Collection
                                        Dim eiImg As New CElementImg(etRefType)
                                        Dim fiX, fiy, fi As CFieldImg
                                        fiX = eiImg.p_fimg(.m_fidXref)
                                        fiy = eiImg.p_fimg(.m_fidYref)
                                        fi = eiImg.p_fimg(.m_fidCell)
                                        If (Not fiX Is Nothing) And (Not fiy Is Nothing) And (Not fi Is Nothing) Then
                                            fiX.SetAgrRef(m_NewContent.m_sparse_eiidX)
                                            fiy.SetAgrRef(m_NewContent.m_sparse_eiidY)
                                            If fi.SetWithObject(m_NewContent.m_sparse_value, CFieldImg.EStrictness.High) Then
                                                Dim actNew As CActionElement_New
                                                actNew = New CActionElement_New(m_tParent, eiImg, m_eiidParent, fParent.p_sName, -999)
                                                ' Only this newly created sparse row is flagged as
                                                ' managed; the change-field path sets no such flag.
                                                actNew.p_bManagedAction = True
                                                colRet.Add(actNew)
                                                Return colRet

                                            End If
                                        End If
                                    End If
                                End If


                            End If
                        End If
                    End If

                End With

            End If
            Return Nothing
        End Function

        Public Function Validate_AR(ByVal tat As ETransactionActionType, ByVal store As CStore) As CResult Implements IAction.Validate_AR
            Return New CResult(eNRC.OK)
        End Function
    End Class

    ''' <summary>
    ''' Creates one child element from a stored image under a parent element's field, and undoes or
    ''' redoes by taking it out or putting it back through the base class.
    ''' </summary>
    Friend Class CActionElement_New
        Inherits CActionElement
        Implements IAction
        Private m_eiNew As CElementImg
        Private m_iChildPos As Integer
        Private m_eiidSibling As CEIID

        ''' <summary>
        ''' An optional callback run once, after the first creation, with the new element's id.
        ''' </summary>
        Private m_PostCreationHandler As Action_PostInitialElementCreation_PreSessionClosureHandler


        ''' <summary>
        ''' Already concrete, so it resolves to itself.
        ''' </summary>
        Public Function ResolveToAction_AR() As Collection Implements IAction.ResolveToAction_AR
            Dim colRet As New Collection
            colRet.Add(Me)
            Return colRet

        End Function

        ''' <summary>
        ''' Drops the callback reference as well as the base handlers so the action does not keep
        ''' the callback's target alive.
        ''' </summary>
        Public Overrides Sub ClearHandlersToAvoidLeakage()
            MyBase.ClearHandlersToAvoidLeakage()
            m_PostCreationHandler = Nothing
        End Sub
        Public Overrides ReadOnly Property p_eiPutBack() As CElementImg
            Get
                Return m_eiNew
            End Get
        End Property

        ''' <summary>
        ''' Stores a new deep image built from the given one rather than the caller's object. A
        ''' Nothing argument leaves the current image unchanged.
        ''' </summary>
        Public Sub SetWithImage(ByVal eiNew As CElementImg)
            If eiNew IsNot Nothing Then
                m_eiNew = New CElementImg(eiNew, EImgDepth.Deep)
            End If
        End Sub

        ''' <summary>
        ''' eiidParent must not be Nothing, because the parent field's id is looked up by name
        ''' through the parent's element type. A name that does not resolve surfaces later, when
        ''' creation or validation uses the field id.
        ''' </summary>
        Friend Sub New(ByVal tParent As CTransaction, ByVal eiNew As CElementImg, ByVal eiidParent As CEIID, ByVal sParentField As String, ByVal iChildPos As Integer, Optional ByVal PostCreationHandler As Action_PostInitialElementCreation_PreSessionClosureHandler = Nothing)
            m_tParent = tParent
            m_eiidParent = eiidParent
            m_fidParentField = m_eiidParent.p_et.GetFieldGIDFromFieldName(sParentField)
            m_iChildPos = iChildPos

            SetWithImage(eiNew)
            m_PostCreationHandler = PostCreationHandler
        End Sub

        ''' <summary>
        ''' Returns the apparent reference type of the parent field, or Nothing when the parent is
        ''' missing or unoccupied or the field def is not found.
        ''' </summary>
        Public Function GetCreationType() As CElementType
            If m_eiidParent IsNot Nothing Then
                If m_eiidParent.p_bIsOccupied Then
                    Dim fd As CFieldDef = m_eiidParent.p_et.p_FieldDef(m_fidParentField)
                    If fd IsNot Nothing Then
                        Return fd.p_etAparantRefType
                    End If
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Fills the enum's initial database identifier and initial id only when they are still
        ''' unset, an empty string or 0, so calling it again never overwrites values already
        ''' recorded.
        ''' </summary>
        Public Shared Sub InitializeEnumElement(ByVal e As CElement)
            With e
                Dim fType As CField = .p_field(k_fidEnum_InitialDb)
                If fType IsNot Nothing Then
                    If fType.p_flstr = "" Then
                        fType.p_flstr = .p_et.p_db.p_sIdentifier
                    End If
                End If
                Dim fEnumValue As CField = .p_field(k_fidEnum_InitialId)
                If fEnumValue IsNot Nothing Then
                    If fEnumValue.p_int64 = 0 Then
                        fEnumValue.p_int64 = e.p_Eiid.p_iUniqueID
                    End If
                End If
            End With
        End Sub

        ''' <summary>
        ''' Creates the child through the parent element and returns Nothing on failure, leaving
        ''' eiidNew unchanged. iSiblingPosition is passed by value, so its assignment below does not
        ''' reach the caller.
        ''' </summary>
        Public Shared Function CreateNewElement_AW_ex( _
            ByVal eiNew As CElementImg, _
            ByVal eiidParent As CEIID, _
            ByVal fidParentField As Integer, _
            ByVal iChildPos As Integer, _
            ByVal ManagementReview As CManagementReview, _
            ByRef eiidNew As CEIID, _
            ByVal iSiblingPosition As Integer) _
        As CElement


            Dim eCreated As CElement
            Dim colCreated As New System.Collections.ObjectModel.Collection(Of CCreatedImg)
            Dim colRefDefferalls As New System.Collections.ObjectModel.Collection(Of CRefImg)
            ' TryToRecover placement is requested, and every image created along with any
            ' references that could not yet be resolved are collected for the next step.
            eCreated = eiidParent.p_e.CreateNewChildElement_AW_ex(EPlacementMode.TryToRecover, eiNew, fidParentField, iChildPos, colCreated, colRefDefferalls)
            If eCreated IsNot Nothing Then

                ' References are fixed up only after the whole image tree exists, so references
                ' between newly created elements can find their targets.
                CElement.PostProcessImgRefs(colCreated, colRefDefferalls)

                eiidNew = eCreated.p_Eiid
                iSiblingPosition = eCreated.p_iSiblingPos

                ' Enumeration element types get enum initialisation before general defaults are
                ' applied.
                If (eCreated.p_et.p_Flags And EObjDefFlags.Enumeration) <> 0 Then
                    eCreated.InitAsEnumVal()
                End If

                eCreated.InitAnyDefaultValues()

                ' The parent's field is reported as altered storage, and the new element is
                ' scanned for managed fields.
                If ManagementReview IsNot Nothing Then
                    If IsEiidOccupied(eiidParent) Then
                        Dim fPerentOrSib As CField = eiidParent.p_e.p_field(fidParentField)
                        If fPerentOrSib IsNot Nothing Then
                            ManagementReview.AddAlteredStorageField(fPerentOrSib)
                        End If
                    End If

                End If
                If ManagementReview IsNot Nothing Then ManagementReview.ScanNewElementForManagedFields(eCreated)
            End If
            Return eCreated
        End Function



        Public Function CreateNewElement_AW_ex(ByVal ManagementReview As CManagementReview) As CElement
            Dim eCreated As CElement = CreateNewElement_AW_ex(m_eiNew, m_eiidParent, m_fidParentField, m_iChildPos, ManagementReview, m_eiidSubject, m_iSiblingPosition)
            ' The shared overload cannot return the sibling position, so it is read back from the
            ' created element here; eiidNew arrives through m_eiidSubject.
            If eCreated IsNot Nothing Then m_iSiblingPosition = eCreated.p_iSiblingPos
            Return eCreated
        End Function

        ''' <summary>
        ''' Overridable so that derived actions can change the first creation; the private interface
        ''' method below forwards here.
        ''' </summary>
        Friend Overridable Sub DoAction_AW_ex(ByVal ManagementReview As CManagementReview)
            ' The post-creation handler is called after the creation attempt even when no element
            ' was returned.
            With CreateNewElement_AW_ex(ManagementReview)
                CallPostCreationHandler()
            End With
        End Sub
        Private Sub DoAction_AW_ex1(ByVal ManagementReview As CManagementReview) Implements IAction.DoAction_AW_ex
            Me.DoAction_AW_ex(ManagementReview)
        End Sub
        ''' <summary>
        ''' The handler is cleared after it is invoked, so a redo, which goes through
        ''' PutElementBack_AW_ex, never runs it again.
        ''' </summary>
        Public Sub CallPostCreationHandler()
            If m_PostCreationHandler IsNot Nothing Then
                m_PostCreationHandler.Invoke(m_eiidSubject)
            End If
            m_PostCreationHandler = Nothing
        End Sub

        Public Sub ReDoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.ReDoAction_AW_ex
            PutElementBack_AW_ex(ManagementReview)
        End Sub
        ''' <summary>
        ''' Undo passes no management review to the base removal.
        ''' </summary>
        Public Sub UndoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.UndoAction_AW_ex
            TakeElementOut_AssumeWrite(Nothing)
        End Sub
        ''' <summary>
        ''' Parent validation comes first. Do and redo then check that the element can be put back
        ''' without insisting on recovery, and undo checks that it can be taken out; any other
        ''' action type passes.
        ''' </summary>
        Public Function Validate_AR(ByVal tat As ETransactionActionType, ByVal store As CStore) As CResult Implements IAction.Validate_AR
            Dim res As CResult = ParentValidation_AR()
            If res.p_NRC <> eNRC.OK Then Return res
            Select Case tat
                Case ETransactionActionType.AcitonDo, ETransactionActionType.ActionRedo
                    res = PrePutBackValidation_AR(EInsistOnRecovery.No)
                    If res.p_NRC <> eNRC.OK Then Return res
                Case ETransactionActionType.ActionUndo
                    res = PreTakeOutValidation_AR(store)
                    If res.p_NRC <> eNRC.OK Then Return res
            End Select
            Return New CResult
        End Function

        Public Sub ClearHandlersToAvoidLeakage1() Implements IAction.ClearHandlersToAvoidLeakage
            Me.ClearHandlersToAvoidLeakage()
        End Sub
    End Class
    ''' <summary>
    ''' Sets one non-composite field of an existing element, keeping the old and new values as
    ''' images so that undo and redo can reload either one.
    ''' </summary>
    Friend Class CActionChangeField
        Implements IAction
        ''' <summary>
        ''' Held as an image of the target id and resolved through the transaction's database set
        ''' with GetHost each time it is used.
        ''' </summary>
        Private m_eiidimgTarget As CEiidImg
        Private m_fiDestination As CFieldImg
        Private m_fiSource As CFieldImg
        Private m_tParent As CTransaction

        ''' <summary>
        ''' If the element has no field with the image's id, both images stay Nothing; Validate_AR
        ''' then fails with a message and do and undo do nothing.
        ''' </summary>
        Friend Sub New(ByVal tParent As CTransaction, ByVal eiidTarget As CEIID, ByVal fiChanged As CFieldImg)
            m_tParent = tParent
            m_eiidimgTarget = New CEiidImg(eiidTarget)
            Dim f As CField = eiidTarget.p_e.p_field(fiChanged.m_fid)
            If f IsNot Nothing Then
                gAssert(Not f.p_st = EStorageType.EiidCompRef, "can not change a composite field this way")
                ' A snapshot of the field's current value, taken at construction time, which undo
                ' reloads.
                m_fiSource = New CFieldImg(f, EImgDepth.Shallow, EImgStength.Stronge)
                m_fiDestination = New CFieldImg(fiChanged, EImgDepth.Shallow)

            End If
        End Sub
        ''' <summary>
        ''' Loads the new value into the live field found from the target id and field id.
        ''' </summary>
        Public Sub DoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.DoAction_AW_ex
            If m_fiDestination IsNot Nothing Then
                With m_eiidimgTarget.GetHost(m_tParent.m_dbs)
                    With .p_e
                        With .p_field(m_fiDestination.m_fid)
                            .LoadFromImg(m_fiDestination)
                        End With
                    End With
                End With
            End If
        End Sub
        Public Sub ReDoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.ReDoAction_AW_ex
            DoAction_AW_ex(Nothing)
        End Sub
        ''' <summary>
        ''' Reloads the value captured at construction only when both images exist.
        ''' </summary>
        Public Sub UndoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.UndoAction_AW_ex
            If (Not m_fiSource Is Nothing) And (Not m_fiDestination Is Nothing) Then
                With m_eiidimgTarget.GetHost(m_tParent.m_dbs)
                    With .p_e
                        With .p_field(m_fiDestination.m_fid)
                            .LoadFromImg(m_fiSource)
                        End With
                    End With
                End With
            End If
        End Sub
        ''' <summary>
        ''' Checks, in order: that both images exist, that the target exists, the restricted-table
        ''' edit mode, the frozen state, gIsOKtoOpenChangeOn, that the image is compatible, the
        ''' aggregate reference type, and, for key fields, uniqueness and label format. The first
        ''' failure returns its message.
        ''' </summary>
        Public Function Validate_AR(ByVal tat As ETransactionActionType, ByVal store As CStore) As CResult Implements IAction.Validate_AR
            If (m_fiSource Is Nothing) Or (m_fiDestination Is Nothing) Then Return New CResult("Can not change row data base may have been changed by another user.")

            Dim res As New CResult
            Dim eiidTarget As CEIID = m_eiidimgTarget.GetHost(m_tParent.m_dbs)
            If IsEiidEmptyOrNothing(eiidTarget) Then Return New CResult("Can not change row because it does not exist.")
            If eiidTarget.EnsureOccupied_try(Nothing, Nothing) <> ETryOpenResult.OK Then Return New CResult("Can not change row because it does not exist.")

            With eiidTarget.p_e

                Dim fc As CField = .p_field(m_fiDestination.m_fid)
                Dim fParent As CField = .p_fContainer

                If (fc Is Nothing) Or (fParent Is Nothing) Then Return New CResult("Can not change this row.")
                ' A field whose parent container has a restricted field def can only be edited
                ' while the store is in StorageAndView edit mode.
                If fParent.p_FieldDef.p_bRestrictedEdit And m_tParent.m_store.p_EditMode <> EEditMode.StorageAndView Then
                    Return New CResult("You can only change values in a restricted table in storage design mode.")
                End If

                ' A row is frozen once its fields are committed, and then only fields whose def is
                ' flagged Freezable are blocked.
                If .IsElementFlagValuesSet(EElementFlags.FieldsCommitted) And fc.IsFieldDefFlagsSet(FFieldDefFlags.Freezable) Then
                    Return New CResult("Can not change this row becuase it has been frozen.")
                End If

                res = gIsOKtoOpenChangeOn(eiidTarget)
                If res.p_NRC <> eNRC.OK Then Return res

                Dim fiActual As CFieldImg = m_fiDestination
                ' Undo writes the old value back, so the old value is the one validated in that
                ' case.
                If tat = ETransactionActionType.ActionUndo Then fiActual = m_fiSource
                If Not fc.IsImgValid(fiActual) Then Return New CResult("Can not change row because data is incompatible with intended field.")


                If fc.p_dt = EDataType.AggReference Then
                    ' A type id of 0 on either side skips the check; both must be non-zero and
                    ' different to reject the change.
                    If Not (fc.p_FieldDef.m_uidRefElementType = 0) And Not (fiActual.m_Agr_uidType = 0) Then
                        If fiActual.m_Agr_uidType <> fc.p_FieldDef.m_uidRefElementType Then
                            Return New CResult("Can not change row because data is incompatible with intended field.")
                        End If
                    End If
                End If

                If fc.p_bIsKey Then

                    Dim fTest As CField = fc.p_eParent.p_fieldContainer
                    If fTest IsNot Nothing Then
                        ' Looks up a sibling by the new key text. Example: with sibling keys
                        ' "alpha" and "beta", changing this row to "beta" fails, while setting
                        ' "alpha" on the row that already holds it finds this same element and
                        ' passes.
                        Dim eiidSibling As CElement = fTest.GetChild(fiActual.m_s)
                        If eiidSibling IsNot Nothing Then
                            If Not eiidSibling Is eiidTarget.p_e Then
                                Return New CResult("Can not change the key field to this value because it is already used in this list.")
                            End If
                        End If
                        ' The new key must also pass the label check with spaces disallowed; any
                        ' non-empty reason rejects it.
                        If IsValidLabel(p_store, fiActual.m_s, EAllowSpaces.No, "label") <> "" Then
                            Return New CResult("Can not change the key field to this value because it is incorrectly formatted.")
                        End If
                    End If


                End If


            End With

            Return New CResult
        End Function

        Public ReadOnly Property p_store() As CStore
            Get
                Return m_tParent.m_store
            End Get
        End Property

        Public Sub ClearHandlersToAvoidLeakage() Implements IAction.ClearHandlersToAvoidLeakage

        End Sub

        Public Function ResolveToAction_AR() As Collection Implements IAction.ResolveToAction_AR
            Dim colRet As New Collection
            colRet.Add(Me)
            Return colRet

        End Function

    End Class

End Namespace
