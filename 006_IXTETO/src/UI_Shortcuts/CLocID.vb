' Pairs a name with a short-location value, and maps report globality onto that value: Ambiguous
' to Scratch, Global to Global, Local to Local.
Namespace UI_Shortcuts
Friend Class CLocID
#Region "Public Method, Property and Events"
  Friend m_ShorlOC As EShorlOC
  Public Sub New(ByVal sName As String, ByVal ShorlOC As EShorlOC)
    m_sName = sName
    m_ShorlOC = ShorlOC
  End Sub
#End Region
#Region "Private and Friend Methods, Properties adn Events"
  Friend m_sName As String
  Friend Shared Function GlobalityToShortLoc(ByVal Globality As IXTETO.Reports.EGlobality) As EShorlOC
    Select Case Globality
      Case IXTETO.Reports.EGlobality.Ambiguous : Return EShorlOC.Scratch
      Case IXTETO.Reports.EGlobality.Global : Return EShorlOC.Global
      Case IXTETO.Reports.EGlobality.Local : Return EShorlOC.Local
    End Select
  End Function
#End Region
End Class
End Namespace
