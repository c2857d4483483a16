' Represents a field binding as either a single property or a recursive list definition, and
' produces its display name with an optional read-only marker.
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.Store
Namespace GenericUI.ViewManagement

    Friend Class CBoundFieldRep
        ''' <summary>
        ''' Selects which of m_PropDef or m_rcld the name comes from; the other can stay unset.
        ''' </summary>
        Friend m_type As EBoundFieldRepType
        Friend m_PropDef As IPropDef
        Friend m_rcld As CRecursiveCompListDef

        Public Enum EWithAdornemnts
            Yes = 0
            No = 1
        End Enum

        Public Sub New()

        End Sub

        Public Overrides Function ToString() As String
            Return m_sName(EWithAdornemnts.Yes)
        End Function

        Default Friend ReadOnly Property m_sName(ByVal WithAdornemnts As EWithAdornemnts) As String
            Get
                Select Case m_type
                    Case EBoundFieldRepType.List
                        ' Passes ': ' and ' (recursive)' to p_sDisplayPath; the adornment flag has
                        ' no effect on list bindings.
                        Return m_rcld.p_sDisplayPath(": ", " (recursive)")

                    Case EBoundFieldRepType.Simple
                        Dim sName As String = m_PropDef.p_sName
                        ' Example: a read-only property named Price shows as 'Price(Read only)'
                        ' with adornments and as 'Price' without them.
                        If (m_PropDef.p_Flags And EPropDefFlags.OnlyRead) <> 0 And WithAdornemnts = EWithAdornemnts.Yes Then
                            sName += "(Read only)"
                        End If
                        Return sName

                    Case Else
                        gStop()
                        Return Nothing
                End Select
            End Get
        End Property

        Friend ReadOnly Property p_sFieldFname() As String
            Get
                Return m_sName(EWithAdornemnts.No)
            End Get
        End Property

    End Class

End Namespace
