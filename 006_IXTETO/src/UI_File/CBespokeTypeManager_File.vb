' Plugs the File element type into the store's type-manager framework. During a garbage-collection
' pass it marks a file element as live. When the element is occupied and its Body collection is
' open or opening, it also marks the element's direct children. The other members give the store
' the file uid, a bound edit control, a formatter and the default control name.
Option Strict On
Option Explicit On

Imports IXTETO.Element.modElement
Imports IXTETO.general.modGenerlPublic
Imports IXTETO.calc.modCalc
Imports IXTETO.general.modGeneral
Imports IXTETO.Store.modNodes

Namespace UI_File
Friend Class CBespokeTypeManager_File
    Inherits Store.CBespokeTypeManager
    ''' <summary>
    ''' The element is marked even when it is unoccupied. The literal "Body" must match
    ''' k_sField_File_Body. The asserts expect that field to exist as a component collection, and
    ''' the null check skips marking if it is missing. EAllDescendants.No limits marking to one
    ''' level.
    ''' </summary>
    Public Shared Sub File_MarkTheNonGarbage(ByVal eiidFile As Element.CEIID, _
                                            ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
        eiidFile.MarkAsNonGarbage(idGarbageCollectionCycle)
        If eiidFile.p_bIsOccupied Then
            Dim fErasedCheck As Element.CField = eiidFile.p_e.p_field("Body")
            gAssert(fErasedCheck IsNot Nothing, "")
            If fErasedCheck IsNot Nothing Then
                gAssert(fErasedCheck.p_dt = calc.EDataType.CompRefCol, "")
                If fErasedCheck.p_bIsOpenOrOpening Then
                    fErasedCheck.MarkChildrenAsNonGarbage(idGarbageCollectionCycle, Element.EAllDescendants.No)
                End If
            End If
        End If
    End Sub 'File_MarkTheNonGarbage


    Public Overrides Sub MarkNonGarbage(ByVal eiidRoot As Element.CEIID, _
                                        ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
        File_MarkTheNonGarbage(eiidRoot, idGarbageCollectionCycle)
    End Sub 'MarkNonGarbage

    Friend Overrides ReadOnly Property p_uid() As Long
        Get
            Return modFile.k_uidFile
        End Get
    End Property 'p_uid

    Friend Overrides Function GetBoundEditControl(ByVal store As Store.CStore, _
                                                ByVal fdBoundFild As Element.CFieldDef, _
                                                ByVal bs As System.Windows.Forms.BorderStyle, _
                                                ByVal AccessMode As general.EAccessMode) As GenericUI.CEditControl_BoundRef
        Return New CEditControl_BoundRef_File(store, fdBoundFild, bs, AccessMode)
    End Function 'GetBoundEditControl

    Friend Overrides Function GetFormatter(ByVal store As Store.CStore) As general.CFormatter
        Return New CFormatter_Ref_CompFile(store)
    End Function 'GetFormatter

    Public Overrides Function GetDefaultBoundEditControlName() As String
        Return "file"
    End Function 'GetDefaultBoundEditControlName
End Class 'CBespokeTypeManager_File
End Namespace
