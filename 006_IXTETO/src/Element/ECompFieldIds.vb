Namespace Element
    ''' <summary>
    ''' Fixed field ids of an enumeration table's rows: the database the value was first made in
    ''' (InitialDb) and its id there (InitialId).
    ''' </summary>
    Friend Enum ECompFieldIds
        ShortName = 299494833
        XId = 299494834
    End Enum
End Namespace
