' Declares internal contracts for the element layer. These cover a field that reports its value
' through a try-style call and names its parent element, property definition and term, and a local
' permission check. They also cover a writable session that hands out changers for element file
' headers and records, disconnection on disk error, a condition check for database customers, EIID
' lookup from a file, and a tryer run against a database.
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.calc

Namespace Element
    Friend Interface IField

        ''' <summary>
        ''' The value comes back through the ByRef valRet, while the return value carries the
        ''' ETryOpenResult outcome.
        ''' </summary>
        Function Getvalue_try(ByRef valRet As Object, ByVal ua As CUpdateArgs) As ETryOpenResult
        Sub SetValue(ByVal value As Object)
        Function p_bIsVallid() As Boolean

        ReadOnly Property p_eiidParent() As CEIID
        ReadOnly Property p_pdParent() As IPropDef
        ReadOnly Property p_term() As CTerm
    End Interface
    Friend Interface IPermissions
        Function CheckLocalUserPermission(ByVal UserWritePermissions As IXTETO.UI_User.EUserPermissions, ByVal Volume As EVolume) As Boolean

    End Interface

    Friend Interface IWritableSession

        Sub AddToListOfEiidsRequiringUniueKey_AW(ByVal eiid As CEIID)

        Sub FlushListOfEiidsRequiringUniueKey_AW()
        Function GetElmentFileHeaderChangor_ex(ByVal et As CElementType) As IXTETO.general.CChangor

        Function GetElementRecChangor_ex(ByVal et As CElementType, ByVal iRec As Int32, ByVal Bits As ERecBits) As IXTETO.general.CChangor_Seekable

        Sub PrimeWithWritables(ByVal zElementFileChanges As Collection)
        Function Backup_val() As EOpenResult
        Sub SetDataDesignChanger(ByVal ddiChanger As IXTETO.UI_DataDesign.CDataDictionaryImg)
    End Interface

    Friend Interface IDisconector
        Sub DisconnectFromDiskError()

    End Interface

    Friend Interface IDbCustomer
        Function AreConditionsStillAcceptable() As Boolean
    End Interface

    Friend Interface IEiidManager
        Function io_gGetEiidFromFile(ByVal file As IXTETO.general.CAccessor) As CEIID
    End Interface

    Friend Interface ITryer
        Function Execute_try(ByVal db As CDataBase) As IXTETO.general.ETryOpenResult
        ''' <summary>
        ''' Declared as the Default property, so for an ITryer t the check can be written t(db).
        ''' </summary>
        Default ReadOnly Property p_bIsVallid(ByVal db As CDataBase) As Boolean
    End Interface

End Namespace
