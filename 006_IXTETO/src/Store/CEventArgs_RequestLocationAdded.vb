' Event data for a request to add a location: the location's element id and its globality, stored
' as passed.
Namespace Store
Friend Class CEventArgs_RequestLocationAdded
    Inherits EventArgs
    Friend m_LocationGlobality As Reports.EGlobality
    Friend m_eiidLocation As Element.CEIID
    Public Sub New(ByVal eiidLocation As Element.CEIID, ByVal LocationGlobality As Reports.EGlobality)
        MyBase.New()
        m_eiidLocation = eiidLocation
        m_LocationGlobality = LocationGlobality
    End Sub
End Class

End Namespace
