' Stands in for RegVerLib's referral sources (CReferedFroms, CReferedFrom, EReferedFrom): the
' answers offered to "Where did you hear about" when registering.

Public Enum EReferedFrom
    Unselected = 0
    SearchEngine = 1
    DownloadSite = 2
    Magazine = 3
    Colleague = 4
    Other = 5
End Enum

Public Class CReferedFrom
    Private m_sName As String
    Private m_ReferedFrom As EReferedFrom

    Public Sub New(ByVal sName As String, ByVal ReferedFrom As EReferedFrom)
        m_sName = sName
        m_ReferedFrom = ReferedFrom
    End Sub

    Public ReadOnly Property p_ReferedFrom() As EReferedFrom
        Get
            Return m_ReferedFrom
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return m_sName
    End Function
End Class

Public Class CReferedFroms
    Public m_zReferedFroms As New Collection()

    Public Sub New()
        m_zReferedFroms.Add(New CReferedFrom("Please select one.", EReferedFrom.Unselected))
        m_zReferedFroms.Add(New CReferedFrom("A search engine.", EReferedFrom.SearchEngine))
        m_zReferedFroms.Add(New CReferedFrom("A download site.", EReferedFrom.DownloadSite))
        m_zReferedFroms.Add(New CReferedFrom("A magazine.", EReferedFrom.Magazine))
        m_zReferedFroms.Add(New CReferedFrom("A friend or colleague.", EReferedFrom.Colleague))
        m_zReferedFroms.Add(New CReferedFrom("Other.", EReferedFrom.Other))
    End Sub
End Class
