Namespace GenericUI
    Partial Friend Class CEventArgs_BoundFieldProp
        Inherits System.EventArgs
        ''' <summary>
        ''' Friend field with no property wrapper, so any code in this assembly reads and writes it
        ''' directly.
        ''' </summary>
        Friend m_Props_BoundField As ViewManagement.WProps_BoundField
    End Class
End Namespace
