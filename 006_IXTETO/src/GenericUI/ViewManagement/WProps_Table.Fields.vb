Namespace GenericUI.ViewManagement
    Partial Friend Class WProps_Table
        ''' <summary>
        ''' Private state that every other part of this partial class can also reach.
        ''' </summary>
        Private m_TableType As ETableType
        Private m_etContext As Element.CElementType
    End Class
End Namespace
