' Presents one property definition, plus an optional object definition used as context for dot
' fields, as an ITermSuplier. The term, the validity and the back-adder flag are all read from the
' property definition each time they are asked for.
Option Strict Off
Option Explicit On
Imports IXTETO.calc
Imports IXTETO.general
Namespace UI_Table
Friend Class CTermSupplier_PropDef
    Implements ITermSuplier
    Dim m_propdef As IPropDef
    Dim m_objDef As IObjDef 'used when referring to dot fields

    Public Sub New(ByVal objdef As IObjDef, ByVal propdef As IPropDef)
        m_objDef = objdef
        m_propdef = propdef
    End Sub

    ''' <summary>
    ''' Invalid when there is no property definition, when the property reports itself invalid, or
    ''' when a context object definition is present and carries IsInvallid.
    ''' </summary>
    ReadOnly Property p_bIsVallid() As Boolean Implements ITermSuplier.p_bIsVallid
        Get
            If Not m_propdef Is Nothing Then
                If Not m_propdef.p_bIsVallid() Then Return False

                If Not m_objDef Is Nothing Then
                    If (m_objDef.p_Flags And EObjDefFlags.IsInvallid) <> 0 Then Return False
                End If
            Else
                Return False
            End If

            Return True
        End Get
    End Property

    ReadOnly Property p_iobjContext() As IObjDef Implements ITermSuplier.p_iobjContext
        Get
            Return m_objDef
        End Get
    End Property

    ReadOnly Property p_term() As CTerm Implements ITermSuplier.p_term
        Get
            ' Reads through m_propdef without a check, so a property definition must be set.
            Return m_propdef.p_term
        End Get
    End Property

    ''' <summary>
    ''' Read from the property's BackAdder flag; false with no property. The setter ignores its
    ''' value.
    ''' </summary>
    Property p_bBackAdder() As Boolean Implements ITermSuplier.p_bBackAdder
        Get
            p_bBackAdder = Not m_propdef Is Nothing AndAlso (m_propdef.p_Flags And EPropDefFlags.BackAdder) <> 0
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property
End Class
End Namespace
