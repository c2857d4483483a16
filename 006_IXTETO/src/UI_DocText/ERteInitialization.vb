' Declares the document-text initialization enum, with VScroll set to 1.
#Region "General Enums"

Namespace UI_DocText

    Friend Enum ERteInitialization
        VScroll = 1
    End Enum

End Namespace
#End Region
