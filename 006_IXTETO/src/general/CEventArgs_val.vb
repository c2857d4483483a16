' Event data carrying a single EOpenResult, initialised to OK.
Namespace general
Friend Class CEventArgs_val
    Inherits EventArgs
    Friend m_eor As EOpenResult = EOpenResult.OK
End Class
End Namespace
