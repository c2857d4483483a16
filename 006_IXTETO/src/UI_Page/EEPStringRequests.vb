Imports IXTETO.general
Namespace UI_Page
    ''' <summary>
    ''' Passed as request to IEditableProperties.DoPropertyPageWork.
    ''' </summary>
    Enum EEPStringRequests
        ''' <summary>
        ''' Members take implicit Integer values counting from 0 in declaration order, so inserting
        ''' or reordering any member renumbers every later request.
        ''' </summary>
        SetParrent
        PropertyDialogName
        GetPropertyDialogHint
        AddPropertyParagraphs
        ReasonForInvalidIfAny
        SignificantChange
        GetPanelDlgText
        ''' <summary>
        ''' A request appended after this one takes the next number and leaves every earlier value
        ''' unchanged.
        ''' </summary>
        InvalidateThisParagraph
    End Enum
End Namespace
