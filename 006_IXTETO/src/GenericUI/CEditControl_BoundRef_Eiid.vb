' Holds the element reference (CEIID) that a reference-bound edit control points at, and tries to
' keep it occupied and loaded. SetHost_try binds the host through the base class and takes the
' target from the argument or from the host field's reference. It loads that target, then calls
' the overridable Event_TargetEiidSetAndOpened_try hook, and restores the previous target if
' either step fails. EnsureTargetEiidIsAsLoadedAsItCanBe_try later resyncs the target with the
' bound field and sets bUpdateNeeded by comparing m_iLocalUpdateVersion with the element's
' version.
Imports IXTETO.general.modGeneral
Imports IXTETO.general
Imports IXTETO.Storage
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.Element.modElement
Imports IXTETO.UI_General
Imports IXTETO.calc

Namespace GenericUI

    Partial Friend MustInherit Class CEditControl_BoundRef_Eiid
        Inherits CEditControl_BoundRef

#Region " Mem/Prop/Const "

        ''' <summary>
        ''' Compared by reference (Is/IsNot) in every check in this class.
        ''' </summary>
        Private m_eiidTarget As CEIID

#Region " Constructors and destructors "

        Sub New(ByVal store As CStore, ByVal fdTarget As CFieldDef, ByVal bs As BorderStyle)
            MyBase.New(store, fdTarget, bs)
        End Sub

#End Region 'Constructors/Destructors


#Region " Targeting"
        Private ReadOnly Property p_fTarget() As CField
            Get
                Return IFieldToField(p_ifTarget)
            End Get
        End Property

        ''' <summary>
        ''' With no target field, returns OK and leaves bUpdateNeeded alone. For CompRefSolo fields,
        ''' the target follows the field's p_eiidRef: it is set when empty, replaced when the field
        ''' points at another object, or refreshed when unoccupied, and each of these cases flags an
        ''' update. Other fields must already hold a target, which is loaded if needed.
        ''' </summary>
        Protected Function EnsureTargetEiidIsAsLoadedAsItCanBe_try(ByRef bUpdateNeeded As Boolean) As ETryOpenResult

            Dim erOpen As ETryOpenResult = ETryOpenResult.OK

            If p_fTarget Is Nothing Then Return erOpen

            If p_fTarget.p_dt = EDataType.CompRefSolo Then

                If bIsNothingOrEmpty(p_eiidTarget) Then
                    erOpen = EnusreTargetEiidSetFromBoundField_try(bUpdateNeeded)
                    bUpdateNeeded = True
                ElseIf Not bIsNothingOrEmpty(p_eiidTarget) Then
                    If p_fTarget.p_eiidRef IsNot p_eiidTarget Then
                        ClearTargetEiid()
                        erOpen = EnusreTargetEiidSetFromBoundField_try(bUpdateNeeded)
                        bUpdateNeeded = True
                    ElseIf Not p_eiidTarget.p_bIsOccupied Then
                        erOpen = SetTargetEiidAndEnsureLoaded_try(Nothing, bUpdateNeeded)
                        bUpdateNeeded = True
                    End If
                End If

            Else
                gAssert(Not bIsNothingOrEmpty(p_eiidTarget), "")
                If Not p_eiidTarget.p_bIsLoaded Then
                    erOpen = p_eiidTarget.EnsureLoaded_try(ECacheOlderSiblngs.No, Nothing, Nothing)
                    bUpdateNeeded = True
                End If
                ' Checked after the load, so a target that is loaded but still unoccupied reports
                ' GeneralFailure.
                If Not p_eiidTarget.p_bIsOccupied Then erOpen = ETryOpenResult.GeneralFailure
            End If

            ' Runs only when nothing above flagged an update and the target is occupied. An update
            ' is needed when the versions differ, e.g. a stored 4 against element version 5, or
            ' the -1 left by a reset.
            If erOpen = ETryOpenResult.OK AndAlso (Not bUpdateNeeded And Not (p_eiidTarget Is Nothing)) AndAlso bIsOccupied(p_eiidTarget) Then
                bUpdateNeeded = (m_iLocalUpdateVersion <> p_eiidTarget.p_e.p_iLocalUpdateVersion)
            End If

            Return erOpen
        End Function

#End Region


        Public Overrides Function SetHost_try(ByVal fieldHost As Element.IField, ByVal ua As CUpdateArgs, Optional ByVal eiidTarget As CEIID = Nothing) As ETryOpenResult

            ' The base binding comes first; if it fails, that result is returned before the target
            ' is touched.
            Dim erOpen As ETryOpenResult = MyBase.SetHost_try(fieldHost, ua, eiidTarget)

            If erOpen <> ETryOpenResult.OK Then Return erOpen

            Dim eiidOld As CEIID = m_eiidTarget

            If eiidTarget Is Nothing Then
                eiidTarget = IFieldToField(fieldHost).p_eiidRef
            End If

            Dim targetChanged As Boolean = False
            erOpen = SetTargetEiidAndEnsureLoaded_try(eiidTarget, targetChanged)
            ' The version kept is the old target's; a new target is read afresh.
            If targetChanged Then m_iLocalUpdateVersion = -1

            If erOpen = ETryOpenResult.OK Then erOpen = Event_TargetEiidSetAndOpened_try()
            If erOpen <> ETryOpenResult.OK Then
                m_eiidTarget = eiidOld
                Return erOpen
            End If

            Return erOpen
        End Function

        ''' <summary>
        ''' Hook for derived classes, called only after a successful target load; any result other
        ''' than OK makes SetHost_try restore the previous target.
        ''' </summary>
        Friend Overridable Function Event_TargetEiidSetAndOpened_try() As ETryOpenResult
            Return ETryOpenResult.OK
        End Function

        ''' <summary>
        ''' Does nothing when eiidTarget is the same object. A non-empty target is stored and made
        ''' occupied, and if that fails the old target is put back; an empty one clears the target.
        ''' bTargetChanged is True only when the stored object ends up different.
        ''' </summary>
        Protected Function SetTargetEiidAndEnsureLoaded_try(ByVal eiidTarget As CEIID, ByRef bTargetChanged As Boolean) As ETryOpenResult
            Dim eiidOld As CEIID = m_eiidTarget
            Dim erTry As ETryOpenResult = ETryOpenResult.OK
            If m_eiidTarget IsNot eiidTarget Then
                If Not bIsNothingOrEmpty(eiidTarget) Then
                    m_eiidTarget = eiidTarget
                    erTry = m_eiidTarget.EnsureOccupied_try(Nothing, Nothing)
                Else
                    m_eiidTarget = Nothing
                End If
            End If
            If erTry <> ETryOpenResult.OK Then m_eiidTarget = eiidOld
            bTargetChanged = eiidOld IsNot m_eiidTarget
            Return erTry
        End Function

        ''' <summary>
        ''' Acts only while no target is held and the field has a reference; otherwise it returns OK
        ''' and leaves bTargetChanged unchanged. p_fTarget is read without a Nothing check, so
        ''' callers test it first.
        ''' </summary>
        Protected Function EnusreTargetEiidSetFromBoundField_try(ByRef bTargetChanged As Boolean) As ETryOpenResult
            Dim erTry As ETryOpenResult = ETryOpenResult.OK
            If m_eiidTarget Is Nothing And p_fTarget.p_eiidRef IsNot Nothing Then
                erTry = SetTargetEiidAndEnsureLoaded_try(p_fTarget.p_eiidRef, bTargetChanged)
            End If
            Return erTry
        End Function

        Protected Sub Event_TargetEiidCleared()
        End Sub

        ''' <summary>
        ''' The version is reset together with the target, so no version from the old element
        ''' survives.
        ''' </summary>
        Protected Sub ClearTargetEiid()
            m_eiidTarget = Nothing
            m_iLocalUpdateVersion = -1
            Event_TargetEiidCleared()
        End Sub

        Public ReadOnly Property p_eiidTarget() As CEIID
            Get
                Return m_eiidTarget
            End Get
        End Property

#End Region 'Mem/Prop/Const

    End Class

End Namespace
