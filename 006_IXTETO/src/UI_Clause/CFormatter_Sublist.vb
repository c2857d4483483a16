' Formats a value holding a sub-list field. GetRenderableData_try passes the field through
' unchanged to a CRender_SubList, which draws it as a link. The display text is the parent
' property definition's name, or "Empty" for Nothing. Parsing from a string and edit controls are
' not supported. Comparison and sameness go by object identity rather than by content.
Namespace UI_Clause
Friend Class CFormatter_Sublist
    Inherits IXTETO.general.CFormatter
    Public Overrides ReadOnly Property p_bRequiresResizablePara() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property p_bRenderableDataMightChangeIndependantlyOfValue() As Boolean
        Get
            Return True
        End Get
    End Property

    'agg ref is a sub elemen, not a link.
    Friend Overrides Function GetRenderer() As IXTETO.general.IRenderer
        Return New CRender_SubList
    End Function

    '##############################################################################################
    '### EDIT CONTROL METHODS
    Friend Overrides Function GetObjectFromStringValue(ByVal value As String, ByRef sError As String) As Object
        sError = "It is not possible to cast a string to a sublist."
        Return Nothing
    End Function


    'NOTE: this type of Formatter is for links as the value in a single link. it is not for a list of links.
    Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As IXTETO.general.ECompareResults
        ' Nothing sorts before any field. Distinct non-null fields are ordered by identity hash code.
        If v1 Is Nothing And v2 Is Nothing Then Return IXTETO.general.ECompareResults.EqualTo
        ' Nothing sorts first. For example, CompareObjects(Nothing, f) gives LessThan and
        ' CompareObjects(f, Nothing) gives GreaterThan.
        If v1 Is Nothing Then Return IXTETO.general.ECompareResults.LessThan
        If v2 Is Nothing Then Return IXTETO.general.ECompareResults.GreaterThan
        If v1 Is v2 Then Return IXTETO.general.ECompareResults.EqualTo
        ' The identity hash depends only on the object instance, not on its contents, so the
        ' resulting order holds within one run but is not stable across runs.
        Dim h1 As Integer = System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(v1)
        Dim h2 As Integer = System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(v2)
        If h1 > h2 Then Return IXTETO.general.ECompareResults.GreaterThan
        If h1 < h2 Then Return IXTETO.general.ECompareResults.LessThan
        ' Two distinct fields whose identity hashes collide compare as EqualTo even though
        ' DoIsSame reports them as different.
        Return IXTETO.general.ECompareResults.EqualTo
    End Function
    Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
        Return Object.ReferenceEquals(v1, v2)
    End Function

    Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As IXTETO.general.EAccessMode) As IXTETO.UI_General.IMyControl
        IXTETO.general.gStop()
        Return Nothing
    End Function

    Friend Overrides Function GetRenderableData_try(ByVal value As Object, ByVal env As IXTETO.calc.IEnv, ByRef objectRet As Object) As IXTETO.general.ETryOpenResult
        ' The value is returned as is, so the renderer's SetData receives the IField itself (or
        ' Nothing).
        objectRet = value
        Return IXTETO.general.ETryOpenResult.OK
    End Function

    Friend Overrides Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As IXTETO.general.ETryOpenResult
        If Not value Is Nothing Then
            ' The cast throws if a non-null value is not an IField.
            Dim f As IXTETO.Element.IField = CType(value, IXTETO.Element.IField)
            sRet = f.p_pdParent.p_sName
        Else
            sRet = "Empty"
        End If
        Return IXTETO.general.ETryOpenResult.OK
    End Function

End Class
End Namespace
