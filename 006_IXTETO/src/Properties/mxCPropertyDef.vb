' Describes a property through a definition object and a CProperty that pairs such a definition
' with a value. The definition holds the id, name, hint, formatter, flags and an optional
' dependency. Its flag queries each test single bits of m_PropertyFlags.
Imports TestScript

Namespace Properties
Friend Class CPropertyDef

    Friend m_HelpLink As IXTETO.UI_General.CLinkDesc = Nothing

    Friend m_sHint As String = ""
    Friend m_idProperty As Integer = 0
    Friend m_sName As String = ""
    Friend m_formatter As IXTETO.General.CFormatter
    Friend m_PropertyFlags As EPropertyFlags = EPropertyFlags.None

    ''' <summary>
    ''' Zero when no dependency host is passed to CProperty's longer constructor, which is that
    ''' parameter's optional default.
    ''' </summary>
    Friend m_idDependancyPropertyHost As Integer = 0
    Friend m_DependancyValue As Object
    Friend ReadOnly Property p_bHideDuringCreation() As Boolean
        Get
            Return General.gIsSet(CInt(m_PropertyFlags), EPropertyFlags.HiddenAtCreation)
        End Get
    End Property

    Friend Function p_bIsSameAs(ByVal pf As CPropertyDef) As Boolean
        Return True
    End Function
    Friend ReadOnly Property p_bIsReadOnly() As Boolean
        Get
            ' A nonzero bitwise And means OnlyRead is among the flags, whatever other bits are
            ' set.
            Return (m_PropertyFlags And EPropertyFlags.OnlyRead) <> EPropertyFlags.None
        End Get
    End Property

End Class
Friend Class CProperty

    ''' <summary>
    ''' The longer constructor fills this fresh definition in place. The other constructor replaces
    ''' it with the passed object, which is a reference, so properties built from one definition
    ''' share it.
    ''' </summary>
    Friend m_PropertyDef As New CPropertyDef
    Friend m_value As Object
    Friend Sub New(ByVal pd As CPropertyDef, ByVal value As Object)
        m_PropertyDef = pd
        m_value = value
    End Sub

#Disable Warning BC42105, BC42107 'Function doesn't return a value on all code paths

    Friend Sub New(ByVal idProperty As Integer, ByVal sName As String, ByVal sHint As String, ByVal f As General.CFormatter, ByVal v As Object, ByVal PropertyFlags As EPropertyFlags, Optional ByVal idDependancyPropertyHost As Integer = 0, Optional ByVal DependancyValue As Object = Nothing)
        m_PropertyDef.m_formatter = f
        m_PropertyDef.m_idDependancyPropertyHost = idDependancyPropertyHost
        m_PropertyDef.m_DependancyValue = DependancyValue
        m_PropertyDef.m_idProperty = idProperty
        m_PropertyDef.m_PropertyFlags = PropertyFlags
        m_PropertyDef.m_sName = sName
        m_PropertyDef.m_sHint = sHint
        m_value = v
    End Sub

#Enable Warning BC42105, BC42107 'Function doesn't return a value on all code paths

    Public ReadOnly Property p_idProperty() As Integer
        Get
            Return m_PropertyDef.m_idProperty
        End Get
    End Property
End Class
End Namespace
