' Shared helpers for the calculation layer. It holds the built-in function name strings and maps
' EDataType onto calculation types. The "_tr" conversions fall back to defaults instead of
' throwing, while a few "_re" casts raise Exception_TermResolutionError. Terms round-trip through
' strings in two steps: TermToString writes a term with WriteToBw and turns the bytes into text
' with gBufferToString, and StringToTerm reverses this with gStringToBuffer and gBrGetTerm, which
' dispatches on a leading Int32 type tag. Module-wide state is the calc singleton, a resolve-cycle
' counter, operator icons and month names; the module constructor fills the icons and month names
' once, before the module is first used.
Imports System.Drawing.Drawing2D
Imports RegVerLib
Imports IXTETO.General.modGeneral
Imports IXTETO.general.CSOSCollector
Imports IXTETO.general
Imports IXTETO.Element.modElement
Imports IXTETO.calc.modCalc
Imports IXTETO.Element
Imports IXTETO.calc.CCalcSngtn
Imports IXTETO.calc.CFunction.EFunctionType
Imports IXTETO.calc.CTerm


Namespace calc
Friend Module modCalc

    ''' <summary>
    ''' Built-in function names by their string value; trigonometric and hyperbolic names come
    ''' first.
    ''' </summary>
    Friend Const k_sFunc_Abs As String = "Abs"
    Friend Const k_sFunc_ACos As String = "ACos"
    Friend Const k_sFunc_Acosh As String = "Acosh"
    Friend Const k_sFunc_ASin As String = "ASin"
    Friend Const k_sFunc_Asinh As String = "Asinh"
    Friend Const k_sFunc_ATan As String = "ATan"
    Friend Const k_sFunc_ATan2 As String = "ATan2"
    Friend Const k_sFunc_Atanh As String = "Atanh"
    Friend Const k_sFunc_Cos As String = "Cos"
    Friend Const k_sFunc_Cosh As String = "Cosh"
    Friend Const k_sFunc_Sin As String = "Sin"
    Friend Const k_sFunc_Sinh As String = "Sinh"
    Friend Const k_sFunc_Tan As String = "Tan"
    Friend Const k_sFunc_Tanh As String = "Tanh"


    ''' <summary>
    ''' Constant names and their string values differ here: k_sFunc_Highest holds "Max" and
    ''' k_sFunc_Lowest holds "Min", while the list variants below use the strings "Highest" and
    ''' "Lowest".
    ''' </summary>
    Friend Const k_sFunc_Highest As String = "Max"
    Friend Const k_sFunc_Lowest As String = "Min"
    Friend Const k_sFunc_Contains As String = "Contains"
    Friend Const k_sFunc_Sort As String = "Sort"
    Friend Const k_sFunc_Filter As String = "Filter"
    Friend Const k_sFunc_Count As String = "Count"
    Friend Const k_sFunc_ListHighest As String = "Highest"
    Friend Const k_sFunc_ListLowest As String = "Lowest"
    Friend Const k_sFunc_ListMean As String = "Mean"
    Friend Const k_sFunc_ListMedian As String = "Median"
    Friend Const k_sFunc_Member As String = "Member"
    Friend Const k_sFunc_MemberHighest As String = "MemberHighest"
    Friend Const k_sFunc_MemberLowest As String = "MemberLowest"
    Friend Const k_sFunc_ListRms As String = "Rms"
    Friend Const k_sFunc_ListSum As String = "Sum"
    Friend Const k_sFunc_Unique As String = "Unique"

    Friend Const k_sFunc_GetDate As String = "GetDate"

    Friend Const k_sFunc_FromDays As String = "FromDays"
    Friend Const k_sFunc_FromHours As String = "FromHours"
    Friend Const k_sFunc_FromMinutes As String = "FromMinutes"
    Friend Const k_sFunc_GetMonth As String = "GetMonth"
    Friend Const k_sFunc_GetMonthDay As String = "GetMonthDay"

    Friend Const k_sFunc_Now As String = "Now"
    Friend Const k_sFunc_FromSeconds As String = "FromSeconds"

    Friend Const k_sFunc_GetWeekDay As String = "GetWeekDay"
    Friend Const k_sFunc_FromWeeks As String = "FromWeeks"

    Friend Const k_sFunc_GetYear As String = "GetYear"

    Friend Const k_sFunc_Deg As String = "Deg"
    Friend Const k_sFunc_Exp As String = "Exp"
    Friend Const k_sFunc_Factorial As String = "Factorial"
    Friend Const k_sFunc_Int As String = "Int"
    Friend Const k_sFunc_IsPositive As String = "IsPositive"
    Friend Const k_sFunc_Ln As String = "Ln"
    Friend Const k_sFunc_Log As String = "Log"
    Friend Const k_sFunc_Log10 As String = "Log10"
    Friend Const k_sFunc_Mod As String = "Mod"
    Friend Const k_sFunc_Rad As String = "Rad"
    Friend Const k_sFunc_RoundDown As String = "RoundDown"
    Friend Const k_sFunc_RoundUp As String = "RoundUp"
    Friend Const k_sFunc_Sign As String = "Sign"
    Friend Const k_sFunc_Sqrt As String = "Sqrt"
    Friend Const k_sFunc_Truncate As String = "Truncate"

    Friend Const k_sFunc_FormatDateTime As String = "FormatDateTime"
    Friend Const k_sFunc_FormatDuration As String = "FormatDuration"
    Friend Const k_sFunc_FormatFlag As String = "FormatFlag"
    Friend Const k_sFunc_FormatNumber As String = "FormatNumber"
    Friend Const k_sFunc_ToText As String = "ToText"
    Friend Const k_sFunc_ToUpper As String = "ToUpper"

    Friend Const k_sFunc_If As String = "If"
    Friend Const k_sFunc_Not As String = "Not"

    Friend Const k_sFunc_Left As String = "Left"
    Friend Const k_sFunc_Mid As String = "Mid"
    Friend Const k_sFunc_Right As String = "Right"
    Friend Const k_sFunc_Len As String = "Len"
    Friend Const k_sFunc_ToLower As String = "ToLower"


    Friend g_uidEnumListSummaryType As Long
    Friend g_count As Integer = 1

    ''' <summary>
    ''' Single shared instance; IsValidLabel asks it whether a label collides with a function name.
    ''' </summary>
    Friend g_CalcSngtn As New CCalcSngtn

    ''' <summary>
    ''' Last id handed out by GetResolveCycleId; it starts at 0, so that function never returns 0.
    ''' </summary>
    Friend g_idNextResolveCycleId As Integer = 0

    ''' <summary>
    ''' Passes Nothing through instead of calling Clone on a null reference.
    ''' </summary>
    Friend Function CloneTerm(ByVal term As CTerm) As CTerm
        If term Is Nothing Then Return Nothing Else Return term.Clone
    End Function

    Friend Const k_ReservedWord_Context As String = "Context"
    ''' <summary>
    ''' Separator between the type, lo and hi parts of an object address, as built by
    ''' CombineElementTypeLoAndHiIntoRefAddress and split by BrakeDownObjAddress.
    ''' </summary>
    Friend Const k_charObjAdressSeparator As Char = ","c

    ''' <summary>
    ''' CDown_EnumVal reports this as its relationship type, so CDown.CompareTo treats any two
    ''' enum-value steps as the same kind.
    ''' </summary>
    Friend Const k_sRelType_EnumVal As String = "EnumVal"


    ''' <summary>
    ''' Returns the ghost definition of od, or Nothing when od is Nothing.
    ''' </summary>
    Friend Function GetGhost(ByVal od As IObjDef) As IObjDef
        If Not od Is Nothing Then
            od = od.p_odGhost
        End If
        Return od

    End Function

    ''' <summary>
    ''' Null-aware term equality: exactly one Nothing gives False, two Nothings give True, and only
    ''' two real terms reach IsSameAs.
    ''' </summary>
    Public Function CompareTerms(ByVal t1 As CTerm, ByVal t2 As CTerm) As Boolean
        If t1 Is Nothing Xor t2 Is Nothing Then Return False
        If t1 Is Nothing AndAlso t2 Is Nothing Then Return True

        Return t1.IsSameAs(t2)


    End Function

    ''' <summary>
    ''' Chooses the icon set in GetIconImgIndexFromFieldType.
    ''' </summary>
    Public Enum EPropertyHardness
        Hard
        Soft
    End Enum

    ''' <summary>
    ''' Serializes a term into an in-memory stream and returns its bytes as text; a Nothing term, or
    ''' one that writes no bytes, yields "".
    ''' </summary>
    Friend Function TermToString(ByVal term As CTerm) As String
        Dim ms As System.IO.MemoryStream
        Dim bw As System.IO.BinaryWriter
        Dim buf() As Byte
        Dim s As String

        TermToString = ""
        If Not term Is Nothing Then
            ms = New System.IO.MemoryStream
            bw = New System.IO.BinaryWriter(ms)
            term.WriteToBw(bw)
            If ms.Length > 0 Then
                ReDim buf(CInt(ms.Length) - 1)
                ' Writing left the position at the end of the stream, so it must be rewound before
                ' the bytes can be read back.
                ms.Position = 0
                ms.Read(buf, 0, CInt(ms.Length))
                s = gBufferToString(buf)
                Return s
            End If
        End If

    End Function

    ''' <summary>
    ''' Inverse of TermToString: it decodes the text to bytes and rebuilds the term with gBrGetTerm.
    ''' Nothing or an empty buffer gives Nothing.
    ''' </summary>
    Friend Function StringToTerm(ByVal sBinTerm As String, ByVal env As IEnv) As CTerm
        Dim br As System.IO.BinaryReader
        Dim ms As System.IO.MemoryStream
        Dim SavedObjRef As CTerm
        Dim bu() As Byte

        SavedObjRef = Nothing
        bu = gStringToBuffer(sBinTerm)
        If Not bu Is Nothing AndAlso bu.Length > 0 Then
            ms = New System.IO.MemoryStream(bu)
            br = New System.IO.BinaryReader(ms)
            Try
                ' A truncated buffer surfaces as EndOfStreamException, which is an IOException and
                ' so yields Nothing; other exception types propagate to the caller.
                SavedObjRef = gBrGetTerm(env, br)
            Catch ex As System.IO.IOException
                SavedObjRef = Nothing
            End Try
        End If
        Return SavedObjRef

    End Function


    ''' <summary>
    ''' False for Nothing and for objects flagged Invallid; True otherwise.
    ''' </summary>
    Public Function IsObjectVallidAndNonNothing(ByVal obj As IObj) As Boolean
        If obj Is Nothing Then Return False
        If obj.p_IsFlagSet(EObjFlags.Invallid) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Treats EDataType as a bit set and is True when dt shares at least one bit with the mask dtm.
    ''' </summary>
    Friend Function gIsDTSet(ByVal dt As EDataType, ByVal dtm As EDataType) As Boolean
        Return (dt And dtm) > 0
    End Function

    ''' <summary>
    ''' Collapses reference kinds onto plain object kinds: single references become Obj and
    ''' reference collections become ObjCollection. All other types pass through unchanged.
    ''' </summary>
    Friend Function ConvertDataTypeToCalcOnlyDataType(ByVal dt As EDataType) As EDataType
        Select Case dt
            Case EDataType.AggReference, EDataType.CompRefSolo
                Return EDataType.Obj
            Case EDataType.CompRefCol
                Return EDataType.ObjCollection
            Case Else
                Return dt
        End Select
    End Function

    Public Enum ECalcDataType
        None
        Int
        Number
        [Date]
        Duration
        Obj
        ObjList
        ValueList
        [Boolean]
        [String]
    End Enum


    ''' <summary>
    ''' Maps storage types onto the coarser calculation types. Enumeration and Float both become
    ''' Number while Int stays separate, and any type not listed, including none, gives None.
    ''' </summary>
    Friend Function ToCalcType(ByVal dt As EDataType) As ECalcDataType
        Select Case dt
            Case EDataType.AggReference, EDataType.CompRefSolo, EDataType.Obj
                Return ECalcDataType.Obj
            Case EDataType.CompRefCol, EDataType.ObjCollection
                Return ECalcDataType.ObjList
            Case EDataType.Bool
                Return ECalcDataType.Boolean
            Case EDataType.D8
                Return ECalcDataType.Date
            Case EDataType.Duration
                Return ECalcDataType.Duration
            Case EDataType.Enumeration, EDataType.Float
                Return ECalcDataType.Number
            Case EDataType.Int
                Return ECalcDataType.Int
            Case EDataType.Str
                Return ECalcDataType.String
            Case EDataType.ValueCollection
                Return ECalcDataType.ValueList
            Case Else
                Return ECalcDataType.None

        End Select


    End Function

    ''' <summary>
    ''' Tolerant conversion that never lets a conversion error escape. Nothing, a Boolean, or a
    ''' value CDbl rejects all give 0, so "abc" gives 0 and "3.5" gives 3.5 through the current
    ''' culture.
    ''' </summary>
    Friend Function ToDbl_tr(ByVal value As Object) As Double
        Dim myException As Exception
        ToDbl_tr = 0
        If Not value Is Nothing Then
            ' Booleans are excluded explicitly because CDbl(True) would give -1.
            If value.GetType.Name = k_sType_Boolean Then
                Return 0
            Else
                Try
                    ToDbl_tr = CDbl(value)
                Catch myException
                    Return 0
                End Try
            End If
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Same rules as ToDbl_tr but through CInt, which rounds halves to even: 2.5 gives 2, 3.5 gives
    ''' 4, and a value beyond the Integer range overflows and returns 0.
    ''' </summary>
    Friend Function ToInt_tr(ByVal value As Object) As Integer
        Dim myException As Exception
        ToInt_tr = 0
        If Not value Is Nothing Then
            If value.GetType.Name = k_sType_Boolean Then
                Return 0
            Else
                Try
                    ToInt_tr = CInt(value)
                Catch myException
                    Return 0
                End Try
            End If
        Else
            Return 0
        End If
    End Function


    Friend Function ToLong_tr(ByVal value As Object) As Long
        Dim myException As Exception
        ToLong_tr = 0
        If Not value Is Nothing Then
            ' Nothing and Booleans skip the conversion and keep the initial 0.
            If value.GetType() IsNot GetType(System.Boolean) Then
                Try
                    ToLong_tr = CLng(value)
                Catch myException
                    Return 0
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Nothing gives "", and so does a ToString that throws.
    ''' </summary>
    Friend Function ToStr_tr(ByVal value As Object) As String
        Dim myException As Exception
        ToStr_tr = ""
        If value Is Nothing Then
            ToStr_tr = ""
        Else
            Try
                ToStr_tr = value.ToString
            Catch myException
                Return ""
            End Try
        End If
    End Function
    ''' <summary>
    ''' The fallback New Date(0) is tick zero, midnight on 1 January 0001, used for Nothing and for
    ''' values CDate rejects.
    ''' </summary>
    Friend Function ToDate_tr(ByVal value As Object) As Date
        Dim myException As Exception

        ToDate_tr = New Date(0)
        If Not value Is Nothing Then
            Try
                ToDate_tr = CDate(value)
            Catch myException
                Return New Date(0)
            End Try
        Else
            Return New Date(0)
        End If
    End Function

    ''' <summary>
    ''' Only an actual Boolean True gives True; the string "True" or a nonzero number gives False
    ''' because the runtime type name must be Boolean.
    ''' </summary>
    Friend Function ToBool_tr(ByVal value As Object) As Boolean
        If Not value Is Nothing Then
            If value.GetType.Name = (GetType(Boolean).Name) Then
                If CBool(value) Then Return True Else Return False
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Returns an icon index for a field type. Hard and soft properties get different indices for
    ''' objects, object collections and all other types, while value collections use 9 in both
    ''' cases. Any other hardness calls gStop and returns 1.
    ''' </summary>
    Friend Function GetIconImgIndexFromFieldType(ByVal dt As EDataType, ByVal PropertyHardness As EPropertyHardness) As Integer
        Select Case PropertyHardness
            Case EPropertyHardness.Hard
                Select Case dt
                    Case EDataType.AggReference, EDataType.Obj, EDataType.CompRefSolo
                        Return 4
                    Case EDataType.CompRefCol, EDataType.ObjCollection
                        Return 2
                    Case EDataType.ValueCollection
                        Return 9
                    Case Else
                        Return 17
                End Select
            Case EPropertyHardness.Soft
                Select Case dt
                    Case EDataType.AggReference, EDataType.Obj, EDataType.CompRefSolo
                        Return 5
                    Case EDataType.CompRefCol, EDataType.ObjCollection
                        Return 3
                    Case EDataType.ValueCollection
                        Return 9
                    Case Else
                        Return 1
                End Select
            Case Else
                gStop()
                Return 1
        End Select

    End Function
    ''' <summary>
    ''' Joins the parts with a comma and appends hi only when it is non-empty: ("Item","5","") gives
    ''' "Item,5" and ("Item","5","7") gives "Item,5,7".
    ''' </summary>
    Friend Function CombineElementTypeLoAndHiIntoRefAddress(ByVal sType As String, ByVal sLo As String, ByVal sHi As String) As String
        CombineElementTypeLoAndHiIntoRefAddress = sType & k_charObjAdressSeparator & sLo
        If sHi <> "" Then CombineElementTypeLoAndHiIntoRefAddress = CombineElementTypeLoAndHiIntoRefAddress & k_charObjAdressSeparator & sHi
    End Function

    ''' <summary>
    ''' Splits "type,lo,hi" and returns True only when both commas are present with non-empty text
    ''' before each. "Item,5,7" gives "Item", 5 and 7, while "Item,5" returns False after sObjType
    ''' has already been set.
    ''' </summary>
    Friend Function BrakeDownObjAddress(ByVal sAddress As String, ByRef sObjType As String, ByRef iLo As Integer, ByRef iHi As Integer) As Boolean
        Dim idx As Integer
        Dim sHi As String = ""
        Dim sLo As String = ""
        BrakeDownObjAddress = False
        idx = sAddress.IndexOf(k_charObjAdressSeparator)
        If (idx > 0) And (idx < sAddress.Length) Then
            sObjType = sAddress.Substring(0, idx)
            sAddress = sAddress.Substring(idx + 1)

            ' Anything after the second comma stays in sHi: "a,1,2,3" passes "2,3" to
            ' I5stringToInt64.
            idx = sAddress.IndexOf(k_charObjAdressSeparator)
            If (idx > 0) And (idx < sAddress.Length) Then
                sLo = sAddress.Substring(0, idx)
                sHi = sAddress.Substring(idx + 1)
                ' CInt throws OverflowException when the parsed Int64 lies outside the Integer
                ' range.
                iLo = CInt(I5stringToInt64(sLo))
                iHi = CInt(I5stringToInt64(sHi))
                BrakeDownObjAddress = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Fails, and sets sError, when the lowercase label begins with sCheck compared
    ''' case-insensitively, so "parentId" fails for "parent". A label shorter than sCheck always
    ''' passes.
    ''' </summary>
    Public Function CheckStart(ByVal sLowerCaseLabel As String, ByVal sCheck As String, ByRef sError As String) As Boolean
        Dim TestLen As Integer
        Dim lslen As Integer
        sError = ""
        TestLen = sLowerCaseLabel.Length
        lslen = sCheck.Length
        If TestLen >= lslen Then
            If sLowerCaseLabel.Substring(0, lslen) = sCheck.ToLower Then
                sError = "Labels may not start with '" & sCheck & "'"
            End If
        End If
        Return (sError = "")
    End Function

    ''' <summary>
    ''' Rejects surrounding whitespace before the blank test, so "  " gets the spaces message and
    ''' only "" reaches "Name is blank."; the name derived by MarkerToName is then checked with
    ''' spaces disallowed.
    ''' </summary>
    Friend Function IsValidMarker(ByVal env As IEnv, ByVal sLabel As String) As String
        If Not sLabel.Trim.Length = sLabel.Length Then Return "A name can not have leading or trainling spaces."
        If (sLabel.Trim.Length = 0) Then Return "Name is blank."
        Return IsValidLabel(env, MarkerToName(sLabel), EAllowSpaces.No, "label")
    End Function

    ''' <summary>
    ''' Returns "" for a valid label, otherwise the first error found, in this order: IsValidName,
    ''' forbidden prefixes, fixed reserved words, single letters, T-plus-digits, function names,
    ''' then words reserved by the environment.
    ''' </summary>
    Friend Function IsValidLabel(ByVal env As IEnv, ByVal sLabel As String, Optional ByVal AllowSpaces As EAllowSpaces = EAllowSpaces.No, Optional ByVal sLabelType As String = "label") As String
        Dim i As Integer
        Dim TestLen As Integer
        Dim sError As String
        Dim sLowerCaseLabel As String

        sLowerCaseLabel = sLabel.ToLower()

        sError = IsValidName(sLabel, AllowSpaces, sLabelType)
        If sError <> "" Then Return sError

        TestLen = sLowerCaseLabel.Length()

        ' Because these are prefix checks, "thisValue" and "viewedBy" are rejected as well as the
        ' exact words.
        If Not CheckStart(sLowerCaseLabel, "parent", sError) Then Return sError
        If Not CheckStart(sLowerCaseLabel, "this", sError) Then Return sError
        If Not CheckStart(sLowerCaseLabel, "viewed", sError) Then Return sError

        ' Comparisons use the lowercased label, so "TRUE", "True" and "true" are all rejected.
        If sLowerCaseLabel = "FALSE".ToLower() Then
            Return "'" & sLabel & "' is a reserved word"
        End If
        If sLowerCaseLabel = "Nothing".ToLower() Then
            Return "'" & sLabel & "' is a reserved word"
        End If
        If sLowerCaseLabel = "TRUE".ToLower() Then
            Return "'" & sLabel & "' is a reserved word"
        End If

        If sLowerCaseLabel = "this".ToLower() Then
            Return "'" & sLabel & "' is a reserved word"
        End If

        If sLowerCaseLabel = "Id".ToLower() Then
            Return "'" & sLabel & "' is a reserved word"
        End If

        If sLowerCaseLabel = "ParentList".ToLower() Then
            Return "'" & sLabel & "' is a reserved word."
        End If
        If sLowerCaseLabel = "Pi".ToLower() Then
            Return "'" & sLabel & "' is a reserved word."
        End If
        If sLowerCaseLabel = "e".ToLower() Then
            Return "'" & sLabel & "' is a reserved word."
        End If
        If sLowerCaseLabel = "ViewBoundTo".ToLower() Then
            Return "'" & sLabel & "' is a reserved word."
        End If
        If sLowerCaseLabel = "ViewBoundTo".ToLower() Then
            Return "'" & sLabel & "' is a reserved word."
        End If
        If sLowerCaseLabel = "RowAbove".ToLower() Then
            Return "'" & sLabel & "' is a reserved word."
        End If

        ' A single letter such as "x" is rejected; "e" is already caught above as a reserved word.
        If sLowerCaseLabel.Length = 1 AndAlso Char.IsLetter(sLowerCaseLabel(0)) Then
            Return ("A " & sLabelType & " can not be a single letter.")
        End If

        ' Rejects "t" followed only by digits, such as "T12", while "t1a" and "tx" pass. Indexing
        ' character 0 relies on the earlier checks having rejected an empty label.
        If sLowerCaseLabel(0) = "t"c Then
            Dim bIsTShortCut As Boolean = True
            For i = 1 To sLowerCaseLabel.Length - 1
                If Not Char.IsDigit(sLowerCaseLabel(i)) Then
                    bIsTShortCut = False
                    Exit For
                End If
            Next
            If bIsTShortCut Then
                Return "A " & sLabelType & " must NOT be a T followed by a number."
            End If
        End If


        ' The function lookup receives the lowercased label, while the environment check below
        ' receives the label as typed.
        If Not g_CalcSngtn.GetFunction(sLowerCaseLabel) Is Nothing Then
            Return "'" & sLabel & "' is a reserved word"
        End If


        If env.IsReservedWord(sLabel) Then
            Return "'" & sLabel & "' is a reserved word"
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Pre-increments the shared counter, so the first call returns 1 and each later call returns
    ''' the next integer.
    ''' </summary>
    Friend Function GetResolveCycleId() As Integer
        g_idNextResolveCycleId = g_idNextResolveCycleId + 1
        Return g_idNextResolveCycleId
    End Function


    ''' <summary>
    ''' Returns the value as IObj; Nothing, or a value that cannot be cast to IObj, yields Nothing.
    ''' </summary>
    Friend Function gCastToObj_re(ByVal value As Object, Optional ByVal ThrowOnNothing As EThrowOnNothing = EThrowOnNothing.Yes) As IObj
        If Not value Is Nothing Then
            Try
                Return CType(value, IObj)
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            If ThrowOnNothing = EThrowOnNothing.Yes Then
                Return Nothing
            Else
                Return Nothing
            End If
        End If

    End Function

    ''' <summary>
    ''' Tells whether v could serve as type sType. An Int64 target accepts Int32, Int64 and Double;
    ''' an Int32 target accepts only Int32 and Double; a Double target accepts all three. Any other
    ''' type needs an exact runtime type-name match, and Nothing is never possible.
    ''' </summary>
    Friend Function gIsTypePossible(ByVal v As Object, ByVal sType As String) As Boolean
        If Not v Is Nothing Then
            Select Case sType
                Case k_sType_Int64
                    Return v.GetType.Name = k_sType_Int64 Or v.GetType.Name = k_sType_Int32 Or v.GetType.Name = k_sType_Double
                Case k_sType_Int32
                    Return (v.GetType.Name = k_sType_Int32) Or (v.GetType.Name = k_sType_Double)

                Case k_sType_Double
                    Return v.GetType.Name = k_sType_Int32 Or v.GetType.Name = k_sType_Int64 Or v.GetType.Name = k_sType_Double
                Case Else
                    Return v.GetType.Name = sType
            End Select
        End If
        Return False
    End Function

    Public Enum EThrowOnNothing
        Yes
        No
    End Enum

    ''' <summary>
    ''' Numeric view of a value. It never throws, because every branch runs inside the Try and any
    ''' failure gives 0; unknown types also give 0.
    ''' </summary>
    Friend Function gCastToFloat_re(ByVal v As Object, ByVal env As IEnv) As Double
        Dim et As CEnumTypeDef
        Dim e As CEnum
        If Not v Is Nothing Then
            Try
                Select Case v.GetType.Name
                    Case k_sType_Int32, k_sType_Int64, k_sType_Double
                        Return CDbl(v)
                    Case k_sType_Enum
                        e = CType(v, CEnum)
                        et = env.p_EnumType(e.m_uidEnum)
                        If et Is Nothing Then Return 0
                        If et.p_Val(e.m_nValue) Is Nothing Then
                            If e.m_nValue = 0 Then
                                Return -1
                            Else
                                Return 0
                            End If
                        Else
                            Return et.p_Val(e.m_nValue).GetAparantStandinValue()
                        End If
                    Case k_sType_Duration
                        Dim d As System.TimeSpan
                        d = CType(v, System.TimeSpan)
                        ' Durations and dates become tick counts, so one second gives 10,000,000.
                        Return d.Ticks
                    Case k_sType_Date
                        Return CDate(v).Ticks
                    Case k_sType_Boolean
                        ' True maps to -1, matching the value CDbl(True) gives.
                        If CType(v, Boolean) = True Then
                            Return -1
                        Else
                            Return 0
                        End If

                    Case Else
                        Return (0)
                End Select

            Catch ex As Exception
                Return (0)
            End Try
        Else
            Return (0)
        End If
    End Function

    ''' <summary>
    ''' Integers and Doubles go through CLng, which rounds halves to even, and a Duration gives its
    ''' ticks; every other type, and Nothing, raises Exception_TermResolutionError.
    ''' </summary>
    Friend Function gCastToInt64_re(ByVal v As Object) As Long
        If Not v Is Nothing Then
            Try
                Dim sType As String
                sType = v.GetType.Name
                Select Case sType
                    Case k_sType_Int64, k_sType_Int32, k_sType_Double
                        Return CLng(v)
                    Case k_sType_Duration
                        Dim d As System.TimeSpan
                        d = CType(v, System.TimeSpan)
                        Return d.Ticks
                    Case Else
                        Throw New Exception_TermResolutionError("Can not cast " & v.GetType.Name & "to 'Int64'")
                End Select
            Catch ex As Exception
                ' The "Can not cast" exception thrown inside the Try is caught here too, so
                ' callers receive a new exception whose message comes from SafeExMsg.
                Throw New Exception_TermResolutionError(SafeExMsg(ex, "Internal Error."))
            End Try
        Else
            Throw New Exception_TermResolutionError("Can not cast 'nothing' to 'number'")
        End If
    End Function

    ''' <summary>
    ''' Accepts only Int32 and Double, so an Int64 raises. A Double outside the Integer range
    ''' overflows in CInt and is rethrown as a resolution error.
    ''' </summary>
    Friend Function gCastToInt32_re(ByVal v As Object) As Integer
        If Not v Is Nothing Then
            Try
                Select Case v.GetType.Name
                    Case k_sType_Int32, k_sType_Double
                        Return CInt(v)
                    Case Else
                        Throw New Exception_TermResolutionError("Can not cast " & v.GetType.Name & "to int32")
                End Select
            Catch ex As Exception
                Throw New Exception_TermResolutionError(SafeExMsg(ex, "Internal Error."))

            End Try
        Else
            Throw New Exception_TermResolutionError("Can not cast 'nothing' to 'number'")
        End If


    End Function

    ''' <summary>
    ''' Only a real Date passes; any other type, and Nothing, gives tick zero.
    ''' </summary>
    Friend Function gCastToDate_re(ByVal v As Object) As Date
        If Not v Is Nothing Then
            Try
                Dim sType As String
                sType = v.GetType.Name
                If sType = k_sType_Date Then
                    Return CType(v, Date)
                Else
                    Return New Date(0)
                End If

            Catch ex As Exception
                Return New Date(0)
            End Try
        Else
            Return New Date(0)
        End If
    End Function

    ''' <summary>
    ''' Pairs the basic type with its qualifier: the object definition id for objects, the enum uid
    ''' for enumerations, the value type for value lists and the referenced object uid for object
    ''' lists. Nothing gives a none type, because gGetDataType returns none for it.
    ''' </summary>
    Friend Function gGetFullDataType(ByVal v As Object) As CDataType
        Dim dt As EDataType
        Dim rv As IObj

        dt = gGetDataType(v)

        Select Case dt
            Case EDataType.Obj
                rv = CType(v, IObj)
                Return New CDataType(dt, rv.p_ObjDef.p_id)
            Case EDataType.Enumeration
                Dim e As calc.CEnum
                e = CType(v, CEnum)
                Return New CDataType(dt, e.m_uidEnum)
            Case EDataType.ValueCollection
                Dim vl As ZValues
                vl = CType(v, ZValues)
                Return New CDataType(EDataType.ValueCollection, CType(vl.p_ValueType, Integer))
            Case EDataType.ObjCollection
                Dim ol As ZObj
                ol = CType(v, ZObj)
                Return New CDataType(dt, ol.p_uidRefObj)
            Case EDataType.Str
                Return New CDataType(dt)
            Case EDataType.Bool, EDataType.D8, EDataType.Float, EDataType.Int, EDataType.Duration
                Return New CDataType(dt)
            Case EDataType.none
                Return New CDataType(EDataType.none)
            Case Else
                gStop()
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Classifies a value by its runtime type name; Int32 and Int64 both become Int. Any other type
    ''' counts as Obj when it implements the interface named k_sType_IObj, and otherwise calls gStop
    ''' and returns none.
    ''' </summary>
    Friend Function gGetDataType(ByVal v As Object) As EDataType
        Dim sType As String
        If v Is Nothing Then Return EDataType.none
        sType = v.GetType.Name
        Select Case sType
            Case k_sType_Boolean
                Return EDataType.Bool
            Case k_sType_Date
                Return EDataType.D8
            Case k_sType_Double
                Return EDataType.Float
            Case k_sType_Duration
                Return EDataType.Duration
            Case k_sType_Enum
                Return EDataType.Enumeration
            Case k_sType_Int32, k_sType_Int64
                Return EDataType.Int
            Case k_sType_String
                Return EDataType.Str
            Case k_sType_ZElements
                Return EDataType.ObjCollection
            Case k_sType_ZValues
                Return EDataType.ValueCollection
            Case Else
                If Not v.GetType.GetInterface(k_sType_IObj) Is Nothing Then Return EDataType.Obj
                gStop()
                Return EDataType.none
        End Select

    End Function
    ''' <summary>
    ''' True only for a Boolean that is True; every other input, including Nothing, gives False.
    ''' </summary>
    Friend Function gCastToBoolean_re(ByVal v As Object) As Boolean
        If Not v Is Nothing Then
            Dim sType As String
            sType = v.GetType.Name
            If sType = k_sType_Boolean Then
                If DirectCast(v, Boolean) Then Return True Else Return False
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A TimeSpan passes through, and a number is read as a tick count, so 10,000,000 gives one
    ''' second. Overflow, other types and Nothing all give a zero duration.
    ''' </summary>
    Friend Function gCastToDuration_re(ByVal v As Object) As System.TimeSpan
        If Not v Is Nothing Then
            Dim sType As String

            sType = v.GetType.Name

            If sType = k_sType_Duration Then
                Return CType(v, System.TimeSpan)
            ElseIf sType = k_sType_Int64 OrElse sType = k_sType_Int32 OrElse sType = k_sType_Double Then
                Try
                    gCastToDuration_re = New System.TimeSpan(CLng(v))
                Catch ex As Exception
                    gCastToDuration_re = New System.TimeSpan(0)
                End Try
            Else
                gCastToDuration_re = New System.TimeSpan(0)

            End If
        Else
            gCastToDuration_re = New System.TimeSpan(0)
        End If
    End Function

    ''' <summary>
    ''' Returns the value as ZObj only when its runtime type name is k_sType_ZElements; otherwise
    ''' Nothing.
    ''' </summary>
    Friend Function gCastToZElements_re(ByVal v As Object, Optional ByVal ThrowOnNothing As EThrowOnNothing = EThrowOnNothing.Yes) As ZObj
        If Not v Is Nothing Then
            Dim sType As String
            sType = v.GetType.Name
            If sType = k_sType_ZElements Then
                Try
                    Return CType(v, ZObj)
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        Else
            If ThrowOnNothing = EThrowOnNothing.Yes Then
                Return Nothing
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the value as ZValues only when its runtime type name matches exactly; otherwise
    ''' Nothing.
    ''' </summary>
    Friend Function gCastToZValues_re(ByVal v As Object, Optional ByVal ThrowOnNothing As EThrowOnNothing = EThrowOnNothing.Yes) As ZValues
        If Not v Is Nothing Then
            Dim sType As String
            sType = v.GetType.Name
            If sType = k_sType_ZValues Then
                Return CType(v, ZValues)
            Else
                Return Nothing
            End If
        Else
            If ThrowOnNothing = EThrowOnNothing.Yes Then
                Return Nothing
            Else
                Return Nothing
            End If
        End If
    End Function
    ''' <summary>
    ''' Unlike most casts here, anything other than a CEnum, including Nothing, raises
    ''' Exception_TermResolutionError.
    ''' </summary>
    Friend Function gCastToEnum_re(ByVal v As Object) As CEnum
        If Not v Is Nothing Then
            Dim sType As String
            sType = v.GetType.Name
            If sType = k_sType_Enum Then
                Return CType(v, CEnum)
            Else
                Throw New Exception_TermResolutionError("Can not cast " & v.GetType.Name & " to CEnum")
            End If
        Else
            Throw New Exception_TermResolutionError("Can not cast 'nothing' to 'Enumeration' ")
        End If
    End Function
    ''' <summary>
    ''' Never returns Nothing. Objects implementing the object interface, collections, durations and
    ''' enumerations all give "", and other values go through CStr, with "" if that throws.
    ''' </summary>
    Friend Function gCastToString_re(ByVal v As Object) As String
        gCastToString_re = Nothing
        If Not v Is Nothing Then
            Dim sType As String = ""
            If Not v.GetType.GetInterface(k_sType_IObj) Is Nothing Then
                sType = "Row"

            Else
                sType = v.GetType.Name
                Select Case sType
                    Case k_sType_ZElements, k_sType_ZValues, k_sType_Duration, k_sType_Enum
                        gCastToString_re = ""
                    Case Else

                        Try
                            gCastToString_re = CStr(v)
                        Catch ex As Exception

                            gCastToString_re = ""
                        End Try
                End Select
            End If
            ' Objects implementing the object interface leave the result as Nothing above, and
            ' this line turns it into "".
            If gCastToString_re Is Nothing Then gCastToString_re = ""

        Else
            Return ""

        End If


    End Function

    ''' <summary>
    ''' True when dt has any bit in common with the EDataType.Simple mask.
    ''' </summary>
    Friend Function gIsMathematicalType(ByVal dt As EDataType) As Boolean
        Return ((dt And EDataType.Simple) <> 0)

    End Function


    ''' <summary>
    ''' Reads one term from br. The stream must start with an Int32 ESerializedObjectType tag at the
    ''' current position, and the chosen constructor reads its own fields from the same reader. Tag
    ''' names do not always match class names: CTermFieldVal builds a CTermLiteral and Cf_s_nl
    ''' builds a CTermPassThru. An unknown tag calls gStop and returns Nothing.
    ''' </summary>
    Friend Function gBrGetTerm(ByVal env As IEnv, ByVal br As System.IO.BinaryReader) As CTerm

        Dim eObjectType As ESerializedObjectType
        eObjectType = CType(br.ReadInt32, ESerializedObjectType)
        Select Case eObjectType
            Case ESerializedObjectType.ObjectIsNothing
                Return Nothing
            Case ESerializedObjectType.Cf_s_nl
                Return New CTermPassThru(env, br)
            Case ESerializedObjectType.CTermDotField
                Return New CTermDotField(env, br)
            Case ESerializedObjectType.CTermFieldVal
                Return New CTermLiteral(env, br)
            Case ESerializedObjectType.CTermCalc
                Return New CTermCalc(env, br)
            Case ESerializedObjectType.CTermFlatList
                Return New CTermDotFlatList(env, br)
            Case ESerializedObjectType.CTermFunc
                Return New CTermFunction(env, br)
            Case ESerializedObjectType.CTermThis
                Return New CTermThis(env, br)
            Case ESerializedObjectType.CTermNull
                Return New CTermNull(env, br)
            Case ESerializedObjectType.CTerm_ObjRef
                Return New CTerm_ObjRef(env, br)
            Case ESerializedObjectType.CFx_EnumRef
                Return New CTerm_EnumRef(env, br)
            Case ESerializedObjectType.CTermError
                Return New CTermError(env, br)
            Case ESerializedObjectType.CTermEnvVal
                Return New CTermEnvValue(env, br)
            Case Else
                gStop()
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Operator icons, indexed by the k_imginidOp constants below; each constant must equal the
    ''' position at which the module constructor adds that icon.
    ''' </summary>
    Friend g_imglistOps As New ImageList
    Friend Const k_imginidOp_Subtract As Integer = 0
    Friend Const k_imginidOp_Add As Integer = 1
    Friend Const k_imginidOp_DevideBy As Integer = 2
    Friend Const k_imginidOp_Multiply As Integer = 3
    Friend Const k_imginidOp_Power As Integer = 4
    Friend Const k_imginidOp_Equals As Integer = 5
    Friend Const k_imginidOp_GreaterThanOrEqual As Integer = 6
    Friend Const k_imginidOp_GreaterThan As Integer = 7
    Friend Const k_imginidOp_LessThanOrEQual As Integer = 8
    Friend Const k_imginidOp_LessThan As Integer = 9
    Friend Const k_imginidOp_NotEqual As Integer = 10
    ''' <summary>
    ''' Index 0 is empty so that month numbers 1 to 12 index directly: g_aMonths(3) is "March".
    ''' </summary>
    Friend g_aMonths(0 To 12) As String


    ''' <summary>
    ''' Runs once, before the module is first used. It loads eleven icons from g_sIconPath in the
    ''' order of the k_imginidOp constants. A missing file makes Image.FromFile throw, which
    ''' surfaces as a TypeInitializationException on first access to any member of this module.
    ''' </summary>
    Sub New()
        g_imglistOps.Images.Add(Image.FromFile(g_sIconPath() & "/Operator_subtract.ICO"))
        g_imglistOps.Images.Add(Image.FromFile(g_sIconPath() & "/Operator_add.ico"))
        g_imglistOps.Images.Add(Image.FromFile(g_sIconPath() & "/Operator_devide.ico"))
        g_imglistOps.Images.Add(Image.FromFile(g_sIconPath() & "/Operator_multiply.ico"))
        g_imglistOps.Images.Add(Image.FromFile(g_sIconPath() & "/Operator_ToThePower.ico"))
        g_imglistOps.Images.Add(Image.FromFile(g_sIconPath() & "/Operator_Equals.ico"))
        g_imglistOps.Images.Add(Image.FromFile(g_sIconPath() & "/Operator_GreaterThanOrEQual.ico"))
        g_imglistOps.Images.Add(Image.FromFile(g_sIconPath() & "/Operator_GreaterThan.ico"))
        g_imglistOps.Images.Add(Image.FromFile(g_sIconPath() & "/Operator_LessThanOrEqual.ico"))
        g_imglistOps.Images.Add(Image.FromFile(g_sIconPath() & "/Operator_LessThan.ico"))
        g_imglistOps.Images.Add(Image.FromFile(g_sIconPath() & "/Operator_NotEquals.ico"))


        g_aMonths(0) = ""
        g_aMonths(1) = "January"
        g_aMonths(2) = "February"
        g_aMonths(3) = "March"
        g_aMonths(4) = "April"
        g_aMonths(5) = "May"
        g_aMonths(6) = "June"
        g_aMonths(7) = "July"
        g_aMonths(8) = "August"
        g_aMonths(9) = "September"
        g_aMonths(10) = "October"
        g_aMonths(11) = "November"
        g_aMonths(12) = "December"



    End Sub

End Module
End Namespace
