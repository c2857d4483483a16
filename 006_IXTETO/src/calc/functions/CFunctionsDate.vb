' Defines formula functions that each take one argument and return one value: text length, upper
' case, lower case, and the weekday name, day of month, date part, month and year of a date. Every
' class follows the same path. The constructor registers a name, help text, an id string and one
' typed argument. Resolve_re_try fetches argument 1 through TryGetArg_tr, converts it with
' gCastToString_re or gCastToDate_re and stores the result in objectRet. GetReturnType then gives
' a fixed result type that matches what Resolve_re_try stores. When fetching the argument does not
' return OK, objectRet is left untouched and that status is passed back to the caller.
Namespace calc.functions

Class CFunc_TextLen
    Inherits CFunction

    ''' <summary>
    ''' Identifies the function to the engine; each class here returns a different enum value.
    ''' </summary>
    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.TexLen
        End Get
    End Property

    Public Sub New()
        MyBase.New("Len", "Returns the number of characters in a piece of text.", "10118")

        ' Only argument declared; Resolve_re_try asks TryGetArg_tr for argument 1 and no other.
        m_zArguments.Add(New CArgument(EDataType.Str, "Value", "The text whose length is to be measured.", -1))
    End Sub


    Friend Overrides Function Resolve_re_try(ByVal env As IXTETO.calc.IEnv, _
                                ByVal ua As IXTETO.calc.CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of IXTETO.calc.CTerm), _
                                ByVal val As Object, ByVal valThis As IXTETO.calc.CResAssist, _
                                ByRef objectRet As Object, ByVal TransType As IXTETO.calc.ETransType) As IXTETO.general.ETryOpenResult

        Dim oVal As Object
        Dim ret As IXTETO.general.ETryOpenResult = general.ETryOpenResult.OK

        ' EOkToReturnNothing.No is passed, yet oVal is still tested for Nothing below, and on OK
        ' with Nothing the result becomes 0.
        ret = TryGetArg_tr(1, ztermArguments, ua, val, valThis, oVal, TransType, EOkToReturnNothing.No)

        If ret = general.ETryOpenResult.OK Then
            If Not oVal Is Nothing Then
                Dim s As String

                s = gCastToString_re(oVal)

                ' Length counts the UTF-16 characters of the converted text, e.g. "abc" gives 3
                ' and an empty string gives 0; the Integer matches the Int type declared by
                ' GetReturnType.
                objectRet = s.Length
            Else
                objectRet = 0
            End If
        End If

        Return ret
    End Function


    Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IXTETO.calc.IEnv, ByVal dtContext As IXTETO.calc.CDataType, ByRef sError As String) As IXTETO.calc.CDataType
        ' The declared type does not depend on the argument terms or the context, so sError is not
        ' set here.
        Return New CDataType(EDataType.Int)
    End Function

    Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get

            ' Groups the function with the text functions; the date functions below report Time
            ' instead.
            Return EFunctionCategory.String
        End Get
    End Property

End Class

Class CFunc_ToUpper
    Inherits CFunction

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.ToUpper
        End Get
    End Property

    Public Sub New()
        MyBase.New("ToUpper", "Returns the upper case version of a piece of text.", "10149")

        m_zArguments.Add(New CArgument(EDataType.Str, "Text", "The piece of text to be converted to upper case.", -1))
    End Sub


    Friend Overrides Function Resolve_re_try(ByVal env As IXTETO.calc.IEnv, _
                                ByVal ua As IXTETO.calc.CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of IXTETO.calc.CTerm), _
                                ByVal val As Object, ByVal valThis As IXTETO.calc.CResAssist, _
                                ByRef objectRet As Object, ByVal TransType As IXTETO.calc.ETransType) As IXTETO.general.ETryOpenResult

        Dim oVal As Object
        Dim ret As IXTETO.general.ETryOpenResult = general.ETryOpenResult.OK

        ' Same argument fetch as Len; only an OK status lets a value reach objectRet.
        ret = TryGetArg_tr(1, ztermArguments, ua, val, valThis, oVal, TransType, EOkToReturnNothing.No)

        If ret = general.ETryOpenResult.OK Then
            If Not oVal Is Nothing Then
                Dim s As String

                s = gCastToString_re(oVal)

                ' String.ToUpper without arguments follows the current culture; e.g. "Hello" gives
                ' "HELLO".
                objectRet = s.ToUpper()
            Else
                ' A Nothing argument gives an empty string rather than Nothing, so the result
                ' stays a Str as GetReturnType declares.
                objectRet = ""
            End If
        End If

        Return ret
    End Function


    Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IXTETO.calc.IEnv, ByVal dtContext As IXTETO.calc.CDataType, ByRef sError As String) As IXTETO.calc.CDataType
        Return New CDataType(EDataType.Str)
    End Function

    Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get

            Return EFunctionCategory.String
        End Get
    End Property
End Class

Class CFunc_ToLower
    Inherits CFunction

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.ToLower
        End Get
    End Property

    Public Sub New()
        MyBase.New("ToLower", "Returns the lower case version of a piece of text.", "10147")

        m_zArguments.Add(New CArgument(EDataType.Str, "Text", "The piece of text to be converted to lower case.", -1))
    End Sub


    Friend Overrides Function Resolve_re_try(ByVal env As IXTETO.calc.IEnv, _
                                ByVal ua As IXTETO.calc.CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of IXTETO.calc.CTerm), _
                                ByVal val As Object, ByVal valThis As IXTETO.calc.CResAssist, _
                                ByRef objectRet As Object, ByVal TransType As IXTETO.calc.ETransType) As IXTETO.general.ETryOpenResult

        Dim oVal As Object
        Dim ret As IXTETO.general.ETryOpenResult = general.ETryOpenResult.OK

        ret = TryGetArg_tr(1, ztermArguments, ua, val, valThis, oVal, TransType, EOkToReturnNothing.No)

        If ret = general.ETryOpenResult.OK Then
            If Not oVal Is Nothing Then
                Dim s As String

                s = gCastToString_re(oVal)

                ' Lower-casing also follows the current culture, mirroring ToUpper; e.g. "Hello"
                ' gives "hello".
                objectRet = s.ToLower()
            Else
                ' As in ToUpper, Nothing becomes an empty string to keep the Str result type.
                objectRet = ""
            End If
        End If

        Return ret
    End Function


    Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IXTETO.calc.IEnv, ByVal dtContext As IXTETO.calc.CDataType, ByRef sError As String) As IXTETO.calc.CDataType
        Return New CDataType(EDataType.Str)
    End Function

    Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get

            Return EFunctionCategory.String
        End Get
    End Property
End Class

Class CFunc_WeekDay
    Inherits CFunction

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.WeekDay
        End Get
    End Property

    Public Sub New()
        MyBase.New("GetWeekDay", "Returns the day of the week - as text - from a date.", "10113")

        ' The argument is typed D8, the type GetDate declares as its result, so a GetDate result
        ' fits this slot.
        m_zArguments.Add(New CArgument(EDataType.D8, "Date", "The date from which the day of the week will be calculated.", -1))
    End Sub


    Friend Overrides Function Resolve_re_try(ByVal env As IXTETO.calc.IEnv, _
                                ByVal ua As IXTETO.calc.CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of IXTETO.calc.CTerm), _
                                ByVal val As Object, ByVal valThis As IXTETO.calc.CResAssist, _
                                ByRef objectRet As Object, ByVal TransType As IXTETO.calc.ETransType) As IXTETO.general.ETryOpenResult

        Dim oVal As Object
        Dim ret As IXTETO.general.ETryOpenResult = general.ETryOpenResult.OK

        ret = TryGetArg_tr(1, ztermArguments, ua, val, valThis, oVal, TransType, EOkToReturnNothing.No)

        If ret = general.ETryOpenResult.OK Then
            If Not oVal Is Nothing Then
                Dim dtDate As DateTime

                ' gCastToDate_re turns the argument into a DateTime; only its DayOfWeek is read,
                ' so the time of day has no effect.
                dtDate = gCastToDate_re(oVal)

                ' The names are fixed English strings that do not follow the current culture; each
                ' of the seven DayOfWeek values has its own case.
                Select Case dtDate.DayOfWeek
                    Case DayOfWeek.Friday : objectRet = "Friday"
                    Case DayOfWeek.Monday : objectRet = "Monday"
                    Case DayOfWeek.Saturday : objectRet = "Saturday"
                    Case DayOfWeek.Sunday : objectRet = "Sunday"
                    Case DayOfWeek.Thursday : objectRet = "Thursday"
                    Case DayOfWeek.Tuesday : objectRet = "Tuesday"
                    Case DayOfWeek.Wednesday : objectRet = "Wednesday"
                End Select
            Else
                ' Nothing gives an empty string, in line with the Str type from GetReturnType.
                objectRet = ""
            End If
        End If

        Return ret
    End Function


    Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IXTETO.calc.IEnv, ByVal dtContext As IXTETO.calc.CDataType, ByRef sError As String) As IXTETO.calc.CDataType
        ' Text result, because the weekday comes back as a name rather than a number.
        Return New CDataType(EDataType.Str)
    End Function

    Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get

            Return EFunctionCategory.Time
        End Get
    End Property
End Class

Class CFunc_MonthDay
    Inherits CFunction

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.MonthDay
        End Get
    End Property

    Public Sub New()
        MyBase.New("GetMonthDay", "Returns the day of the month from a date.", "10112")

        m_zArguments.Add(New CArgument(EDataType.D8, "Date", "The date from which the day of the month will be calculated.", -1))
    End Sub


    Friend Overrides Function Resolve_re_try(ByVal env As IXTETO.calc.IEnv, _
                                ByVal ua As IXTETO.calc.CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of IXTETO.calc.CTerm), _
                                ByVal val As Object, ByVal valThis As IXTETO.calc.CResAssist, _
                                ByRef objectRet As Object, ByVal TransType As IXTETO.calc.ETransType) As IXTETO.general.ETryOpenResult

        Dim oVal As Object
        Dim ret As IXTETO.general.ETryOpenResult = general.ETryOpenResult.OK

        ret = TryGetArg_tr(1, ztermArguments, ua, val, valThis, oVal, TransType, EOkToReturnNothing.No)

        If ret = general.ETryOpenResult.OK Then
            If Not oVal Is Nothing Then
                Dim dtDate As DateTime

                dtDate = gCastToDate_re(oVal)

                ' Day runs from 1 to 31, so 0 is never a real day and comes only from the Nothing
                ' branch below.
                objectRet = dtDate.Day
            Else
                objectRet = 0
            End If
        End If

        Return ret
    End Function


    Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IXTETO.calc.IEnv, ByVal dtContext As IXTETO.calc.CDataType, ByRef sError As String) As IXTETO.calc.CDataType
        ' Int result, matching the Integer that DateTime.Day yields.
        Return New CDataType(EDataType.Int)
    End Function

    Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get

            Return EFunctionCategory.Time
        End Get
    End Property
End Class

Class CFunc_Date
    Inherits CFunction

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.Date
        End Get
    End Property

    Public Sub New()
        MyBase.New("GetDate", "Returns just the Date part date ( reduces time of day to 0:0:0.", "10110")

        m_zArguments.Add(New CArgument(EDataType.D8, "Date", "The date from which the date will be calculated.", -1))
    End Sub


    Friend Overrides Function Resolve_re_try(ByVal env As IXTETO.calc.IEnv, _
                                ByVal ua As IXTETO.calc.CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of IXTETO.calc.CTerm), _
                                ByVal val As Object, ByVal valThis As IXTETO.calc.CResAssist, _
                                ByRef objectRet As Object, ByVal TransType As IXTETO.calc.ETransType) As IXTETO.general.ETryOpenResult

        Dim oVal As Object
        Dim ret As IXTETO.general.ETryOpenResult = general.ETryOpenResult.OK

        ' Unlike the other date functions here, there is no Nothing branch after this fetch: oVal
        ' goes straight to gCastToDate_re, so how a missing value is handled rests on that helper.
        ret = TryGetArg_tr(1, ztermArguments, ua, val, valThis, oVal, TransType, EOkToReturnNothing.No)

        If ret = general.ETryOpenResult.OK Then
            Dim dtDate As DateTime

            dtDate = gCastToDate_re(oVal)

            ' DateTime.Date keeps the same day with the time set to midnight, e.g. a value at
            ' 14:30 becomes that day at 00:00:00; the result stays a DateTime, matching the D8
            ' return type.
            objectRet = dtDate.Date
        End If

        Return ret
    End Function


    Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IXTETO.calc.IEnv, ByVal dtContext As IXTETO.calc.CDataType, ByRef sError As String) As IXTETO.calc.CDataType
        ' The result has the same D8 type as the argument, so GetDate can feed the other date
        ' functions.
        Return New CDataType(EDataType.D8)
    End Function

    Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get

            Return EFunctionCategory.Time
        End Get
    End Property
End Class

Class CFunc_Month
    Inherits CFunction

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.Month
        End Get
    End Property

    Public Sub New()
        MyBase.New("GetMonth", "Returns just the month part of 'Date' as a number.", "10111")

        m_zArguments.Add(New CArgument(EDataType.D8, "Date", "The date from which the month will be calculated.", -1))
    End Sub


    Friend Overrides Function Resolve_re_try(ByVal env As IXTETO.calc.IEnv, _
                                ByVal ua As IXTETO.calc.CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of IXTETO.calc.CTerm), _
                                ByVal val As Object, ByVal valThis As IXTETO.calc.CResAssist, _
                                ByRef objectRet As Object, ByVal TransType As IXTETO.calc.ETransType) As IXTETO.general.ETryOpenResult

        Dim oVal As Object
        Dim ret As IXTETO.general.ETryOpenResult = general.ETryOpenResult.OK

        ret = TryGetArg_tr(1, ztermArguments, ua, val, valThis, oVal, TransType, EOkToReturnNothing.No)

        If ret = general.ETryOpenResult.OK Then
            If Not oVal Is Nothing Then
                Dim dtDate As DateTime

                dtDate = gCastToDate_re(oVal)

                ' Month runs from 1 to 12, e.g. a date in March gives 3, so 0 comes only from the
                ' Nothing branch.
                objectRet = dtDate.Month
            Else
                objectRet = 0
            End If
        End If

        Return ret
    End Function


    Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IXTETO.calc.IEnv, ByVal dtContext As IXTETO.calc.CDataType, ByRef sError As String) As IXTETO.calc.CDataType
        Return New CDataType(EDataType.Int)
    End Function

    Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get

            Return EFunctionCategory.Time
        End Get
    End Property
End Class

Class CFunc_Year
    Inherits CFunction

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.Year
        End Get
    End Property

    Public Sub New()
        MyBase.New("GetYear", "Returns just the year part of 'Date' as a number.", "10114")

        m_zArguments.Add(New CArgument(EDataType.D8, "Date", "The date from which the Year will be calculated.", -1))
    End Sub


    Friend Overrides Function Resolve_re_try(ByVal env As IXTETO.calc.IEnv, _
                                ByVal ua As IXTETO.calc.CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of IXTETO.calc.CTerm), _
                                ByVal val As Object, ByVal valThis As IXTETO.calc.CResAssist, _
                                ByRef objectRet As Object, ByVal TransType As IXTETO.calc.ETransType) As IXTETO.general.ETryOpenResult

        Dim oVal As Object
        Dim ret As IXTETO.general.ETryOpenResult = general.ETryOpenResult.OK

        ret = TryGetArg_tr(1, ztermArguments, ua, val, valThis, oVal, TransType, EOkToReturnNothing.No)

        If ret = general.ETryOpenResult.OK Then
            If Not oVal Is Nothing Then
                Dim dtDate As DateTime

                dtDate = gCastToDate_re(oVal)

                ' DateTime years start at 1, so the 0 set for Nothing cannot be mistaken for a
                ' real year.
                objectRet = dtDate.Year
            Else
                objectRet = 0
            End If
        End If

        Return ret
    End Function


    Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IXTETO.calc.IEnv, ByVal dtContext As IXTETO.calc.CDataType, ByRef sError As String) As IXTETO.calc.CDataType
        ' Int result, matching the Integer that DateTime.Year yields.
        Return New CDataType(EDataType.Int)
    End Function

    Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get

            Return EFunctionCategory.Time
        End Get
    End Property
End Class

End Namespace
