' Adds the design-editability check, drops the target on ClearHost and DoTearDown, and records the
' element version that EnsureTargetEiidIsAsLoadedAsItCanBe_try compares against.
Imports IXTETO.general.modGeneral
Imports IXTETO.general
Imports IXTETO.Element.modElement

Namespace GenericUI

    Partial Class CEditControl_BoundRef_Eiid

#Region " Targeting"


        Public Function CheckEditabilityUnderTheDesign() As String
            If p_fTarget IsNot Nothing Then
                Return p_fTarget.CheckEditabilityUnderTheDesign(m_store.p_EditMode)
            Else
                Return "The database may have been changed on another machine."
            End If
        End Function


        Public Overrides Sub ClearHost()
            MyBase.ClearHost()
            m_eiidTarget = Nothing
        End Sub

        Public Overrides Sub DoTearDown()
            MyBase.DoTearDown()
            m_eiidTarget = Nothing
        End Sub

#End Region

        ''' <summary>
        ''' -1 means nothing is recorded yet; target resets set it back to -1.
        ''' </summary>
        Public m_iLocalUpdateVersion As Int32 = -1

        Protected Sub UpdateTargetLocalVersion()
            If bIsOccupied(p_eiidTarget) Then
                m_iLocalUpdateVersion = p_eiidTarget.p_e.p_iLocalUpdateVersion
            Else
                ' -999 is stored when there is no occupied target to read a version from.
                m_iLocalUpdateVersion = -999
            End If

        End Sub

    End Class

End Namespace
