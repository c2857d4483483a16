Option Strict Off
Option Explicit On

Imports IXTETO.general
Imports IXTETO.general.modGeneral
Imports IXTETO.language.modLanguage
Imports IXTETO.calc.modCalc
Imports IXTETO.general.modEnvironment
Imports System.Collections.ObjectModel

Namespace calc.functions
    ''' <summary>
    ''' Defines the FormatNumber function: it fetches a number and a format text, fills in a default
    ''' for whichever is missing, and hands both to Format_NumberToString, so the function always
    ''' yields text whenever both fetches succeed.
    ''' </summary>
    Friend Class CFunc_FormatNumber
        Inherits CFunction

        ''' <summary>
        ''' Identifies this class by its own EFunctionType member; each function class in this file
        ''' returns a different member here.
        ''' </summary>
        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                p_Type = EFunctionType.FormatNumber
            End Get
        End Property

        Public Sub New()
            ' The name and description go to the base class, and EExtendableArguments.No marks the
            ' function as not taking extendable arguments, so the two arguments added below are
            ' the whole list built here.
            MyBase.New("FormatNumber", "Returns a text version of a number.", "10104", EExtendableArguments.No)

            ' The order of these Add calls sets the argument positions: Resolve_re_try asks
            ' TryGetArg_tr for position 1 as the number and position 2 as the format, so
            ' reordering them would swap what each fetch receives.
            m_zArguments.Add(New CArgument(EDataType.Float, "Number", "The number to be turned into text.", -1))
            m_zArguments.Add(New CArgument(EDataType.Str, "Format", "The text which controls the conversion from number to text.", -1))
        End Sub

        ''' <summary>
        ''' Turns a number into text using a format string.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim objectFormat As Object
            Dim objectNumber As Object
            Dim dNumber As Double
            Dim sFormat As String

            Dim fResult As ETryOpenResult

            fResult = ETryOpenResult.OK
            ' EOkToReturnNothing.Yes lets each argument come back as Nothing, which the block
            ' below turns into a default. The format is only fetched when the number fetch
            ' returned OK.
            fResult = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objectNumber, TransType, EOkToReturnNothing.Yes)
            If fResult = ETryOpenResult.OK Then
                fResult = TryGetArg_tr(2, ztermArguments, ua, val, valThis, objectFormat, TransType, EOkToReturnNothing.Yes)
            End If

            ' When either fetch fails, objectRet is left untouched and only the failing status
            ' goes back to the caller.
            If fResult = ETryOpenResult.OK Then
                ' A missing format is passed on as empty text.
                If objectFormat Is Nothing Then objectFormat = ""
                ' A missing number is formatted as zero rather than giving empty text.
                If objectNumber Is Nothing Then objectNumber = 0I

                ' The number is turned into a Double through gCastToFloat_re with the environment
                ' passed along, so the integer zero put in for a missing number reaches the
                ' formatter as 0.0.
                dNumber = gCastToFloat_re(objectNumber, env)
                ' ToStr_tr gets either the fetched format or the empty text put in above, so it is
                ' not handed Nothing for the format.
                sFormat = ToStr_tr(objectFormat)
                ' The text comes straight from Format_NumberToString, with no further change made
                ' here.
                objectRet = IXTETO.UI_Format.modFormat.Format_NumberToString(dNumber, sFormat)
            End If

            ' The caller can tell from this status whether objectRet holds a fresh result.
            Return fResult
        End Function

        ''' <summary>
        ''' The return type is text for any argument terms and any context, and sError is not
        ''' touched.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Str)
        End Function

        ''' <summary>
        ''' Every function class in this file reports the String category.
        ''' </summary>
        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                p_FunctionCategory = EFunctionCategory.String
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Defines the FormatDateTime function: it fetches a date/time and a format text and passes
    ''' them to Format_DateTimeToString. A missing date/time is the one input that skips the
    ''' formatter.
    ''' </summary>
    Friend Class CFunc_FormatDateTime
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                p_Type = EFunctionType.FormatDateTime
            End Get
        End Property

        Public Sub New()
            MyBase.New("FormatDateTime", "Returns a text version of a date/time.", "10101", EExtendableArguments.No)

            ' Position 1 is the date/time and position 2 is the format, matching the indices used
            ' by TryGetArg_tr below.
            m_zArguments.Add(New CArgument(EDataType.D8, "DateTime", "The date/time to be turned into text.", -1))
            m_zArguments.Add(New CArgument(EDataType.Str, "Format", "The text which controls the conversion from date/time to text.", -1))
        End Sub

        ''' <summary>
        ''' Turns a date/time into text using a format string. A missing format is treated as empty
        ''' text.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim objectDateTime As Object
            Dim objectFormat As Object
            Dim dDate As DateTime
            Dim sFormat As String
            Dim fResult As ETryOpenResult

            fResult = ETryOpenResult.OK
            ' Both arguments may come back as Nothing; the format is only fetched once the
            ' date/time fetch returned OK.
            fResult = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objectDateTime, TransType, EOkToReturnNothing.Yes)
            If fResult = ETryOpenResult.OK Then
                fResult = TryGetArg_tr(2, ztermArguments, ua, val, valThis, objectFormat, TransType, EOkToReturnNothing.Yes)
            End If

            ' On a failed fetch the status is returned and objectRet keeps whatever it held
            ' before.
            If fResult = ETryOpenResult.OK Then
                If objectFormat Is Nothing Then objectFormat = ""
                ' A missing date gives empty text rather than formatting some default date.
                If objectDateTime Is Nothing Then
                    objectRet = ""
                Else
                    ' ToDate_tr is only reached with a value present, since the Nothing case has
                    ' already produced empty text.
                    dDate = ToDate_tr(objectDateTime)
                    sFormat = ToStr_tr(objectFormat)
                    objectRet = IXTETO.UI_Format.modFormat.Format_DateTimeToString(dDate, sFormat)
                End If
            End If

            ' Returns OK whenever both arguments were fetched, including the case that produced
            ' empty text.
            Return fResult
        End Function

        ''' <summary>
        ''' The declared result is text whatever the arguments are.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Str)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                p_FunctionCategory = EFunctionCategory.String
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Defines the FormatDuration function: it fetches a duration and a format text, converts the
    ''' duration to a TimeSpan with gCastToDuration_re, and formats it with Format_DurationToString.
    ''' </summary>
    Friend Class CFunc_FormatDuration
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                p_Type = EFunctionType.FormatDuration
            End Get
        End Property

        Public Sub New()
            MyBase.New("FormatDuration", "Returns a text version of a duration.", "10102", EExtendableArguments.No)

            ' Argument 1 is the duration and argument 2 is the format; Resolve_re_try depends on
            ' this order.
            m_zArguments.Add(New CArgument(EDataType.Duration, "Duration", "The duration to be turned into text.", -1))
            m_zArguments.Add(New CArgument(EDataType.Str, "Format", "The text which controls the conversion from duration to text.", -1))
        End Sub

        ''' <summary>
        ''' Turns a duration into text using a format string.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim objectDuration As Object
            Dim objectFormat As Object
            Dim duraDuration As TimeSpan
            Dim sFormat As String
            Dim fResult As ETryOpenResult

            fResult = ETryOpenResult.OK
            ' Both fetches allow Nothing, and the second runs only if the first returned OK.
            fResult = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objectDuration, TransType, EOkToReturnNothing.Yes)
            If fResult = ETryOpenResult.OK Then
                fResult = TryGetArg_tr(2, ztermArguments, ua, val, valThis, objectFormat, TransType, EOkToReturnNothing.Yes)
            End If

            If fResult = ETryOpenResult.OK Then
                ' Only the format is defaulted here. A missing duration is handed to
                ' gCastToDuration_re as it is.
                If objectFormat Is Nothing Then objectFormat = ""

                ' Unlike the number conversion in FormatNumber, this cast gets no environment
                ' argument.
                duraDuration = gCastToDuration_re(objectDuration)
                sFormat = ToStr_tr(objectFormat)
                ' The formatted duration text is the function's result.
                objectRet = IXTETO.UI_Format.modFormat.Format_DurationToString(duraDuration, sFormat)
            End If

            ' A failed fetch is passed back as is, with no result assigned.
            Return fResult
        End Function

        ''' <summary>
        ''' The result is declared as text for any arguments.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Str)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                p_FunctionCategory = EFunctionCategory.String
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Defines the FormatFlag function: it fetches a flag and a format text, converts the flag with
    ''' gCastToBoolean_re, and formats it with Format_BoolToString.
    ''' </summary>
    Friend Class CFunc_FormatFlag
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                p_Type = EFunctionType.FormatFlag
            End Get
        End Property

        Public Sub New()
            MyBase.New("FormatFlag", "Returns a text version of a flag.", "10103", EExtendableArguments.No)

            ' The flag is argument 1 and the format is argument 2.
            m_zArguments.Add(New CArgument(EDataType.Bool, "Flag", "The flag to be turned into text.", -1))
            m_zArguments.Add(New CArgument(EDataType.Str, "Format", "The text which controls the conversion from flag to text.", -1))
        End Sub

        ''' <summary>
        ''' Turns a flag into text using a format string. A missing format is treated as empty text.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim objectFlag As Object
            Dim objectFormat As Object
            Dim fFlag As Boolean
            Dim sFormat As String
            Dim fResult As ETryOpenResult

            fResult = ETryOpenResult.OK
            ' Either argument may come back as Nothing, and the format is fetched only after the
            ' flag fetch returned OK.
            fResult = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objectFlag, TransType, EOkToReturnNothing.Yes)
            If fResult = ETryOpenResult.OK Then
                fResult = TryGetArg_tr(2, ztermArguments, ua, val, valThis, objectFormat, TransType, EOkToReturnNothing.Yes)
            End If

            If fResult = ETryOpenResult.OK Then
                If objectFormat Is Nothing Then objectFormat = ""

                ' Only the format has been defaulted, so objectFlag reaches gCastToBoolean_re as
                ' fetched, Nothing included.
                fFlag = gCastToBoolean_re(objectFlag)
                sFormat = ToStr_tr(objectFormat)
                ' The text from Format_BoolToString becomes the result.
                objectRet = IXTETO.UI_Format.modFormat.Format_BoolToString(fFlag, sFormat)
            End If

            Return fResult
        End Function

        ''' <summary>
        ''' The result is always declared as text.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Str)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                p_FunctionCategory = EFunctionCategory.String
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Defines the ToText function: it takes a single value of any calculation type and turns it
    ''' into text with Format_ObjectToDefaultString, using no format argument.
    ''' </summary>
    Friend Class CFunc_ToText
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                p_Type = EFunctionType.ToText
            End Get
        End Property

        Public Sub New()
            MyBase.New("ToText", "Returns a text version of any value.", "10148", EExtendableArguments.No)

            ' AnyCalcType lets the one argument be of any calculation type, so the type is only
            ' known when the function is resolved.
            m_zArguments.Add(New CArgument(EDataType.AnyCalcType, "Value", "The value to be turned into text.", -1))
        End Sub

        ''' <summary>
        ''' Turns any value into text with the default formatting for its type.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim objectValue As Object

            Dim fResult As ETryOpenResult
            fResult = ETryOpenResult.OK
            ' There is no second argument here, so this single fetch decides the status.
            fResult = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objectValue, TransType, EOkToReturnNothing.No)

            If fResult = ETryOpenResult.OK Then
                ' Nothing still becomes empty text, even though the argument was fetched with
                ' nothing not allowed.
                If objectValue Is Nothing Then
                    objectRet = ""
                Else
                    ' The environment is passed through to the formatter together with the value.
                    objectRet = IXTETO.UI_Format.modFormat.Format_ObjectToDefaultString(env, objectValue)
                End If
            End If

            Return fResult
        End Function

        ''' <summary>
        ''' Even though the input can be of any type, the result is declared as text.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Str)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                p_FunctionCategory = EFunctionCategory.String
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Defines the Left function: it fetches a text and a length, rounds the length to an Integer,
    ''' and returns a prefix of the text, falling back to empty text for a missing argument or an
    ''' out-of-range length.
    ''' </summary>
    Friend Class CFunc_Left
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                p_Type = EFunctionType.Left
            End Get
        End Property

        Public Sub New()
            MyBase.New("Left", "Returns the left most characters of a piece of text.", "10128", EExtendableArguments.No)

            m_zArguments.Add(New CArgument(EDataType.Str, "Value", "The text to be used.", -1))
            ' The length is declared as a Number, but it is read through gCastToFloat_re and then
            ' rounded, so fractional lengths are accepted.
            m_zArguments.Add(New CArgument(EDataType.Number, "Length", "The number of leftmost characters to get.", -1))
        End Sub

        ''' <summary>
        ''' Returns the first Length characters of the text. A length of zero or less gives empty
        ''' text, and a length at or past the end gives the whole text.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim sText As String
            Dim iIndex As Integer
            Dim objectText As Object
            Dim objectIndex As Object
            Dim ex As Exception
            Dim fResult As ETryOpenResult

            fResult = ETryOpenResult.OK
            ' Both arguments are fetched with Nothing not allowed, and the length is fetched only
            ' if the text fetch returned OK.
            fResult = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objectText, TransType, EOkToReturnNothing.No)
            If fResult = ETryOpenResult.OK Then
                fResult = TryGetArg_tr(2, ztermArguments, ua, val, valThis, objectIndex, TransType, EOkToReturnNothing.No)
            End If

            If fResult = ETryOpenResult.OK Then
                ' Starts as empty text so that every way out without a slice returns "".
                objectRet = ""
                ' And evaluates both tests, and both arguments must be present to reach the
                ' slicing; otherwise the Else branch gives empty text.
                If Not objectText Is Nothing And Not objectIndex Is Nothing Then
                    ' The text is cast with gCastToString_re before its length is used in the
                    ' range checks below.
                    sText = gCastToString_re(objectText)
                    ' CInt rounds to the nearest whole number, with halves going to even: a length
                    ' of 2.5 gives 2 and 3.5 gives 4.
                    iIndex = CInt(gCastToFloat_re(objectIndex, env))
                    ' For example, "abcdef" with length 3 gives "abc", and length 10 gives
                    ' "abcdef".
                    If iIndex >= sText.Length Then
                        ' Testing the upper bound first means an empty text returns itself for any
                        ' length, negative ones included.
                        objectRet = sText
                    ElseIf iIndex <= 0 Then
                        ' Reached only when the text is not empty and the length is zero or
                        ' negative: "abc" with length -1 gives "".
                        objectRet = ""
                    Else
                        Try
                            ' Here the length lies strictly between zero and the text length, so
                            ' "abcdef" with length 4 gives "abcd". If Substring throws, the Catch
                            ' keeps the result as empty text.
                            objectRet = sText.Substring(0, iIndex)
                        Catch ex
                            objectRet = ""
                        End Try
                    End If
                Else
                    ' Taken when the text or the length is Nothing.
                    objectRet = ""
                End If
            End If

            ' The status reflects only the fetches. Slicing problems never change it; they only
            ' give empty text.
            Return fResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Str)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                p_FunctionCategory = EFunctionCategory.String
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Defines the Right function: it fetches a text and a length, rounds the length to an Integer,
    ''' and returns the last characters of the text, with empty text for a missing text or a
    ''' non-positive length.
    ''' </summary>
    Friend Class CFunc_Right
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                p_Type = EFunctionType.Right
            End Get
        End Property

        Public Sub New()
            MyBase.New("Right", "Returns the right most characters of a piece of text.", "10138", EExtendableArguments.No)

            m_zArguments.Add(New CArgument(EDataType.Str, "Value", "The text to be used.", -1))
            ' The length goes through gCastToFloat_re and CInt, so fractional values are rounded.
            m_zArguments.Add(New CArgument(EDataType.Number, "Length", "The number of rightmost characters to get.", -1))
        End Sub

        ''' <summary>
        ''' Returns the last Length characters of the text. A length of zero or less gives empty
        ''' text, and a length past the end gives the whole text.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim sText As String
            Dim iIndex As Integer
            Dim objectText As Object
            Dim objectIndex As Object
            Dim ex As Exception

            Dim fResult As ETryOpenResult

            fResult = ETryOpenResult.OK
            ' Both arguments are fetched with Nothing not allowed, the second only after the first
            ' returned OK.
            fResult = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objectText, TransType, EOkToReturnNothing.No)
            If fResult = ETryOpenResult.OK Then
                fResult = TryGetArg_tr(2, ztermArguments, ua, val, valThis, objectIndex, TransType, EOkToReturnNothing.No)
            End If

            If fResult = ETryOpenResult.OK Then
                objectRet = ""
                ' Only the text is tested for Nothing here; the length goes straight on to
                ' gCastToFloat_re.
                If Not objectText Is Nothing Then
                    sText = gCastToString_re(objectText)
                    ' The length is rounded by CInt the same way as in Left.
                    iIndex = CInt(gCastToFloat_re(objectIndex, env))
                    ' When the length equals the text length, the Else branch runs Substring(0),
                    ' which is also the whole text.
                    If iIndex > sText.Length Then
                        ' A length longer than the text gives all of it: "abc" with length 5 gives
                        ' "abc".
                        objectRet = sText
                    ElseIf iIndex <= 0 Then
                        ' "abc" with length 0 or -2 gives empty text.
                        objectRet = ""
                    Else
                        ' For a length from 1 up to the text length, the start index Length minus
                        ' the length lies between 0 and the text length.
                        Try
                            ' The slice starts Length characters from the end: "abcdef" with
                            ' length 2 starts at index 4 and gives "ef".
                            objectRet = sText.Substring(sText.Length - iIndex)
                        Catch ex
                            ' A failed slice leaves empty text, the same value set before the
                            ' checks.
                            objectRet = ""
                        End Try
                    End If
                Else
                    objectRet = ""
                End If
            End If

            ' Only a failed fetch makes this status differ from OK.
            Return fResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Str)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                p_FunctionCategory = EFunctionCategory.String
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Defines the Mid function: it fetches a text, a zero-based start and a length, rounds both
    ''' numbers, clips the length to the end of the text, and returns that slice, with empty text
    ''' for any missing argument or unusable range.
    ''' </summary>
    Friend Class CFunc_Mid
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                p_Type = EFunctionType.Mid
            End Get
        End Property

        Public Sub New()
            MyBase.New("Mid", "Returns the characters from the middle of a piece of text.", "10133", EExtendableArguments.No)

            m_zArguments.Add(New CArgument(EDataType.Str, "Value", "The text to be used.", -1))
            ' Start and Length are argument positions 2 and 3. Resolve_re_try fetches them in that
            ' order and converts each with gCastToFloat_re and CInt.
            m_zArguments.Add(New CArgument(EDataType.Number, "Start", "The position to start fetching characters.", -1))
            m_zArguments.Add(New CArgument(EDataType.Number, "Length", "The number of characters to fetch.", -1))
        End Sub

        ''' <summary>
        ''' Returns Length characters starting at a zero based position. Start 0 is the first
        ''' character.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim sText As String
            Dim iStart As Integer
            Dim iLength As Integer
            Dim objectText As Object
            Dim objectLength As Object
            Dim objectStart As Object
            Dim ex As Exception
            Dim fResult As ETryOpenResult

            fResult = ETryOpenResult.OK
            ' All three fetches disallow Nothing.
            fResult = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objectText, TransType, EOkToReturnNothing.No)
            If fResult = ETryOpenResult.OK Then
                ' Each argument is only fetched when the ones before it succeeded.
                fResult = TryGetArg_tr(2, ztermArguments, ua, val, valThis, objectStart, TransType, EOkToReturnNothing.No)
            End If
            If fResult = ETryOpenResult.OK Then
                fResult = TryGetArg_tr(3, ztermArguments, ua, val, valThis, objectLength, TransType, EOkToReturnNothing.No)
            End If

            If fResult = ETryOpenResult.OK Then
                objectRet = ""
                ' And evaluates all three tests; any missing argument leads to the Else branch and
                ' empty text.
                If Not objectText Is Nothing And Not objectStart Is Nothing And Not objectLength Is Nothing Then
                    sText = gCastToString_re(objectText)
                    ' Both numbers are rounded by CInt, so a start of 1.5 becomes 2.
                    iStart = CInt(gCastToFloat_re(objectStart, env))
                    iLength = CInt(gCastToFloat_re(objectLength, env))
                    ' A start at or past the end, or a length of zero or less, gives empty text.
                    If iStart >= sText.Length Or iLength <= 0 Then
                        ' "abc" with start 3, or with length 0, gives empty text here.
                        objectRet = ""
                    Else
                        ' Clip the length to what remains after the start: "abcdef" with start 2
                        ' and length 10 becomes length 4 and gives "cdef".
                        If iStart + iLength > sText.Length Then
                            ' The clip keeps the start plus the length equal to the text length,
                            ' so the slice never runs past the end.
                            iLength = sText.Length - iStart
                        End If
                        ' A negative start is not caught by the checks above. Substring rejects
                        ' it, and the Catch turns that into empty text, so start -2 with length 3
                        ' on "abc" gives "".
                        Try
                            ' With start 1 and length 2 on "abcd" the slice is "bc".
                            objectRet = sText.Substring(iStart, iLength)
                        Catch ex
                            objectRet = ""
                        End Try
                    End If
                Else
                    objectRet = ""
                End If
            End If

            ' Returns the status of whichever fetch last ran. Range problems only affect the
            ' result text.
            Return fResult
        End Function

        ''' <summary>
        ''' The result of Mid is declared as text for any arguments.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Str)
        End Function

        ''' <summary>
        ''' Mid reports the String category, like the other functions in this file.
        ''' </summary>
        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                p_FunctionCategory = EFunctionCategory.String
            End Get
        End Property
    End Class

End Namespace
