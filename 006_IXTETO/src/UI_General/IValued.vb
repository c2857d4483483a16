' Lets an implementer accept an untyped Object value through one SetValue call.
Namespace UI_General

    Friend Interface IValued
        Sub SetValue(ByVal value As Object)
    End Interface
End Namespace
