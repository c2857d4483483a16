Namespace MyRtf

''' <summary>
''' Reads named property values from a caller-supplied Collection and turns them into font settings.
''' Contains and the IsValue overloads check a name before reading it, so a missing property gives
''' False. GetBestFontDesc relies on IsNonNothingProperty in the same way, so absent or Nothing
''' properties leave the default font values in place.
''' </summary>
Public Class CPropertiesReport
  Public m_zPVs As Collection
  Public Function IsNonNothingProperty(ByVal sProp As String) As Boolean
    ' AndAlso keeps p_PV from reading a missing key, which would make the Collection throw.
    Return Me.Contains(sProp) AndAlso Me.p_PV(sProp).m_value IsNot Nothing
  End Function

  ''' <summary>
  ''' Reading a name that is not in the collection fails here, so callers check Contains first, as
  ''' IsNonNothingProperty does.
  ''' </summary>
  Default Public ReadOnly Property p_PV(ByVal sProperty As String) As IXTETO.MyRtf_NoteTree.CPropertyValue
    Get
      Return CType(m_zPVs(sProperty), IXTETO.MyRtf_NoteTree.CPropertyValue)
    End Get
  End Property
  Friend Function GetBestFontDesc() As IXTETO.modRtf.CFontDesc
    ' Starts from the default description. Only properties that are present with a non-Nothing
    ' value override it.
    Dim fd As New IXTETO.modRtf.CFontDesc(IXTETO.modRtf.CFontDesc.g_dfDefault)

    If Me.IsNonNothingProperty("Font") Then fd.m_sFamily = Me.p_PV("Font").p_string
    ' Height is read as an Int32 pixel count.
    If Me.IsNonNothingProperty("Height") Then fd.m_chr.m_pxHeight = Me.p_PV("Height").p_int32
    If Me.IsNonNothingProperty("Bold") Then fd.m_chr.p_bBold = Me.p_PV("Bold").p_boolean
    If Me.IsNonNothingProperty("Italics") Then fd.m_chr.p_bItalics = Me.p_PV("Italics").p_boolean
    If Me.IsNonNothingProperty("Underlined") Then fd.m_chr.p_bUnderlined = Me.p_PV("Underlined").p_boolean

    Return fd

  End Function

  Public Sub New(ByVal zPVs As Collection)
    ' Keeps a reference to the caller's collection rather than a copy, so later changes to that
    ' collection show up in every lookup.
    m_zPVs = zPVs

  End Sub
  Public Function Contains(ByVal sProp As String) As Boolean
    Return m_zPVs.Contains(sProp)
  End Function
  ''' <summary>
  ''' Both overloads leave the comparison to CPropertyValue.IsValue and return False for a missing
  ''' property instead of throwing.
  ''' </summary>
  Public Function IsValue(ByVal sProp As String, ByVal value As Integer) As Boolean
    Return m_zPVs.Contains(sProp) AndAlso DirectCast(m_zPVs(sProp), IXTETO.Myrtf_NoteTree.CPropertyValue).IsValue(value)
  End Function
  Public Function IsValue(ByVal sProp As String, ByVal value As Boolean) As Boolean
    Return m_zPVs.Contains(sProp) AndAlso DirectCast(m_zPVs(sProp), IXTETO.Myrtf_NoteTree.CPropertyValue).IsValue(value)
  End Function
End Class

End Namespace
