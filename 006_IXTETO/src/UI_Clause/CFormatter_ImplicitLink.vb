Namespace UI_Clause
''' <summary>
''' Formatter that renders a fixed, value-independent link in green.
''' </summary>
Friend Class CFormatter_ImplicitLink
    Inherits IXTETO.general.CFormatter
    Implements IXTETO.UI_General.INamable
    'NOTE: this class is a piece of the URL grammer, but it shares namespece with field names. So I need to be VERRY precice about what syting this is. Which is why I segrated the class into this file, specificaly.
    Private m_sName As String = "Open"
    Public Property p_sName() As String Implements IXTETO.UI_General.INamable.p_sName
        Get
            Return Me.m_sName

        End Get
        Set(ByVal Value As String)
            Me.m_sName = value
        End Set
    End Property

    'agg ref is a sub element, not a link.
    Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
        Return True
    End Function

    Friend Overrides Function GetRenderableData_try(ByVal value As Object, ByVal env As IXTETO.calc.IEnv, ByRef objectRet As Object) As IXTETO.general.ETryOpenResult
        ' For example, the default name gives "|ImplicitHostAndTTerm|Open|".
        objectRet = "|ImplicitHostAndTTerm|" & Me.m_sName & "|"
        Return IXTETO.general.ETryOpenResult.OK
    End Function
    Friend Overrides Function GetRenderer() As IXTETO.general.IRenderer
        Return New IXTETO.general.CLinkLayout(System.Drawing.Color.Green)
    End Function

    Friend Overrides Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As IXTETO.general.ETryOpenResult
        ' Always "Open", whatever m_sName holds.
        sRet = "Open"
        Return IXTETO.general.ETryOpenResult.OK
    End Function

    Public Overloads Overrides Function IsSameAs(ByVal f As IXTETO.general.CFormatter) As Boolean
        ' f must be a CFormatter_ImplicitLink, or CType throws InvalidCastException.
        Return (CType(f, CFormatter_ImplicitLink).m_sName = Me.m_sName)
    End Function
End Class
End Namespace
