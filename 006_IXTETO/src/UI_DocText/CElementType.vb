' Hooks the doc text element type into the store. CBespokeTypeManager_DocText identifies the type
' by the same uid as k_uidDocText and supplies its formatter and bound edit control.
' CFormatter_Ref_CompDocText lays references out with a CLineLayout and always displays them as
' the fixed text "Rich Text". Garbage marking from both classes goes through the shared
' DocText_MarkNonGarbage, which marks the element and then the children of its Text field.
Imports RTF

Namespace UI_DocText
    Friend Class CFormatter_Ref_CompDocText
        Inherits UI_General.CFormatter_Ref

        Friend Overrides Function GetRenderer() As general.IRenderer
            Return New general.CLineLayout
        End Function
        Public Overrides ReadOnly Property p_bRequiresResizablePara() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Nothing is ignored. Any other non-CEIID value makes DirectCast throw. Only occupied
        ''' eiids are passed on to the shared marker.
        ''' </summary>
        Friend Overrides Sub MarkNonGarbage(ByVal value As Object, ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
            If value IsNot Nothing Then
                Dim eiidDocText As Element.CEIID = DirectCast(value, Element.CEIID)
                If eiidDocText.p_bIsOccupied Then
                    CBespokeTypeManager_DocText.DocText_MarkNonGarbage(eiidDocText, idGarbageCollectionCycle)
                End If
            End If
        End Sub
        Public Sub New(ByVal store As Store.CStore)
            MyBase.New(store)
        End Sub

        ''' <summary>
        ''' The value is never inspected, so every doc text reference shows the same label and the
        ''' call always reports OK.
        ''' </summary>
        Friend Overrides Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As general.ETryOpenResult
            sRet = "Rich Text"
            Return general.ETryOpenResult.OK
        End Function
    End Class

    Friend Class CBespokeTypeManager_DocText
        Inherits Store.CBespokeTypeManager
        ''' <summary>
        ''' This uid has to stay equal to k_uidDocText and to the literal asserted in
        ''' DocText_MarkNonGarbage.
        ''' </summary>
        Friend Overrides ReadOnly Property p_uid() As Long
            Get
                Return 2200438839020
            End Get
        End Property
        ''' <summary>
        ''' Occupancy is checked again here because this method is also reached through the type
        ''' manager override without the formatter's check. The element is marked first and its Text
        ''' field after it. The field is looked up by the literal "Text", so it must match
        ''' k_sField_DocText_Text.
        ''' </summary>
        Public Shared Sub DocText_MarkNonGarbage(ByVal eiidDocText As Element.CEIID, ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
            If Element.bIsOccupied(eiidDocText) Then
                general.gAssert(eiidDocText.p_et.m_uid = 2200438839020, "")
                eiidDocText.MarkAsNonGarbage(idGarbageCollectionCycle)
                Dim fText As Element.CField = eiidDocText.p_e.p_field("Text")
                general.gAssert(fText IsNot Nothing, "")
                If fText IsNot Nothing Then
                    general.gAssert(fText.p_st = Element.EStorageType.EiidCompRef, "")
                    ' A Text field that is neither open nor opening is not visited, so its
                    ' children are not marked by this call. EAllDescendants.No is passed rather
                    ' than a full descendant walk.
                    If fText.p_bIsOpenOrOpening Then
                        fText.MarkChildrenAsNonGarbage(idGarbageCollectionCycle, Element.EAllDescendants.No)
                    End If
                End If
            End If
        End Sub
        Public Overrides Sub MarkNonGarbage(ByVal eiidRoot As Element.CEIID, ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
            DocText_MarkNonGarbage(eiidRoot, idGarbageCollectionCycle)
        End Sub

        Friend Overrides Function GetBoundEditControl(ByVal store As Store.CStore, ByVal fdBoundDocText As Element.CFieldDef, ByVal bs As System.Windows.Forms.BorderStyle, ByVal AccessMode As general.EAccessMode) As GenericUI.CEditControl_BoundRef
            Return New CEditControl_BoundRef_DocText(store, fdBoundDocText, bs, AccessMode)
        End Function

        Friend Overrides Function GetFormatter(ByVal store As Store.CStore) As general.CFormatter
            Return New CFormatter_Ref_CompDocText(store)
        End Function

        Public Overrides Function GetDefaultBoundEditControlName() As String
            Return "rtf"
        End Function
    End Class
End Namespace
