Option Strict On
Option Explicit On 
Imports IXTETO.General

Namespace Element
Friend Module [global]
    Friend Const k_idNullUser As Integer = -1
    Friend Const k_iNullGlobalFieldID As Integer = -1
    Friend Const k_iElementRecHeaderLen As Integer = 120

    Friend g_bPass1 As Boolean

    ''' <summary>
    ''' A composition path uses a backslash between its parts.
    ''' </summary>
    Friend Const k_sCompositionPathSeparator As String = "\"
    Friend Const k_sElementType_Null As String = "NullElementType"
    Friend Const k_sEnumType_Null As String = "NullEnumType"
    Friend Const k_sNullDate As String = "#0:0:0#"
    Friend Const k_sCedType_Element As String = "Element"
    Friend Const k_sCedType_CompField As String = "CompField"
    Friend Const k_i16RecordFieldCorruptionCheck As Short = 6996
    Friend Const k_i16RecordTypeCheck_Free As Short = 4321
    ''' <summary>
    ''' The free and occupied check values are different, so a record's type marker can tell the two
    ''' states apart.
    ''' </summary>
    Friend Const k_i16RecordTypeCheck_Occupied As Short = 12345
    Friend Const k_sDefaultKeyMarker As String = "Title"
    Friend Const k_fidCaption As Integer = 948347333

    ''' <summary>
    ''' Starts at -1, the same value as k_idNullUser, so the local user counts as the null user
    ''' until something assigns it.
    ''' </summary>
    Friend g_iLocalUser As Integer = -1
    Friend g_iNextElementInterest As Integer = 1
    Friend g_i32FileManagerFileFormatVersion As Integer = 24
    Friend g_sTemplateFileExtension As String = "ddt"
    Friend g_sDataDictSemFileExtension As String = "dds"
    Friend g_sDataDictionarySideFile As String = "TypeDefs.bin"
    Friend g_sDirtyRecordSideFile As String = "DirtyRecord.txt"
    Friend g_sDataBaseSignPostSemaphoreFileExtension As String = "rps"
    Friend g_sDataBaseWriteSemaphoreFileExtension As String = "rhs"
    ''' <summary>
    ''' Converts the same text as k_sNullDate, which keeps the Date form and the string form of the
    ''' null date in step.
    ''' </summary>
    Friend k_datatiemNull As Date = CDate("#0:0:0#")

    '==================================================================================================================================================================================================================
    Public Function gDataTypeToStorageType(ByVal eDT As calc.EDataType) As EStorageType
        ' Several data types share one storage type. Both composition reference kinds become
        ' EiidCompRef. Enumeration, Int, Bool and Duration all become Int. Err and Str both become
        ' FixedLengthString. For example, a Bool value is stored as an Int.
        Select Case eDT
            Case calc.EDataType.D8 : Return EStorageType.D8
            Case calc.EDataType.AggReference : Return EStorageType.EiidAgrRef
            Case calc.EDataType.CompRefSolo : Return EStorageType.EiidCompRef
            Case calc.EDataType.CompRefCol : Return EStorageType.EiidCompRef
            Case calc.EDataType.Enumeration : Return EStorageType.Int
            Case calc.EDataType.Err : Return EStorageType.FixedLengthString
            Case calc.EDataType.Float : Return EStorageType.Float
            Case calc.EDataType.Str : Return EStorageType.FixedLengthString
            Case calc.EDataType.Int, calc.EDataType.Bool, calc.EDataType.Duration : Return EStorageType.Int
            Case calc.EDataType.Blob : Return EStorageType.Blob
            Case Else
                ' Any data type not listed reaches gStop. If gStop returns, the function leaves
                ' the Select without a Return, so it yields the default EStorageType value.
                gStop()
        End Select
    End Function

End Module
End Namespace
