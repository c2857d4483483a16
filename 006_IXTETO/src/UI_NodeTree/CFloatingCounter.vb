Namespace UI_NodeTree
  ''' <summary>
  ''' Creation only increments the counter, so it counts instances made, not live ones.
  ''' </summary>
  Friend Class CFloatingCounter
    Public Sub New()
      Element.modElement.m_iNumberOfFloatingInstancitated += 1 'To keep an eye on the number of these when debugging.
    End Sub
  End Class
End Namespace
