Namespace calc
    ''' <summary>
    ''' A dot-field relationship, the step a CDown_EnumVal goes down.
    ''' </summary>
    Friend Class CRelationship_DotField
    End Class
End Namespace
