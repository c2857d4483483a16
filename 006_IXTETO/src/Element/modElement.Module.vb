Option Strict On
Option Explicit On 

Imports System.IO
Imports System.Data
Imports IXTETO.General
Imports IXTETO.Storage
Imports IXTETO.Parser
Imports IXTETO.Math
Imports IXTETO.Calc

Namespace Element
''' <summary>
''' Members of a Module are shared, so the counters and the change id below have one copy for the
''' whole process.
''' </summary>
Friend Module modElement
    'Session header synching. used in the following code so we don't change records not initialized by session
    Friend Const k_idSessionHeaderSynched_NotInitialized As Integer = -1
    ''' <summary>
    ''' Second sentinel for the session header sync id, kept apart from NotInitialized (-1).
    ''' </summary>
    Friend Const k_idSessionHeaderSynched_JustCreated As Integer = -2

    Friend Const k_sCheckStateType_ElementTree_UserRoot As String = "ElementTree_UserRoot"

    Friend Const k_uidEt_Empty As Long = 0

    Friend Const k_sEt_Folder As String = "Folder"
    Friend Const k_sEt_System As String = "System"
    ''' <summary>
    ''' These are the same numbers as ECompFieldIds.ShortName and XId. IsReservedFid reports both as
    ''' reserved.
    ''' </summary>
    Friend Const k_fidEnum_InitialDb As Integer = 299494833
    Friend Const k_sfieldEnum_InitialDb As String = "InitialDb"
    Friend Const k_fidEnum_InitialId As Integer = 299494834
    Friend Const k_sfieldEnum_InitialId As String = "InitialId"
    ''' <summary>
    ''' Index and ParentList sit just below the first EPredefinedPropertyIDs value (123000002).
    ''' IsReservedFid covers these two ids but none of the predefined ones.
    ''' </summary>
    Friend Const k_fid_ElementType_Index As Integer = 123000000
    Friend Const k_fid_ElementType_ParentList As Integer = 123000001
    Friend Const k_sfield_Folder_Contents As String = "contents"
    Friend Const k_uidEt_Folder As Long = 43955575743L
    Friend Const k_uidEt_System As Long = 1
    Friend Const k_uidEt_Null As Long = 346796364
    Friend Const k_uidEnum_Null As Long = 223543409089085465L
    Friend Const k_uidEnum_Empty As Long = 0
    Friend Const k_fid_Empty As Integer = 0
    Friend Const k_fidKey As Integer = 998989899
    Friend Const k_iTitleStringLen As Integer = 100
    Friend Const k_sField_System_Roots As String = "Roots"
    Friend Const k_sField_System_DataDictionaryLocker As String = "DDLocker"
    Friend Const k_sKey_UserManagerFolder As String = "k_sKey_UserManagerFolder"
    Friend Const k_sKey_UserManager As String = "k_sKey_UserManager"
    Friend Const k_sfield_UserManager_Users As String = "Users"
    Friend Const k_sfield_UserManager_EvaluationMachines As String = "EvalMachines"
    ''' <summary>
    ''' The string is "AllowNewUsersAtLogon" even though the constant's name reads Dissallow. Go by
    ''' the string.
    ''' </summary>
    Friend Const k_sfield_UserManager_DissallowNewUsersAtLogon As String = "AllowNewUsersAtLogon"
    Friend Const k_sfield_UserManager_DefaultUserWritePermissions As String = "uwpDefault"
    ''' <summary>
    ''' Numeric id of the folder contents field, paired with the name "contents" in
    ''' k_sfield_Folder_Contents.
    ''' </summary>
    Friend Const k_fid_Folder_Contents As Integer = 1
    Friend Const k_sEt_RefContainer As String = "RefContainer"
    Friend Const k_sDataType_ValueArray As String = "ValueArray"
    ''' <summary>
    ''' Container property ids run from -400000 to -398000 inclusive (base plus range), which is
    ''' what IsPropDefIdAContainerReference tests. Calculation ids start 5000 lower, at -405000, so
    ''' the two ranges don't overlap.
    ''' </summary>
    Friend Const k_fid_ContainerPropertyBase As Integer = -400000
    Friend Const k_fid_ContainerPropertyRange As Integer = 2000
    Friend Const k_fid_CalculationPropertyBase As Integer = -405000
    Friend Const k_fid_CalculationPropertyRange As Integer = 2000
    ''' <summary>
    ''' Grid pseudo-field ids run consecutively from -300000 down to -300006, apart from both the
    ''' container and calculation ranges.
    ''' </summary>
    Friend Const k_fid_Grid_RowCount As Integer = -300000
    Friend Const k_fid_Grid_FilteredList As Integer = -300001
    Friend Const k_fid_Grid_RowContext_Eiid As Integer = -300002
    Friend Const k_fid_Grid_RowContext_Grid As Integer = -300003
    Friend Const k_fid_Grid_RowContext_Page As Integer = -300004
    Friend Const k_fid_Grid_RowContext_RowAbove As Integer = -300005
    Friend Const k_fid_Grid_RowContext_Index As Integer = -300006
    Friend Const k_fidRef_Ref As Integer = 1676565665
    Friend Const k_uidEt_Ref As Long = 456765656654564545L
    Friend Const k_sfield_Ref_Ref As String = "Shortcut"
    Friend Const k_iElementFileHeaderLen As Integer = 22
    ''' <summary>
    ''' GetDefaultFieldValue returns these per data type. The boolean default is a Long, so a Bool
    ''' field defaults to a boxed Long 0, not a Boolean.
    ''' </summary>
    Friend Const k_iBooleanDefaultFieldValue As Long = 0
    Friend Const k_stringDateDefaultFieldValue As String = "#0:0:0#"
    Friend Const k_iDurationDefaultFieldValue As Long = 0
    Friend Const k_iEnumDefaultFieldValue As Long = 0
    Friend Const k_floatDefaultFieldValue As Double = 0
    Friend Const k_intDefaultFieldValue As Long = 0
    Friend Const k_stringDefaultFieldValue As String = ""

    '==================================================================================================================================================================================================================
    Friend k_iMaxNumUnusedDeletedRecords_Initial As Integer = 100

    ''' <summary>
    ''' Working limit, copied from the _Initial value when the module loads. Both are mutable
    ''' fields, so code can change the limit and put it back from
    ''' k_iMaxNumUnusedDeletedRecords_Initial.
    ''' </summary>
    Friend k_iMaxNumUnusedDeletedRecords As Integer = k_iMaxNumUnusedDeletedRecords_Initial

    '==================================================================================================================================================================================================================
    Private m_iLastChangeId As Integer = 0


    ''' <summary>
    ''' Running element count, moved up and down by IncElementCount and DecElementCount below.
    ''' </summary>
    Friend m_iElementCount As Integer = 0

    'Just used for debugging
    Friend m_iNumberOfEiidsInstanciated As Integer = 0
    Friend m_iNumDataGridsInstanciated As Integer = 0
    Friend m_iNumberOfDataBasesInstanciated As Integer = 0
    Friend m_iNumberOfRenderInfoInstanciated As Integer = 0
    Friend m_iNumberOfParasInstanciated As Integer = 0
    Friend m_iNumberOfSheetsInstancitated As Integer = 0
    Friend m_iNumberOfToolTipsInstanciated As Integer = 0
    Friend m_iNumberOfFloatingInstancitated As Integer = 0
    Friend m_iNumberMarginedInstanciated As Integer = 0
    Friend m_iNumberOfGenDlgs As Integer = 0

    Friend m_iNumberCliCnsInstanciate As Integer = 0
    Friend m_mutextNumberCliCnsInstanciate As New System.Threading.Mutex

    '==================================================================================================================================================================================================================
    Friend Function IsReservedFid(ByVal fid As Integer) As Boolean
        ' Reserved ids are zero, the element-type Index and ParentList ids, k_fidKey, k_fidCaption
        ' and the enum InitialDb/InitialId ids. For example, 299494834 gives True, but 123000002
        ' (EPredefinedPropertyIDs.ObjSource) gives False because it isn't listed. Or evaluates
        ' every term, which is harmless here since each term is a plain comparison.
        Return (fid = 0) Or _
            (fid = modElement.k_fid_ElementType_Index) Or _
            (fid = modElement.k_fid_ElementType_ParentList) Or _
            (fid = k_fidKey) Or _
            (fid = k_fidCaption) Or _
            (fid = k_fidEnum_InitialDb) Or _
            (fid = k_fidEnum_InitialId)
    End Function

    '==================================================================================================================================================================================================================
    Friend Sub GetCommitCmdStates( _
        ByVal eiid As CEIID, _
        ByRef bCommitableRows As Boolean, _
        ByRef bUncommitableRows As Boolean _
        )

        ' The two ByRef flags are only ever set to True here, never cleared, so the caller must
        ' start them at False. Calling this for several eiids ORs the results together. A Nothing
        ' or unoccupied eiid leaves both flags untouched.
        If eiid IsNot Nothing AndAlso eiid.p_bIsOccupied Then

            Dim bFieldsCommitted As Boolean = eiid.p_e(EElementFlags.FieldsCommitted)
            Dim bCalcsCommited As Boolean = eiid.p_e(EElementFlags.CalcsCommitted)
            ' For a commitable type, FieldsCommitted picks the direction. Committed fields can
            ' only make the element uncommitable (if it is a valid uncommit root). Uncommitted
            ' fields can only make it commitable (if it is a valid commit root).
            If eiid.p_et.p_bCommitable Then
                If bFieldsCommitted Then
                    If eiid.p_e.p_bVallidUncommitRoot Then bUncommitableRows = True
                Else
                    If eiid.p_e.p_bVallidCommitRoot Then bCommitableRows = True
                End If
            Else 'not commitable
                ' A non-commitable type can only offer uncommit, and only when its calculations
                ' are committed and the element is a valid uncommit root. It never sets
                ' bCommitableRows.
                If bCalcsCommited And eiid.p_e.p_bVallidUncommitRoot Then bUncommitableRows = True
            End If
        End If
    End Sub

    '==================================================================================================================================================================================================================
    Friend Function CompareMarkersAsLowerCaseNames(ByVal sM1 As String, ByVal sM2 As String) As Boolean
        ' Both markers pass through MarkerToName and are then lowered before comparing, so two
        ' markers differing only in letter case compare equal.
        Return (MarkerToName(sM1).ToLower = MarkerToName(sM2).ToLower)
    End Function

    '==================================================================================================================================================================================================================
    Friend Function MarkerToName(ByVal sMarker As String) As String
        Dim sName As String = ""
        ' Each character that fails IsValidLabelChar (with spaces allowed) is replaced by a space
        ' rather than dropped. The spaced string then goes to DeSpaceAndReCaseString with
        ' FirstUpper casing.
        For Each c As Char In sMarker.ToCharArray
            If IsValidLabelChar(c, EAllowSpaces.Yes) Then sName += CStr(c) Else sName += " "
        Next

        Return DeSpaceAndReCaseString(sName, ECaseChange.FirstUpper)
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Enum EPropIdCharacterization
        Field
        ParentObjectRef
        Calculation
        Unknown
    End Enum

    '------------------------------------------------------------------------------------------------------------------------------------------------------
    Friend Function AttemptFieldDefDataType(ByVal dt As calc.EDataType) As calc.EDataType
        ' Maps calc object types to the types a field definition stores: Obj becomes AggReference
        ' and ObjCollection becomes CompRefCol. Every other type passes through unchanged.
        Select Case dt
            Case calc.EDataType.Obj : Return calc.EDataType.AggReference
            Case calc.EDataType.ObjCollection : Return calc.EDataType.CompRefCol
            Case Else : Return dt
        End Select
    End Function

    '==================================================================================================================================================================================================================
    Friend Sub IncElementCount()
        ' Plain increment of the module-wide count. Calls to IncElementCount and DecElementCount
        ' must come in matching pairs for the count to return to its starting value.
        m_iElementCount += 1
    End Sub

    '==================================================================================================================================================================================================================
    Friend Sub DecElementCount()
        m_iElementCount -= 1
    End Sub

    '------------------------------------------------------------------------------------------------------------------------------------------------------
    'MakeNextChangeId
    Friend Function MakeNextChangeId() As Integer
        ' The counter starts at 0, so the first id returned is 1 and each later call returns one
        ' more. Because the initializer runs at module load, the sequence restarts with each
        ' process.
        m_iLastChangeId += 1
        Return m_iLastChangeId
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function MakeEnumDescription(ByVal en As CEnum, ByVal db As CDataBase) As String

        Dim sValue As String = ""

        ' Looks up the enum type by uid in the data dictionary, then the value inside it by
        ' m_nValue. A missing type or value yields a fixed message instead of a name, so callers
        ' get display text either way.
        Dim entEnumType As CEnumType = db.m_DataDictionary(en.m_uidEnum)
        If Not entEnumType Is Nothing Then
            Dim ev As CEnumVal = entEnumType(en.m_nValue)
            If Not ev Is Nothing Then
                sValue = ev.m_sName
            Else
                sValue = "Enum value does not exist."
            End If
        Else
            sValue = "Enum type does not exist."
        End If
        Return sValue
    End Function

    '==================================================================================================================================================================================================================
    Public Function bIsOccupied(ByVal eiid As CEIID) As Boolean

        If eiid Is Nothing Then Return False 'The etParent in the root record.

        Return eiid.p_bIsOccupied
    End Function

    '==================================================================================================================================================================================================================
    Public Function IsPropDefIdAContainerReference(ByVal fidPropDef As Integer) As Boolean
        ' Both ends are inclusive. For example, -400000, -398001 and -398000 are inside, while
        ' -400001 and -397999 are outside.
        Return (fidPropDef >= modElement.k_fid_ContainerPropertyBase) And (fidPropDef <= modElement.k_fid_ContainerPropertyBase + modElement.k_fid_ContainerPropertyRange)
    End Function

    '==================================================================================================================================================================================================================
    Friend Function PropDefToFieldDef(ByVal pd As IPropDef) As CFieldDef
        ' This is an exact type check: an object of a class derived from CFieldDef gives Nothing,
        ' as does a Nothing input, and neither case throws. IFieldToField and ObjDefToElementType
        ' below follow the same rule.
        If (pd Is Nothing) OrElse pd.GetType IsNot GetType(CFieldDef) Then Return Nothing
        Return CType(pd, CFieldDef)
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------------------------
    'Convert the interface to an object.
    Friend Function IFieldToField(ByVal f As IField) As CField
        If (f Is Nothing) OrElse f.GetType IsNot GetType(CField) Then Return Nothing
        Return CType(f, CField)
    End Function

    '==================================================================================================================================================================================================================
    Friend Function ObjDefToElementType(ByVal od As IObjDef) As CElementType
        If (od Is Nothing) OrElse od.GetType IsNot GetType(CElementType) Then Return Nothing
        Return CType(od, CElementType)
    End Function

    '==================================================================================================================================================================================================================
    Public Function bIsNothingOrEmpty(ByVal eiid As CEIID) As Boolean
        ' Nothing counts as empty, so callers need no separate null check.
        If eiid Is Nothing Then Return True
        Return eiid.p_bEmpty
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------------------------
    ' Returns the default value for a field definition.
    '------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function GetDefaultFieldValue(ByVal db As CDataBase, ByVal pd As CFieldDef) As Object
        ' pd must not be Nothing, since its p_dt chooses the default. AggReference and both
        ' CompRef types return the database's own m_eiidEmpty object, so every caller shares that
        ' one instance rather than getting a new one.
        Select Case pd.p_dt
            Case calc.EDataType.AggReference : Return db.m_eiidEmpty
            Case calc.EDataType.CompRefCol, calc.EDataType.CompRefSolo : Return db.m_eiidEmpty
            Case calc.EDataType.Str : Return k_stringDefaultFieldValue
            Case calc.EDataType.D8 : Return CDate(k_stringDateDefaultFieldValue)
            Case calc.EDataType.Float : Return k_floatDefaultFieldValue
            Case calc.EDataType.Int : Return k_intDefaultFieldValue
            Case calc.EDataType.Duration : Return System.TimeSpan.FromTicks(k_iDurationDefaultFieldValue)
            Case calc.EDataType.Bool : Return k_iBooleanDefaultFieldValue
            Case calc.EDataType.Blob
                ' A Blob default is m_iFixedDataLen zero bytes. For example, a length of 4 gives
                ' iLast 3 and bytes(0) to bytes(3), while a length of 0 gives iLast -1 and an
                ' empty array.
                Dim iLast As Integer = pd.m_iFixedDataLen - 1
                Dim bytes(iLast) As Byte
                For i As Integer = 0 To iLast
                    bytes(i) = 0
                Next
                Return bytes

            Case calc.EDataType.Enumeration
                'Defaults to zero.
                Dim en As New CEnum(pd.p_uidEnum, 0)
                Return en
            Case Else

                ' A data type not listed above calls gStop and then returns Nothing.
                gStop()
                Return Nothing
        End Select
    End Function

    '==================================================================================================================================================================================================================
    Public Sub WriteStringToClipboard(ByVal db As CDataBase, ByVal sText As String)
        ' Only the Text format goes on a new DataObject, which is then handed to the clipboard.
        ' Windows Forms clipboard calls need an STA thread.
        Dim dobj As New DataObject

        'place value array and text in it
        dobj.SetData(DataFormats.Text, False, sText)

        'place the dataobject on the clipboard
        Clipboard.SetDataObject(dobj)
    End Sub

    '==================================================================================================================================================================================================================
    Public Sub WriteValueArrayToBw(ByVal db As CDataBase, ByVal bw As BinaryWriter, ByVal aValues As CValueString(,))

        'get dimensions of value array
        Dim iRowCount As Integer = aValues.GetLength(0)
        ' Dimension 0 is rows and dimension 1 is columns.
        Dim iColCount As Integer = aValues.GetLength(1)

        'write dims to disk
        bw.Write(iRowCount)
        ' The row count and then the column count go out as two Int32 values ahead of the cells.
        ' ReadValueArrayFromBr reads them back in this same order.
        bw.Write(iColCount)

        'write all values to disk
        For iRow As Integer = 0 To iRowCount - 1
            For iCol As Integer = 0 To iColCount - 1
                ' Cells go out row by row, left to right. Every cell must be non-Nothing, because
                ' WritetoBw is called on it.
                aValues(iRow, iCol).WritetoBw(db, bw)
            Next iCol
        Next iRow

    End Sub

    '==================================================================================================================================================================================================================
    Public Function ReadValueArrayOfStringsFromString(ByVal db As CDataBase, ByVal sText As String) As CValueString(,)

        ' Parses tab-separated cells and CR-separated lines in two passes: the first sizes the
        ' array from the delimiters and the second fills it. The result is indexed (column, row),
        ' the reverse of the (row, column) order the binary reader and writer use.
        Dim iRowCount As Integer = 0
        Dim iColCount As Integer = 0
        Dim zchDelimeters() As Char
        Dim szCurrent As SText = New SText(sText)
        szCurrent.AdvanceTo(CChar(ControlChars.Tab))

        ' Both delimiters are searched for at once. LF is not a delimiter, and the fill pass drops
        ' it as a control character.
        ReDim zchDelimeters(1)
        zchDelimeters(0) = CChar(ControlChars.Cr)
        zchDelimeters(1) = CChar(ControlChars.Tab)

        'cycle thru the data to get size of array of values
        Dim iCol As Integer
        Dim iRow As Integer
        Dim iMaxColCount As Integer = 0
        Dim iMaxRowCount As Integer = 0

        iColCount = 0
        ' In this pass iCol is a character index into sText, not a column number.
        iMaxRowCount = 0
        iMaxColCount = 0
        iCol = 0

        While (True)
            'find next delimeter
            iCol = sText.IndexOfAny(zchDelimeters, iCol)

            'if no more delimeters left, exit
            If iCol = -1 Then
                Exit While
            End If

            'check for delimeter type
            Select Case sText.Chars(iCol)

                Case ControlChars.Cr

                    ' A CR counts a new row unless it is the last character, or it is followed by
                    ' an LF that ends the string. So one trailing line break adds no empty row: in
                    ' "a" & Cr & Lf, the CR sits at index 1, which is length minus 2, and nothing
                    ' is counted.
                    If Not (iCol = sText.Length() - 1) Then

                        'handle cells delimeted by <cr><lf> pair
                        If Not ((iCol = sText.Length() - 2) And sText.Chars(iCol + 1) = ControlChars.Lf) Then
                            iMaxRowCount += 1
                        End If
                    End If
                    ' The column count restarts at each CR, so iMaxColCount ends up as the largest
                    ' number of tabs on any one line.
                    iColCount = 0

                Case ControlChars.Tab

                    iColCount += 1
                    If (iMaxColCount < iColCount) Then
                        iMaxColCount = iColCount
                    End If

            End Select

            ' Stepping past the delimiter just found keeps IndexOfAny from returning it again.
            iCol += 1

        End While

        'build array
        Dim aValues(iMaxColCount, iMaxRowCount) As CValueString

        'read values from string
        Dim sInputString As String = ""
        ' The array's upper bounds equal the counts. For "a" Tab "b" Cr Lf "c" Tab "d", the first
        ' pass finds one tab per line and one counted CR, giving a 2 by 2 array.
        iCol = 0
        iColCount = 0
        iRowCount = 0
        ' Characters build up sInputString until a delimiter stores it in the current cell: a tab
        ' moves one cell right, and a CR moves to column 0 of the next row. The loop ends at the
        ' end of the string, after storing the pending text, or when the indices pass the array
        ' bounds.
        While iColCount <= iMaxColCount And iRowCount <= iMaxRowCount
            ' Each step creates a fresh empty CValueString for the current cell, and text is
            ' stored only at a delimiter or at the end. Cells past the last tab of a line shorter
            ' than the widest are never reached and stay Nothing.
            aValues(iColCount, iRowCount) = New CValueString(Nothing, "")
            If iCol < sText.Length() Then

                Select Case sText.Chars(iCol)

                    Case CChar(ControlChars.Cr)

                        'read cell value
                        aValues(iColCount, iRowCount).m_sVal = sInputString

                        sInputString = ""
                        iColCount = 0
                        iRowCount += 1

                    Case CChar(ControlChars.Tab)

                        'read cell value
                        aValues(iColCount, iRowCount).m_sVal = sInputString

                        sInputString = ""
                        iColCount += 1
                    Case Else

                        ' Other control characters, such as the LF of a CR LF pair, are left out
                        ' of the cell text.
                        If Not Char.IsControl(sText.Chars(iCol)) Then
                            sInputString += CStr(sText.Chars(iCol))
                        End If

                End Select

            Else
                ' At the end of the string the pending text goes into the current cell. Finishing
                ' the example: "a", "b" and "c" went to (0,0), (1,0) and (0,1), and "d" lands in
                ' (1,1).
                aValues(iColCount, iRowCount).m_sVal = sInputString
                Exit While
            End If

            iCol += 1

        End While

        Return aValues

    End Function

    '==================================================================================================================================================================================================================
    Public Function ReadValueArrayFromBr(ByVal db As CDataBase, ByVal br As BinaryReader) As CValueString(,)
        ' The counts are read in the order WriteValueArrayToBw wrote them. A count of 0 gives an
        ' upper bound of -1, which makes that dimension empty.
        Dim iRowCount As Integer = br.ReadInt32
        Dim iColCount As Integer = br.ReadInt32

        Dim aValues(iRowCount - 1, iColCount - 1) As CValueString

        'read all values from disk
        For iRow As Integer = 0 To iRowCount - 1
            For iCol As Integer = 0 To iColCount - 1
                ' Each cell is read by the CValueString constructor straight from the stream, row
                ' by row, in the order it was written.
                aValues(iRow, iCol) = New CValueString(db, br)
            Next iCol
        Next iRow

        Return aValues
    End Function

    '==================================================================================================================================================================================================================
    Public Sub PuValueArrayIntoDataObject(ByVal db As CDataBase, ByVal aValues As CValueString(,), ByVal dobj As IDataObject)
        ' The clipboard format is registered under the type name of CBufer_ValueArray.
        ' ReadValueArrayFromClipboar and IsValueArrayOnClipboard look it up by the same name, so
        ' all three must agree.
        Dim dfValueArray As DataFormats.Format = DataFormats.GetFormat(GetType(CBufer_ValueArray).ToString)

        Dim ms As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(ms)

        WriteValueArrayToBw(db, bw, aValues)

        Dim lengthBuffer As Integer = CType(ms.Length, Integer)
        Dim buffer(lengthBuffer) As Byte
        ' Writing left the stream position at the end, so it is moved back to 0 first. Without
        ' this, Read would copy nothing.
        ms.Seek(0, SeekOrigin.Begin)
        ms.Read(buffer, 0, lengthBuffer)

        Dim buferOfValueArray As New CBufer_ValueArray(buffer)

        ' The bytes are wrapped in CBufer_ValueArray and stored without auto conversion under the
        ' registered format name.
        dobj.SetData(dfValueArray.Name, False, buferOfValueArray)

    End Sub

    '==================================================================================================================================================================================================================
    Public Sub WriteValueArrayToClipboard(ByVal db As CDataBase, ByVal aValues As CValueString(,))
        ' Only the binary value-array format goes on this DataObject, with no Text format
        ' alongside it.
        Dim dobj As New DataObject

        'place value array and text in it
        PuValueArrayIntoDataObject(db, aValues, dobj)

        'place the dataobject on the clipboard
        Clipboard.SetDataObject(dobj)
    End Sub

    '==================================================================================================================================================================================================================
    Friend Function IsEiidNotEmpty(ByVal eiid As CEIID) As Boolean
        Return (Not (eiid Is Nothing)) AndAlso (Not eiid.p_bEmpty)
    End Function

    '==================================================================================================================================================================================================================
    Friend Function IsEiidEmptyOrNothing(ByVal eiid As CEIID) As Boolean
        ' Gives the same result as bIsNothingOrEmpty, and IsEiidNotEmpty above is its negation.
        Return (eiid Is Nothing) OrElse eiid.p_bEmpty
    End Function
    '==================================================================================================================================================================================================================
    Friend Function IsEiidLoaded(ByVal eiid As CEIID) As Boolean
        ' A Nothing eiid gives False here and in IsEiidOccupied, so neither needs a prior null
        ' check.
        Return (eiid IsNot Nothing) AndAlso (eiid.p_bIsLoaded)
    End Function
    '==================================================================================================================================================================================================================
    Friend Function IsEiidOccupied(ByVal eiid As CEIID) As Boolean
        Return (eiid IsNot Nothing) AndAlso (eiid.p_bIsOccupied)
    End Function

    '==================================================================================================================================================================================================================
    Friend Function ReadValueArrayFromTextOnClipboard(ByVal db As CDataBase) As CValueString(,)

        'get reference to the clipboard
        Dim dobj As IDataObject = Clipboard.GetDataObject

        ' Returns Nothing both when there is no data object and when it holds no Text data.
        If dobj Is Nothing Then
            Return Nothing
        End If

        'try and pull out textual array, if present
        If dobj.GetDataPresent(DataFormats.Text) Then

            Dim data As Object = dobj.GetData(DataFormats.Text)
            Dim sCbText As String = CType(data, String)
            ' If the text comes back as Nothing, gAssert reports it and the method falls through
            ' to return Nothing.
            gAssert((sCbText IsNot Nothing), "")

            If sCbText IsNot Nothing Then

                'read values from text string
                Dim aValues As CValueString(,) = ReadValueArrayOfStringsFromString(db, sCbText)

                'return array of values
                Return aValues
            End If
        End If
        Return Nothing

    End Function

    '==================================================================================================================================================================================================================
    Friend Function ReadValueArrayFromClipboar(ByVal db As CDataBase) As CValueString(,)

        'get storage format for value array, if value area is in current clipboard, read it
        Dim dfValueArray As DataFormats.Format = DataFormats.GetFormat(GetType(CBufer_ValueArray).ToString)
        Dim dobj As IDataObject = Clipboard.GetDataObject

        'In terminal server mode sometimes no dataobject is returned.
        If dobj IsNot Nothing AndAlso dobj.GetDataPresent(dfValueArray.Name) Then

            ' The data must come back as a CBufer_ValueArray. Its byte buffer is then read with
            ' ReadValueArrayFromBr, reversing what PuValueArrayIntoDataObject wrote.
            Dim data As Object = dobj.GetData(dfValueArray.Name)
            Dim bva As CBufer_ValueArray = CType(data, CBufer_ValueArray)
            gAssert((bva IsNot Nothing), "")

            If bva IsNot Nothing Then
                ' The stream wraps the buffer at position 0, so the row count is the first value
                ' read.
                Dim ms As New IO.MemoryStream(bva.m_buffer)
                Dim br As New IO.BinaryReader(ms)

                Dim aValues As CValueString(,) = ReadValueArrayFromBr(db, br)

                'return array of values
                Return aValues
            End If
        End If
        Return Nothing
    End Function

    '==================================================================================================================================================================================================================
    Friend Function IsValueArrayOnClipboard() As Boolean
        Return IsDataformatOnClipboard(GetType(CBufer_ValueArray).ToString)
    End Function

    '==================================================================================================================================================================================================================
    Friend Function IsTextOnClipboard() As Boolean
        Return IsDataformatOnClipboard(DataFormats.Text)
    End Function

    '==================================================================================================================================================================================================================
    Friend Function IsDataformatOnClipboard(ByVal sFormat As String) As Boolean

        ' Checks that GetData returns something rather than calling GetDataPresent, so a format
        ' counts only if its data can actually be retrieved.
        Dim dfValueArray As DataFormats.Format = DataFormats.GetFormat(sFormat)
        Dim dobj As DataObject = CType(Clipboard.GetDataObject, DataObject)

        Return (Not dobj Is Nothing) AndAlso (Not dobj.GetData(dfValueArray.Name) Is Nothing)
    End Function

    '==================================================================================================================================================================================================================
    Friend Function IsElementsOnClipboard() As Boolean
        ' Element lists use a format named after CBufer_ElementImgList, the same naming scheme as
        ' value arrays.
        Return IsDataformatOnClipboard(GetType(CBufer_ElementImgList).ToString)
    End Function

    Friend gnLogLevelRecFile As ell = ell.Verbose

    ''' <summary>
    ''' Cuts the string at its first Nothing character, so "ab" & ChrW(0) & ChrW(0) gives "ab".
    ''' </summary>
    Friend Function EnsureEndWithNothing(ByVal s As String) As String
        ' Nothing gives an empty string, a string without ChrW(0) comes back unchanged, and a
        ' string starting with ChrW(0) gives an empty string.
        If s Is Nothing Then Return ""
        Dim i As Integer = s.IndexOf(ChrW(0))
        If i >= 0 Then Return s.Substring(0, i)
        Return s
    End Function

End Module

End Namespace
