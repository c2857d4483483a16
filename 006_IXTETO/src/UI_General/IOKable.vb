' Gives implementers a single OK event typed by the general EventType_NoArgs delegate.
Imports IXTETO.general

Namespace UI_General
    Friend Interface IOkable
        Event Event_OK As EventType_NoArgs
    End Interface
End Namespace
