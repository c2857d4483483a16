Namespace UI_Tabbed
    ''' <summary>
    ''' Tells the tabs what kind of change is about to happen.
    ''' </summary>
    Friend Class CChangeArgs
        Friend m_ChangeType As EChangeType = EChangeType.None

        Sub New(ByVal ChangeType As EChangeType)
            m_ChangeType = ChangeType
        End Sub
    End Class
End Namespace
