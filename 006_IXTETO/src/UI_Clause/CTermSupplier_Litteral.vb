Imports IXTETO.calc
Imports IXTETO.UI_Table
Namespace UI_Clause
''' <summary>
''' Supplies a list term held by the view itself, with the object definition it is read against.
''' </summary>
Friend Class CTermSupplier_Litteral
    Implements ITermSuplier
    Private m_odRoot As IObjDef
    Private m_termList As CTerm
    Private m_bBackAdder As Boolean

    Public Sub New(ByVal odRoot As IObjDef, ByVal termList As CTerm, ByVal bBackAdder As Boolean)
        m_odRoot = odRoot
        m_termList = termList
        m_bBackAdder = bBackAdder
    End Sub

    ''' <summary>
    ''' Invalid without a term, or when the object definition is flagged invalid.
    ''' </summary>
    ReadOnly Property p_bIsVallid() As Boolean Implements ITermSuplier.p_bIsVallid
        Get
            If m_termList Is Nothing Then Return False
            Return m_odRoot Is Nothing OrElse (m_odRoot.p_Flags And EObjDefFlags.IsInvallid) = 0
        End Get
    End Property

    ReadOnly Property p_iobjContext() As IObjDef Implements ITermSuplier.p_iobjContext
        Get
            Return m_odRoot
        End Get
    End Property

    ReadOnly Property p_term() As CTerm Implements ITermSuplier.p_term
        Get
            Return m_termList
        End Get
    End Property

    Property p_bBackAdder() As Boolean Implements ITermSuplier.p_bBackAdder
        Get
            Return m_bBackAdder
        End Get
        Set(ByVal Value As Boolean)
            m_bBackAdder = Value
        End Set
    End Property
End Class
End Namespace
