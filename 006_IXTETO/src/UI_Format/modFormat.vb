' Converts values to and from display text using typed format strings: one prefix letter naming
' the kind of value (number, date, duration, string, boolean, object list, number list, reference,
' enumeration) followed by a body in that kind's own syntax. FormatString_ToType,
' FormatString_StripType and FormatString_AddType split and rebuild the prefix, and the
' Format_*ToString and Format_StringTo*_fe functions render and parse the body. An empty body is
' replaced by the module default for its kind before use. A number body may start with a bracketed
' power-of-ten multiplier, removed by BreakDownNumberFormatString; rendering multiplies by it and
' parsing divides by it, so the two round-trip. Parsers take an EErrorResponse: ThrowError raises
' an exception, while any other value returns a fallback value.
Option Strict On
Option Explicit On

Imports IXTETO.Parser

Namespace UI_Format
    Friend Module modFormat

        Friend Const k_sDefault_DateFormat As String = "dMMMyy"
        Friend Const k_sDefault_TimeFormat As String = "hhmm"

        ''' <summary>
        ''' Prefix letters, compared case-sensitively against the first character of a typed format
        ''' string. FormatString_AddType writes most of these letters as literals, so a change here
        ''' must be matched there.
        ''' </summary>
        Friend Const k_cSuffix_Format_Number As Char = "N"c
        Friend Const k_cSuffix_Format_Date As Char = "D"c
        Friend Const k_cSuffix_Format_Time As Char = "T"c
        Friend Const k_cSuffix_Format_String As Char = "S"c
        Friend Const k_cSuffix_Format_Boolean As Char = "B"c
        Friend Const k_cSuffix_Format_ObjectList As Char = "L"c
        Friend Const k_cSuffix_Format_NumberList As Char = "C"c
        Friend Const k_cSuffix_Format_Reference As Char = "R"c
        Friend Const k_cSuffix_Format_Enumeration As Char = "E"c

        ''' <summary>
        ''' The text before the first space is the word for true and the text after it is the word
        ''' for false (see BreakDownBoolFormat).
        ''' </summary>
        Friend Const k_sDefaultFormat_Boolean As String = "TRUE FALSE"
        Friend Const k_sDefaultFormat_Duration As String = "WDHMSF20"
        Friend Const k_sDefaultFormat_String As String = ""
        Friend Const k_sDefaultFormat_Number As String = "#,##0.##"
        ''' <summary>
        ''' The "(2)" multiplier scales by 10^2 before formatting, and the doubled quotes make "%" a
        ''' literal. So 0.5 becomes 50 and is shown as "50%", and parsing "50%" gives back 0.5.
        ''' </summary>
        Friend Const k_sDefaultFormat_Percent As String = "(2)#,##0.##""%"""
        ''' <summary>
        ''' Unlike the other defaults, this is a writable field. The date functions read whatever it
        ''' holds at the time of the call.
        ''' </summary>
        Friend k_sDefaultFormat_date As String = ""

        ''' <summary>
        ''' Object-list body letters. They are looked for after the "L" prefix has been removed, so
        ''' the "T" here does not clash with the duration prefix "T". IsTermTable treats a typed
        ''' format such as "LT" as a table.
        ''' </summary>
        Friend Const k_sObjectListFormat_Table As String = "T"
        Friend Const k_sObjectListFormat_BackAdder As String = "A"
        '**************
        ' Generic format routine.
        '**************

        ''' <summary>
        ''' This routine attempts to figure out what the format sting is supposed to be
        '''  then it sees if it can assure that any refs are absolute, if it can it does
        ''' </summary>
        Public Function AssureAbsoluteRefs(ByVal sTypedFormat As String, ByVal store As IXTETO.Store.CStore, ByVal env As calc.IEnv, ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of IXTETO.Element.CCreatedImg)) As String

            ' The input is returned unchanged unless it is a reference format whose body can be
            ' turned into a menu-list spec.
            Dim sNewFormat = sTypedFormat
            Dim sFormat As String = ""
            Dim eft = FormatString_ToType(sTypedFormat, sFormat)

            If eft = EFormatType.Reference Then
                ' A Nothing spec means the body could not be broken down. The original typed text
                ' is then returned.
                Dim menuListSpec As UI_Ref.CMenuListSpec = UI_Ref.modRef.BrakeDownRefFormatString(store, env, sFormat, UI_General.EFormatAsLink.Yes)
                If Not menuListSpec Is Nothing Then
                    ' Multiple specs hold one term list per sub menu; OneOnly specs hold a single
                    ' term. Any other spec type has no terms processed here, but its format string
                    ' is still used as the result.
                    Select Case menuListSpec.p_MenuListSpecType
                        Case UI_Ref.EMenuListSpecType.Multiple
                            For Each subMenu As UI_Ref.CSubListDef In menuListSpec.p_zSubMenus
                                subMenu.m_termList.AssureAbsoluteRefs(zCreatedImgs)
                            Next

                        Case UI_Ref.EMenuListSpecType.OneOnly
                            menuListSpec.p_termSingle.AssureAbsoluteRefs(zCreatedImgs)
                    End Select
                    ' The result is the spec's own format string, read after its terms were
                    ' processed, instead of the text passed in.
                    sNewFormat = menuListSpec.p_sFormatString
                End If
            End If
            Return sNewFormat
        End Function
        ''' <summary>
        ''' Builds an input formatter for the data type as resolved by AttemptFieldDefDataType. The
        ''' whole typed format, prefix included, goes to the constructor, and strings also get the
        ''' declared length. Any data type not listed returns Nothing, so callers must check for it.
        ''' </summary>
        Public Function GetSimpleInputFormatterFromDataType(ByVal dt As calc.CDataType, ByVal sTypedFormat As String) As general.CFormatter

            Select Case Element.modElement.AttemptFieldDefDataType(dt.m_dt)

                Case calc.EDataType.Bool
                    Return New general.CFormatter_Boolean(sTypedFormat)

                Case calc.EDataType.D8
                    Return New CFormatterDate(sTypedFormat)

                Case calc.EDataType.Float
                    Return New CFormatter_Float(sTypedFormat)

                Case calc.EDataType.Int
                    Return New general.CFormatter_Int(sTypedFormat)

                Case calc.EDataType.Duration
                    Return New CFormatter_Duration(sTypedFormat)

                Case calc.EDataType.Str
                    Return New general.CFormatter_str(general.ETextControlSize.AsPerFormat, sTypedFormat, dt.p_StrLen)
                Case Else
                    Return Nothing
            End Select
        End Function
        ''' <summary>
        ''' Converts a duration, a duration string or a number to TimeSpan ticks (100 ns units).
        ''' Nothing and every failure give 0; a failure raises Exception_TermResolutionError only
        ''' when er is ThrowError.
        ''' </summary>
        Friend Function gCastToTicks_re(ByVal v As Object, ByVal er As general.EErrorResponse) As Long

            Dim sError = ""
            gCastToTicks_re = 0

            Try
                If Not (v Is Nothing) Then
                    Select Case v.GetType.Name
                        Case general.modGeneral.k_sType_Duration
                            gCastToTicks_re = CType(v, TimeSpan).Ticks

                        Case general.modGeneral.k_sType_String
                            ' Text is parsed with the default duration format. For example "1h"
                            ' gives 36,000,000,000 ticks. With ThrowError, a parse failure
                            ' surfaces as CException_FormatingError, which the Catch below turns
                            ' into a term resolution error.
                            Dim ts = Format_StringToDuration_fe(CStr(v), "", er)
                            gCastToTicks_re = ts.Ticks

                        Case general.modGeneral.k_sType_Int32, general.modGeneral.k_sType_Int64, general.modGeneral.k_sType_Double
                            ' Numbers are taken as a tick count directly, not as seconds. A Double
                            ' outside the Long range raises OverflowException, which is caught
                            ' below.
                            gCastToTicks_re = CType(v, Long) ' could be int32, int64, double. All constrained to integers.

                        Case Else
                            sError = "Can not cast '" & v.GetType.Name & "' to duration."
                    End Select
                End If

            Catch ex As general.CException_FormatingError
                sError = general.modGeneral.SafeExMsg(ex, "Internal Error.")

            Catch ex As OverflowException
                sError = ex.Message

            End Try

            ' Under any response other than ThrowError, the error is dropped and the 0 set above
            ' is returned.
            If sError <> "" Then
                If er = general.EErrorResponse.ThrowError Then
                    Throw New calc.Exception_TermResolutionError(sError)
                End If
            End If


        End Function
        ''' <summary>
        ''' Returns True only when the format is an object list whose body contains the table letter
        ''' and, when a term is given, the term returns an object collection with a nonzero element
        ''' type.
        ''' </summary>
        Public Function IsTermTable(ByVal uidContext As Long, ByVal term As calc.CTerm, ByVal sTypedFormat As String) As Boolean
            Dim bIsTableFormat As Boolean = False
            Dim sFormat = ""
            If FormatString_ToType(sTypedFormat, sFormat) = EFormatType.ObjList Then
                If sFormat.Contains(k_sObjectListFormat_Table) Then
                    bIsTableFormat = True
                End If
            End If

            ' With no term, the answer rests on the format alone.
            If Not term Is Nothing And bIsTableFormat = True Then
                Dim sError As String = ""
                ' The term's return type is resolved as seen from an object of type uidContext.
                Dim dt As calc.CDataType = term.GetReturnType(New calc.CDataType(calc.EDataType.Obj, uidContext), sError)
                ' When the type cannot be resolved (Nothing or an error message), the flag keeps
                ' the value the format gave it.
                If Not dt Is Nothing And sError = "" Then
                    If (dt.m_dt <> calc.EDataType.ObjCollection) Or (dt.p_uidElementType = 0) Then
                        bIsTableFormat = False
                    End If
                End If
            End If

            Return bIsTableFormat
        End Function
        ''' <summary>
        ''' Copies the bracketed multiplier of sFormatFrom onto the front of sFormatTo. For example,
        ''' "(2)#,##0" and "0.0" give "(2)0.0". If sFormatFrom has no multiplier, or it is zero,
        ''' sFormatTo is returned as given.
        ''' </summary>
        Public Function MatchMultiplier(ByVal sFormatFrom As String, ByVal sFormatTo As String) As String

            Dim iMultiplier As Integer = 0
            Dim sFormat = sFormatFrom
            Dim sOut As String = ""
            BreakDownNumberFormatString(sFormat, iMultiplier, sOut)
            sFormat = sFormatTo

            If iMultiplier <> 0 Then
                sFormat = "(" & iMultiplier.ToString & ")" & sFormatTo
            End If
            Return sFormat
        End Function

        ''' <summary>
        ''' Maps a data type to the format kind used to show it. Simple counts as a number, and both
        ''' collection kinds of objects map to object lists. No data type maps to Enumeration here;
        ''' unlisted types give None.
        ''' </summary>
        Friend Function DataTypeToFormatType(ByVal dt As calc.EDataType) As EFormatType
            Select Case dt
                Case calc.EDataType.Bool : Return EFormatType.Bool
                Case calc.EDataType.D8 : Return EFormatType.DateTime
                Case calc.EDataType.Float, calc.EDataType.Int, calc.EDataType.Simple : Return EFormatType.Number
                Case calc.EDataType.Str : Return EFormatType.String
                Case calc.EDataType.Duration : Return EFormatType.Duration
                Case calc.EDataType.AggReference : Return EFormatType.Reference
                Case calc.EDataType.CompRefCol, calc.EDataType.ObjCollection : Return EFormatType.ObjList
                Case calc.EDataType.ValueCollection : Return EFormatType.NumList
                Case Else : Return EFormatType.None
            End Select
        End Function

        ''' <summary>
        ''' Renders a value with the default format of its run-time type. Nothing gives "".
        ''' Unmatched types, and casts that raise Exception_TermResolutionError, give the text
        ''' "Formatting Error".
        ''' </summary>
        Friend Function Format_ObjectToDefaultString(ByVal env As calc.IEnv, ByVal value As Object) As String

            Try
                If value Is Nothing Then
                    Return ""
                End If


                ' The interface is checked before the type-name switch, so any class implementing
                ' IObj is shown by its instance title, whatever its class name is.
                If Not value.GetType.GetInterface(general.modGeneral.k_sType_IObj) Is Nothing Then
                    Dim obj As calc.IObj = CType(value, calc.IObj)
                    Return obj.p_sInstanceTitle

                Else

                    ' Dispatch is on the short type name, compared with the name constants in
                    ' modGeneral.
                    Select Case value.GetType.Name

                        Case general.modGeneral.k_sType_Double, general.modGeneral.k_sType_Int32, general.modGeneral.k_sType_Int64

                            Return Format_NumberToString(calc.modCalc.gCastToFloat_re(value, env), Format_GetDefaultFormatString(EFormatType.Number))

                        Case general.modGeneral.k_sType_Duration

                            Return Format_DurationToString(calc.modCalc.gCastToDuration_re(value), Format_GetDefaultFormatString(EFormatType.Duration))

                        Case general.modGeneral.k_sType_Boolean

                            Return Format_BoolToString(calc.modCalc.gCastToBoolean_re(value), Format_GetDefaultFormatString(EFormatType.Bool))

                        Case general.modGeneral.k_sType_Date

                            Return Format_DateTimeToString(calc.modCalc.gCastToDate_re(value), Format_GetDefaultFormatString(EFormatType.DateTime))

                        Case general.modGeneral.k_sType_Enum
                            Dim enm As calc.CEnum = CType(value, calc.CEnum)
                            ' With an environment, the enum value is shown as the text its enum
                            ' type gives for it. Without one, the raw number is shown.
                            If Not (env Is Nothing) Then
                                Dim edt As calc.CEnumTypeDefId = env.p_EnumType(enm.m_uidEnum)
                                Return (edt.p_sEnum(enm.m_nValue))
                            Else
                                Return enm.m_nValue.ToString
                            End If

                        Case general.modGeneral.k_sType_String

                            Return value.ToString

                        Case general.modGeneral.k_sType_ZElements
                            Dim zObjs As calc.ZObj = CType(value, calc.ZObj)
                            Return Format_ZObjsToString(zObjs, env)

                        Case general.modGeneral.k_sType_ZValues
                            Dim zVals As calc.ZValues = CType(value, calc.ZValues)
                            Return Format_ZValuesToString(zVals)

                    End Select
                End If

            Catch ex As calc.Exception_TermResolutionError
            End Try

            Return "Formatting Error"

        End Function
        ''' <summary>
        ''' Produces only a summary, never the elements. For example, three number values give "List
        ''' of 3 numbers".
        ''' </summary>
        Friend Function Format_ZValuesToString(ByVal zVals As calc.ZValues) As String

            Dim sTypeDescription As String = ""
            Select Case zVals.p_ValueType
                Case calc.EValueCollectionType.DateTime
                    sTypeDescription = "dates"

                Case calc.EValueCollectionType.Duration
                    sTypeDescription = "durations"

                Case calc.EValueCollectionType.Number
                    sTypeDescription = "numbers"

                Case Else
                    sTypeDescription = "unknown values"
            End Select


            Return "List of " & (zVals.Count).ToString & " " & sTypeDescription

        End Function
        ''' <summary>
        ''' Produces only a summary of a row list. Nothing gives "Empty List of rows." A zero
        ''' reference type gives the untyped message. A type resolved through env gives, for
        ''' example, "List of 4 'Task' rows." for four rows.
        ''' </summary>
        Friend Function Format_ZObjsToString(ByVal zObjs As calc.ZObj, ByVal env As calc.IEnv) As String

                If Not (zObjs Is Nothing) Then

                    Dim uidRefObj As Long = zObjs.p_uidRefObj

                    If zObjs.p_uidRefObj <> 0 Then
                        ' env is used only for a typed list; without it the rows are called temporary.
                        Dim objdef As calc.IObjDef = Nothing
                        If Not (env Is Nothing) Then objdef = env.GetObjDef(uidRefObj, calc.EGhost.No)


                        ' The object definition is Nothing when env is missing or the lookup finds
                        ' nothing. Such rows are reported as temporary.
                        If Not objdef Is Nothing Then
                            Return ("List of " & zObjs.Count.ToString & " '" & objdef.p_sName & "' rows.")
                        Else
                            Return ("List of " & zObjs.Count.ToString & " temporary rows.")
                        End If

                    Else
                        Return ("List of untyped " & zObjs.Count.ToString & "  rows.")
                    End If

                Else
                    Return ("Empty List of rows.")
                End If

        End Function
        ''' <summary>
        ''' Renders a value with its typed format, but only when gIsTypePossible agrees that the
        ''' value can become that kind. Otherwise, and for object lists and unlisted kinds, it falls
        ''' back to the default rendering. Nothing gives "nothing", unlike the "" of the default
        ''' path. Term resolution errors come back as message text instead of being thrown.
        ''' </summary>
        Friend Function Format_ObjectToString(ByVal env As calc.IEnv, ByVal value As Object, ByVal sTypedFormat As String) As String
            Try
                If (value Is Nothing) Then
                    Return "nothing"
                End If

                Dim sFormat As String = FormatString_StripType(sTypedFormat)

                ' The literal "" is given for the ByRef argument, so the stripped body is thrown
                ' away here; the body comes from the line above.
                Select Case FormatString_ToType(sTypedFormat, "")
                    Case EFormatType.Bool
                        If calc.modCalc.gIsTypePossible(value, general.modGeneral.k_sType_Boolean) Then
                            Return Format_BoolToString(calc.modCalc.gCastToBoolean_re(value), sFormat)
                        End If

                    Case EFormatType.DateTime
                        If calc.modCalc.gIsTypePossible(value, general.modGeneral.k_sType_Date) Then
                            Return Format_DateTimeToString(calc.modCalc.gCastToDate_re(value), sFormat)
                        End If

                    Case EFormatType.Duration
                        If calc.modCalc.gIsTypePossible(value, general.modGeneral.k_sType_Duration) Then
                            Return Format_DurationToString(calc.modCalc.gCastToDuration_re(value), sFormat)
                        End If

                    Case EFormatType.Number
                        If calc.modCalc.gIsTypePossible(value, general.modGeneral.k_sType_Double) Then
                            Return Format_NumberToString(calc.modCalc.gCastToFloat_re(value, env), sFormat)
                        End If

                    Case EFormatType.Reference
                        ' After the stop call, Reference falls through to the default rendering
                        ' below.
                        general.modGeneral.gStop()

                    ' Object lists get the default rendering, which is a row-count summary for
                    ' ZObj values.
                    Case EFormatType.ObjList

                    Case EFormatType.String
                        ' Nothing was already handled at the top, so this branch always returns
                        ' value.ToString.
                        If Not value Is Nothing Then
                            Return value.ToString
                        Else
                            Return ""
                        End If

                End Select

                Return Format_ObjectToDefaultString(env, value)

            Catch ex As calc.Exception_TermResolutionError
                Return general.modGeneral.SafeExMsg(ex, "Internal Error.")

            End Try

        End Function

        ''' <summary>
        ''' Only the first character decides the kind, case-sensitively, so "n#,##0" gives None.
        ''' sStripped is set only when the text is longer than one character. For a one-letter
        ''' format such as "N", the caller's variable keeps the value it had, which is why callers
        ''' set it to "" first. An unknown first letter is still removed into sStripped.
        ''' </summary>
        Friend Function FormatString_ToType(ByVal sFormat As String, Optional ByRef sStripped As String = "") As EFormatType
            If sFormat = "" Then
                Return (EFormatType.None)
            Else
                If sFormat.Length > 1 Then
                    sStripped = sFormat.Substring(1)
                End If

                Select Case sFormat.Chars(0)

                    Case k_cSuffix_Format_Number : Return (EFormatType.Number)

                    Case k_cSuffix_Format_Date : Return (EFormatType.DateTime)

                    Case k_cSuffix_Format_Time : Return (EFormatType.Duration)

                    Case k_cSuffix_Format_String : Return (EFormatType.String)

                    Case k_cSuffix_Format_Boolean : Return (EFormatType.Bool)

                    Case k_cSuffix_Format_ObjectList : Return (EFormatType.ObjList)

                    Case k_cSuffix_Format_NumberList : Return (EFormatType.NumList)

                    Case k_cSuffix_Format_Reference : Return (EFormatType.Reference)

                    Case k_cSuffix_Format_Enumeration : Return (EFormatType.Enumeration)
                    Case Else
                        Return (EFormatType.None)
                End Select

            End If
        End Function
        ''' <summary>
        ''' Drops the first character without checking that it is a known prefix letter. Empty text
        ''' is returned as is.
        ''' </summary>
        Friend Function FormatString_StripType(ByVal sTypedFormat As String) As String

            If sTypedFormat.Length > 0 Then
                sTypedFormat = sTypedFormat.Remove(0, 1)
            End If
            Return (sTypedFormat)

        End Function

        Friend Function FormatString_AddType(ByVal sFormat As String, ByVal FormatType As EFormatType) As String
            Dim sOut As String

            Select Case FormatType
                Case EFormatType.Number : sOut = ("N" & sFormat)
                Case EFormatType.DateTime : sOut = ("D" & sFormat)
                Case EFormatType.Duration : sOut = ("T" & sFormat)
                Case EFormatType.String : sOut = ("S" & sFormat)
                Case EFormatType.Bool : sOut = ("B" & sFormat)
                Case EFormatType.Reference : sOut = ("R" & sFormat)
                Case EFormatType.ObjList : sOut = ("L" & sFormat)
                Case EFormatType.NumList : sOut = (k_cSuffix_Format_NumberList & sFormat)
                Case EFormatType.Enumeration : sOut = (k_cSuffix_Format_Enumeration & sFormat)
                ' None gets no prefix, so the format is returned as given.
                Case Else
                    sOut = sFormat
            End Select

            Return (sOut)
        End Function

        ''' <summary>
        ''' Converts with CBool, CDate, CType or CDbl directly, with no gIsTypePossible check. A
        ''' value that cannot convert raises a cast exception to the caller. Number lists,
        ''' enumerations and None reach the assertion and return "".
        ''' </summary>
        Friend Function DoTypedFormat(ByVal value As Object, ByVal sFormat As String) As String

            Select Case FormatString_ToType(sFormat)
                Case EFormatType.Bool
                    Return Format_BoolToString(CBool(value), FormatString_StripType(sFormat))
                Case EFormatType.DateTime
                    Return Format_DateTimeToString(CDate(value), FormatString_StripType(sFormat))
                Case EFormatType.Duration
                    Return Format_DurationToString(CType(value, TimeSpan), FormatString_StripType(sFormat))
                Case EFormatType.Number
                    Return Format_NumberToString(CDbl(value), FormatString_StripType(sFormat))
                Case EFormatType.String
                    general.modGeneral.gStop()
                    Return value.ToString
                Case EFormatType.Reference
                    general.modGeneral.gStop()
                    Return ""
                Case EFormatType.ObjList
                    general.modGeneral.gStop()
                    Return ""
                Case Else
                    general.modGeneral.gAssert(False, "")
                    Return ""
            End Select

        End Function


        '**************
        ' Duration Routines
        '**************
        Friend Function Format_StringToDuration_fe(ByVal sDuration As String, ByVal sFormat As String, ByVal er As general.EErrorResponse) As TimeSpan

            If sFormat = "" Then
                sFormat = k_sDefaultFormat_Duration
            End If

            ' Reads number-unit pairs such as "1d 2h" (units w, d, h, m and s, in any case,
            ' fractions allowed) and adds their ticks. For example, "-1d 2h" gives 864,000,000,000
            ' + 72,000,000,000 = 936,000,000,000 ticks, which is negated at the end to minus one
            ' day and two hours.
            Dim sx As New SText(sDuration)

            ' Get the sign:
            Dim bNegative As Boolean = False
            Dim iDuration As Long = 0

            sx.SkipWhiteSpace()
            ' Only a minus sign before the first number is read as a sign, and it applies to the
            ' whole total.
            If sx.p_At = "-"c Then
                bNegative = True
                sx.Advance()
            End If

            If sx.SkipToStartOfNumber() Then
                Try
                    Dim dblTemp As Double
                    Dim sError As String = ""

                    ' Read in a pair at a time:  [number] [type]
                    While Not sx.p_bIsAtEnd

                        sError = ""

                        If sx.SkipToStartOfNumber() Then
                            ' Number errors are reported through sError and rethrown as
                            ' OverflowException, so one Catch handles both bad numbers and Long
                            ' overflow from the conversions below.
                            dblTemp = sx.GetNumber_fe(general.EErrorResponse.SupplyDefault, sError)

                            If sError <> "" Then
                                Throw New OverflowException(sError)
                            End If

                            sx.SkipWhiteSpace()

                            If Not sx.p_bIsAtEnd Then

                                Select Case Char.ToLower(sx.p_At)
                                    Case Char.ToLower("w"c)
                                        ' The trailing L makes the constant arithmetic Long, so
                                        ' the week's tick count (6,048,000,000,000) does not
                                        ' overflow Integer. For example, "1.5h" adds
                                        ' 54,000,000,000 ticks.
                                        iDuration += CType(dblTemp * (7 * 24 * 60 * 60 * 10000000L), Long)
                                    Case Char.ToLower("d"c)
                                        iDuration += CType(dblTemp * (24 * 60 * 60 * 10000000L), Long)
                                    Case Char.ToLower("h"c)
                                        iDuration += (CType(dblTemp * (3600 * 10000000L), Long))
                                    Case Char.ToLower("m"c)
                                        iDuration += (CType(dblTemp * (60 * 10000000L), Long))
                                    Case Char.ToLower("s"c)
                                        iDuration += (CType(dblTemp * 10000000L, Long))
                                    ' Without ThrowError, an unknown unit resets the whole result
                                    ' to zero, not just this pair.
                                    Case Else
                                        If er = general.EErrorResponse.ThrowError Then
                                            Throw New general.CException_FormatingError("Unrecognized character '" & CStr(sx.p_At & "'"))
                                        Else
                                            iDuration = 0
                                            Exit While
                                        End If
                                End Select
                            Else
                                ' A final number with no unit is accepted only when it and
                                ' everything before it are zero. So "0" gives a zero duration,
                                ' while "5" or "1h 5" is an error.
                                If dblTemp <> 0 Or iDuration <> 0 Then
                                    If er = general.EErrorResponse.ThrowError Then
                                        Throw New general.CException_FormatingError("Number must be followed by a duration type ('s', 'd' etc...)")
                                    Else
                                        iDuration = 0
                                        Exit While
                                    End If
                                End If

                            End If
                        End If
                    End While
                Catch ex As OverflowException
                    If er = general.EErrorResponse.ThrowError Then
                        Throw New general.CException_FormatingError(ex.Message)
                    Else
                        iDuration = 0
                    End If
                End Try
            Else
                If er = general.EErrorResponse.ThrowError Then
                    Throw New general.CException_FormatingError("Duration must start with a number.")
                Else
                    iDuration = 0
                End If
            End If

            ' The sign is applied after summing, so every pair shares it.
            If bNegative Then
                iDuration = -iDuration
            End If

            Dim ts As New TimeSpan(iDuration)

            Return ts

        End Function

        '**************
        ' Date Routines
        '**************

        Friend Function Format_StringToDateTime_fe(ByVal sDate As String, ByVal sFormat As String, ByVal er As general.EErrorResponse) As DateTime
            Dim d As DateTime

            If sFormat = "" Then
                sFormat = k_sDefaultFormat_date
            End If


            sDate = sDate.Trim
            Dim sx As New SText(sDate)

            ' Special case: if the field was specified to be a date, but was only given 
            '  a year, then, convert that to a date
            If SText.CharacterizeAsSimple(sx.p_At) = SText.ESimType.digit Then
                While sx.p_CharacterizeAt = SText.ESimType.digit
                    sx.Advance()
                End While
                ' Text made only of digits, such as "2003", is rewritten as "1/Jan/2003 00:00" so
                ' it parses as the first moment of that year. Text such as "2003x" is left as it
                ' is.
                If sx.p_bIsAtEnd Then
                    sDate = "1/Jan/" & sDate & " 00:00"
                End If
            End If


            Try
                ' Text in the format it is shown in is read by that format first, so "Jul/03" in
                ' "MMM/yy" is July 2003, not the 3rd of July of this year.
                If Not DateTime.TryParseExact(sDate, sFormat, Nothing, Globalization.DateTimeStyles.AllowWhiteSpaces, d) Then
                    ' If the exact format fails, CDate parses the text with the current culture's
                    ' rules. A failure there raises an exception, which is handled below.
                    d = CDate(sDate)
                End If
            Catch ex As Exception
                If er = general.EErrorResponse.ThrowError Then
                    Throw New general.CException_FormatingError(general.modGeneral.SafeExMsg(ex, "Internal Error."))
                Else
                    ' Without ThrowError, unparsable text gives noon on 1 Jan 2000 instead of an
                    ' error.
                    d = CDate("#1/Jan/2000 12:00#")
                End If
            End Try
            Return d
        End Function

        ' *******************
        ' * Standards
        ' *******************

        ' ---------------------
        ' Generic format routines
        '----------------------

        Friend Function Format_GetEmptyTypedFormatString(ByVal ft As EFormatType) As String
            ' Returns just the prefix letter, for example "N" for numbers. None gives "".
            Return FormatString_AddType("", ft)
        End Function

        ''' <summary>
        ''' For example, Number gives "N#,##0.##" and Bool gives "BTRUE FALSE". For kinds with no
        ''' default, the Nothing body concatenates as empty, so Reference gives just "R".
        ''' </summary>
        Friend Function Format_GetDefaultTypedFormatString(ByVal ft As EFormatType) As String
            Return FormatString_AddType(Format_GetDefaultFormatString(ft), ft)
        End Function
        ''' <summary>
        ''' Returns Nothing for every kind not listed, including Reference, ObjList, NumList and
        ''' Enumeration.
        ''' </summary>
        Friend Function Format_GetDefaultFormatString(ByVal ft As EFormatType) As String
            Select Case ft
                Case EFormatType.Bool : Return k_sDefaultFormat_Boolean
                Case EFormatType.Duration : Return k_sDefaultFormat_Duration
                Case EFormatType.String : Return k_sDefaultFormat_String
                Case EFormatType.Number : Return k_sDefaultFormat_Number
                Case EFormatType.DateTime : Return k_sDefaultFormat_date
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Keeps the digits, one decimal point and a leading minus, and drops every other
        ''' character. For example, "$1,234.5" gives "1234.5". Padding makes the result parse: ".5"
        ''' gives "0.5", "5." gives "5.0", "" gives "0" and "-" gives "-0". The return value is an
        ''' error message, or "" on success; on error sOut is "".
        ''' </summary>
        Friend Function StipNonNumericCharacters(ByVal sNumber As String, ByRef sOut As String) As String
            ' removes oCharacters making the text a numeric value (ie '$' ',' and '%')
            Dim cThis As Char, i As Integer
            StipNonNumericCharacters = ""
            Dim bBeforeDecimal, bAfterDecimal As Boolean
            bBeforeDecimal = True
            Dim bHaveDigits As Boolean = False

            sOut = ""

            For i = 0 To (sNumber.Length - 1)
                cThis = sNumber.Chars(i)
                Select Case cThis
                    Case "0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c
                        sOut &= cThis
                        If bBeforeDecimal Then
                            bHaveDigits = True
                        Else
                            bAfterDecimal = True
                        End If

                    Case "."c
                        If bBeforeDecimal Then
                            If Not bHaveDigits Then
                                sOut &= "0"
                                bHaveDigits = True
                            End If
                            sOut &= cThis
                            bBeforeDecimal = False
                        Else
                            ' oops, come across a second decimal point.
                            StipNonNumericCharacters = ("Can only have one decimal point.")
                        End If

                    Case "-"c
                        ' A minus is accepted only as the very first character, so " -5" with a
                        ' leading space is an error.
                        If i = 0 Then
                            sOut = "-"
                        Else
                            StipNonNumericCharacters = ("S minus sign can only appear at the start of a number.")
                        End If

                End Select

                If StipNonNumericCharacters <> "" Then
                    Exit For
                End If
            Next

            If StipNonNumericCharacters = "" Then
                If bBeforeDecimal Then ' have not yet come across a decimal point
                    If Not bHaveDigits Then ' have not yet come across any digits
                        sOut = sOut & "0"
                    End If
                Else
                    If Not bAfterDecimal Then
                        sOut = sOut & "0"
                    End If
                End If
            Else
                sOut = ""
            End If

        End Function

        Friend Function Format_StringToNumber_fe(ByVal sNumber As String, ByVal sFormat As String, ByVal er As general.EErrorResponse) As Double
            Dim d As Double, sError As String
            If sFormat = "" Then
                sFormat = k_sDefaultFormat_Number
            End If
            Dim iMultiplier As Integer
            BreakDownNumberFormatString(sFormat, iMultiplier, sFormat)

            ' Input and output are the same variable. This works because the input is passed
            ' ByVal, so clearing sOut inside the function leaves the input copy intact.
            sError = StipNonNumericCharacters(sNumber, sNumber)

            If sError = "" Then
                d = general.modGeneral.gStringToDouble_fe(sNumber, er)

                Try
                    ' Parsing divides by the multiplier that rendering multiplied by. With
                    ' "(2)...", "50%" is cleaned to "50" and becomes 0.5.
                    If iMultiplier <> 0 Then
                        If iMultiplier > 0 Then
                            d = d / (10 ^ iMultiplier)
                        Else
                            ' A negative multiplier multiplies instead. With (-3), "5" gives 5000.
                            d = d / (1 / (10 ^ Math.Abs(iMultiplier)))
                        End If
                    End If
                Catch ex As OverflowException
                    sError = general.modGeneral.SafeExMsg(ex, "Internal Error.")
                End Try

            End If

            If sError <> "" Then
                If er = general.EErrorResponse.ThrowError Then
                    Throw New general.CException_FormatingError(sError)
                Else
                    ' Nothing for a Double is 0, so a failed parse under any other response
                    ' returns 0.
                    d = Nothing
                End If
            End If

            Return d
        End Function

        ''' <summary>
        ''' Reads a leading "(n)" multiplier only when the format is at least two characters long
        ''' and starts with an open bracket. For example, "(2)#,##0.##" gives 2 and "#,##0.##".
        ''' Without a bracket, iMultiplier and sOut are left untouched, so callers pass a 0
        ''' multiplier and the full format as sOut.
        ''' </summary>
        Friend Sub BreakDownNumberFormatString(ByVal sFormat As String, ByRef iMultiplier As Integer, ByRef sOut As String)
            Dim sx As New SText(sFormat)
            If sFormat.Length >= 2 Then
                If sx.p_CharacterizeAt = SText.ESimType.OpenBracket Then
                    sx.Advance()
                    Dim sn As New SNumber(Nothing, sx)
                    iMultiplier = CInt(sn.m_number)
                    ' This single Advance steps over one character, the closing bracket in formats
                    ' such as "(2)...". The remaining text from the cursor is the body.
                    sx.Advance()
                    Try
                        ' If the substring cannot be taken, the exception is swallowed and sOut
                        ' keeps what the caller passed.
                        sOut = sFormat.Substring(sx.m_at, sFormat.Length - sx.m_at)
                    Catch ex As Exception
                    End Try
                End If
            End If
        End Sub
        ''' <summary>
        ''' Applies the multiplier and then Microsoft.VisualBasic Format. For example, 0.125 with
        ''' the percent default becomes 12.5 and is shown as "12.5%". Any Format exception gives "".
        ''' </summary>
        Friend Function Format_NumberToString(ByVal n As Double, ByVal sFormat As String) As String

            If sFormat = "" Then
                sFormat = k_sDefaultFormat_Number
            End If

            Dim iMultiplier As Integer = 0
            BreakDownNumberFormatString(sFormat, iMultiplier, sFormat)

            If iMultiplier <> 0 Then
                If iMultiplier > 0 Then
                    n = n * (10 ^ iMultiplier)
                Else
                    n = n * (1 / (10 ^ Math.Abs(iMultiplier)))
                End If
            End If

            Try
                Format_NumberToString = Format(n, sFormat)

            Catch ex As Exception
                Format_NumberToString = ("")

            End Try

        End Function

        '**************
        ' Date Routines
        '**************

        Friend Function Format_DateTimeToString(ByVal d As DateTime, ByVal sFormat As String) As String

            If sFormat = "" Then
                sFormat = k_sDefaultFormat_date
            End If

            ' The default DateTime (what Nothing converts to) and the module's null-date value
            ' both render as "".
            If d = Nothing Or d = Element.[global].k_datatiemNull Then
                Format_DateTimeToString = ""
            Else
                Try
                    Format_DateTimeToString = Format(d, sFormat)

                Catch ex As Exception
                    Format_DateTimeToString = ("")

                End Try
            End If

        End Function

        Friend Function Format_DurationToString(ByVal t As TimeSpan, ByVal sFormat As String) As String
            If sFormat = "" Then
                sFormat = k_sDefaultFormat_Duration
            End If

            ' All duration layout is done by CDurationFormat, built from the format body.
            Dim tf As New CDurationFormat(sFormat)
            Return (tf.MakeFormattedString(t))
        End Function


        ''' <summary>
        ''' Splits the format at its first space only. For example, "Yes No" gives "Yes" and "No",
        ''' and "On Off Maybe" gives "On" and "Off Maybe". An empty half becomes TRUE or FALSE, and
        ''' text with no space gives both defaults and ignores the text.
        ''' </summary>
        Friend Sub BreakDownBoolFormat(ByVal sFormat As String, ByRef sTrue As String, ByRef sFalse As String)
            Dim i As Integer = sFormat.IndexOf(" "c)

            If i >= 0 And i < sFormat.Length Then
                sTrue = sFormat.Substring(0, i)
                ' With a trailing space there is no text after it, so sFalse keeps the caller's
                ' value until the empty check below replaces "".
                If i < sFormat.Length - 1 Then
                    sFalse = sFormat.Substring(i + 1, sFormat.Length - (i + 1))
                End If
                If sFalse = "" Then
                    sFalse = "FALSE"
                End If
                If sTrue = "" Then
                    sTrue = "TRUE"
                End If
            Else
                sTrue = "TRUE"
                sFalse = "FALSE"
            End If
        End Sub

        Friend Function Format_BoolToString(ByVal b As Boolean, ByVal sFormat As String) As String

            If sFormat = "" Then
                sFormat = k_sDefaultFormat_Boolean
            End If

            Dim sTrue As String
            Dim sFalse As String

            sTrue = "TRUE"
            sFalse = "FALSE"

            BreakDownBoolFormat(sFormat, sTrue, sFalse)

            If b Then
                Return sTrue
            Else
                Return sFalse
            End If

        End Function

        ''' <summary>
        ''' Matches case-insensitively against the words from BreakDownBoolFormat. For example,
        ''' "yes" under "Yes No" gives True. Text matching neither word throws only with ThrowError;
        ''' otherwise it returns False, the same as the false word.
        ''' </summary>
        Friend Function Format_StringToBool_fe(ByVal sBool As String, ByVal sFormat As String, ByVal er As general.EErrorResponse) As Boolean

            If sFormat = "" Then
                sFormat = k_sDefaultFormat_Boolean
            End If

            Dim sTrue As String = ""
            Dim sFalse As String = ""

            BreakDownBoolFormat(sFormat, sTrue, sFalse)

            If sBool.ToLower <> sTrue.ToLower And
              sBool.ToLower <> sFalse.ToLower Then
                If er = general.EErrorResponse.ThrowError Then
                    Throw New general.CException_FormatingError("Boolean value is incorrect.")
                End If
            End If

            Return (sBool.ToLower = sTrue.ToLower)

        End Function


    End Module ' UI_formatting


End Namespace
