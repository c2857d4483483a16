' Defines the built-in numeric and conditional functions of the calc expression language:
' factorial, rounding up and down, Int, truncation, three logarithms, modulus, sign tests, square
' root, a three-way If and a two-value Max. Each class derives from CFunction, passes its name,
' description and typed argument list to the base in its constructor, and reports its identity and
' grouping through p_Type and p_FunctionCategory. At evaluation, Resolve_re_try fetches arguments
' in order through TryGetArg_tr, returns the first result that isn't OK, and writes objectRet only
' on success; Float arguments are first cast to Double by modCalc.gCastToFloat_re. GetReturnType
' gives the static result type, which is fixed for most functions but taken from an argument for
' If and Max. Those two also override IsOkToExecute to check their argument count and types before
' execution.
Option Explicit On 
Imports IXTETO.Language
Imports System.Collections.ObjectModel

Namespace calc.functions
#Region "Factorial"
    ''' <summary>
    ''' Factorial takes one Int and gives an Int-typed result; a negative input is not rejected, its
    ''' sign is carried over onto the factorial of its magnitude.
    ''' </summary>
    Friend Class CFunc_Factorial
        Inherits CFunction

        ''' <summary>
        ''' Identifies the function to the engine by its EFunctionType member; each class below
        ''' returns its own member in the same way.
        ''' </summary>
        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Factorial
            End Get
        End Property

        Public Sub New()
            MyBase.New("Factorial", _
            "Calculate the factorial of a number.", _
            "10098")

            ' Exactly one argument is registered, so callers see Factorial as a single-parameter
            ' function.
            With m_zArguments
                'Value to Factorial
                .Add(New CArgument(EDataType.Int, "Value", _
                    "The number to be factorized.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub
        ''' <summary>
        ''' The single argument is resolved with Nothing disallowed; when TryGetArg_tr reports
        ''' anything but OK, that result is returned as-is and objectRet is left unwritten. Example:
        ''' -4 gives magnitude 4, the loop builds 1*1*2*3*4 = 24, and the sign is restored to give
        ''' -24.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
                        ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As IXTETO.General.ETryOpenResult

            Dim lVal As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK
            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal, TransType, EOkToReturnNothing.No)

            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                ' ToInt_tr turns the resolved argument into an Integer, so the loop below always
                ' runs over whole numbers.
                Dim lng As Integer = ToInt_tr(lVal)

                Dim isNeg As Boolean = (lng < 0)    'So you know if it is a negative factorial. (i.e. NOT possible)
                lng = Math.Abs(lng)                 'For eficiency calculate the factorial of an integer.
                'Zero!
                If lng = 0 Then
                    ' Zero skips the loop entirely, because the empty product is defined as 1.
                    objectRet = 1
                Else
                    'Else calculate.
                    Dim lngTotal As Long = 1
                    Dim i As Integer = 1
                    ' The Long total, as an Int field stores it, holds magnitudes up to 20: 21!
                    ' overflows, and the term then resolves to Nothing.
                    For i = 1 To lng
                        lngTotal = lngTotal * i
                    Next i
                    ' Negation happens once, after the loop, so -5 gives -(120) = -120 and not an
                    ' alternating product.
                    If isNeg Then lngTotal = -lngTotal
                    objectRet = lngTotal
                End If
            End If

            Return lRtn

        End Function
        ''' <summary>
        ''' The result type is Int whatever the argument terms are, so no argument check or error is
        ''' produced here.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
                 ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Int)
        End Function

        ''' <summary>
        ''' Mathematical groups this with the numeric functions; among the classes here only
        ''' IsPositive, If and Max report Logical instead.
        ''' </summary>
        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property
    End Class
#End Region

#Region "RoundUp"
    ''' <summary>
    ''' RoundUp rounds Number to a multiple of RoundedTo by counting whole RoundedTo steps and, only
    ''' for a positive Number that leaves a remainder, moving one step further up.
    ''' </summary>
    Friend Class CFunc_RoundUp
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.RoundUp
            End Get
        End Property

        Public Sub New()
            MyBase.New("RoundUp", _
            "Rounds one number up to another.", _
            "10140")

            With m_zArguments
                .Add(New CArgument(EDataType.Float, "Number", _
                                    "The number to be rounded up.", -1), Nothing, Nothing, Nothing)
                .Add(New CArgument(EDataType.Float, "RoundedTo", _
                                    "The number to round to.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub

        ''' <summary>
        ''' Both arguments must resolve OK in order, and a failure on the first means the second is
        ''' never fetched. Example 7 and 5: 7/5 = 1.4 truncates to 1, a remainder exists and 7 &gt;
        ''' 0, so 2 * 5 = 10. For -7 and 5, -1.4 truncates to -1, which is already the upward
        ''' neighbour, so -5 is returned.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
                  ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult

            Dim lVal, lVal2 As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK
            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                lRtn = TryGetArg_tr(2, ztermArguments, ua, val, valThis, lVal2, transtype, EOkToReturnNothing.No)
                If lRtn = IXTETO.General.ETryOpenResult.OK Then

                    ' Both values are cast to Double with the current env, matching the two Float
                    ' argument declarations.
                    Dim lNum As Double = modCalc.gCastToFloat_re(lVal, env)
                    Dim lnum2 As Double = modCalc.gCastToFloat_re(lVal2, env)

                    ' A negative RoundedTo gives 0 with an OK result before any division takes
                    ' place.
                    If lnum2 < 0 Then
                        objectRet = 0
                        Return lRtn
                    End If
                    ' With a RoundedTo of 0 the quotient is Infinity (or NaN for 0/0), and the
                    ' final product becomes NaN.
                    Dim lnumDiv As Double = lNum / lnum2
                    ' Math.Truncate rounds toward zero, which already moves negative quotients up;
                    ' that is why the extra step below is applied to positive numbers only.
                    Dim lnumDivWhole As Double = Math.Truncate(lnumDiv)

                    ' An exact multiple such as 10 and 5 gives a quotient of 2.0 with no
                    ' fractional part, so it stays at 2 and 10 is returned unchanged.
                    If Math.Abs(lnumDiv - lnumDivWhole) > 0 And lNum > 0 Then
                        lnumDivWhole += 1
                    End If

                    ' The result is a Double even for whole inputs, matching the declared Float
                    ' return type.
                    objectRet = lnumDivWhole * lnum2
                End If
            End If

            Return lRtn

        End Function

        ''' <summary>
        ''' Float whatever the arguments are; the Resolve step always yields a Double here.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
                 ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property
    End Class
#End Region

#Region "To nearest integer"
    ''' <summary>
    ''' Int rounds toward negative infinity with the VB Int function, so it differs from Truncate
    ''' only for negative non-integers: -2.5 gives -3 here but -2 from Truncate.
    ''' </summary>
    Friend Class CFunc_Int
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Int
            End Get
        End Property

        Public Sub New()
            MyBase.New("Int", _
            "round down to the nearest integer.", _
            "10116")

            With m_zArguments
                .Add(New CArgument(EDataType.Float, "Number", _
                    "The number to be rounded down.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub

        ''' <summary>
        ''' One argument with Nothing disallowed; Int applied to a Double returns a Double, so 3.9
        ''' gives 3.0 and the Float return type holds.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
                        ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult

            Dim lVal As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK
            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                Dim lNum As Double = modCalc.gCastToFloat_re(lVal, env)
                objectRet = Int(lNum)
            End If

            Return lRtn

        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
                 ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            ' Float, not Int, because the VB Int function keeps the Double type of its input.
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property
    End Class
#End Region

#Region "Truncate"
    ''' <summary>
    ''' Truncate drops the fractional part toward zero: 3.9 gives 3 and -3.9 gives -3, unlike Int,
    ''' which gives -4.
    ''' </summary>
    Friend Class CFunc_Truncate
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Truncate
            End Get
        End Property

        Public Sub New()
            MyBase.New("Truncate", _
            "Removes all numbers after the decimal point.", _
            "10150")

            With m_zArguments
                .Add(New CArgument(EDataType.Float, "Number", _
                "The number to be truncated.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub

        ''' <summary>
        ''' The cast Double is passed to Math.Truncate; a non-OK argument result is returned without
        ''' touching objectRet.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
                    ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult

            Dim lVal As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK
            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                Dim lNum As Double = modCalc.gCastToFloat_re(lVal, env)
                objectRet = Math.Truncate(lNum)
            End If

            Return lRtn
        End Function
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
         ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property
    End Class
#End Region

#Region "Round Down"
    ''' <summary>
    ''' RoundDown mirrors RoundUp: whole RoundedTo steps are counted by truncation, and only a
    ''' negative Number with a remainder moves one more step down.
    ''' </summary>
    Friend Class CFunc_RoundDown
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.RoundDown
            End Get
        End Property

        Public Sub New()
            MyBase.New("RoundDown", _
            "Rounds one number down to another.", _
            "10139")

            With m_zArguments
                .Add(New CArgument(EDataType.Float, "Number", _
                "The number to be rounded down.", -1), Nothing, Nothing, Nothing)
                .Add(New CArgument(EDataType.Float, "RoundedTo", _
                "The number to round to.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub

        ''' <summary>
        ''' Example 7 and 5: 1.4 truncates to 1, 7 is not negative, so 5 is returned. For -7 and 5:
        ''' -1.4 truncates to -1, a remainder exists and -7 &lt; 0, so -2 * 5 gives -10.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
                      ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult

            Dim lVal, lVal2 As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK
            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                lRtn = TryGetArg_tr(2, ztermArguments, ua, val, valThis, lVal2, transtype, EOkToReturnNothing.No)
                If lRtn = IXTETO.General.ETryOpenResult.OK Then

                    Dim lNum As Double = modCalc.gCastToFloat_re(lVal, env)
                    Dim lnum2 As Double = modCalc.gCastToFloat_re(lVal2, env)

                    ' As in RoundUp, a negative RoundedTo returns 0 with an OK result and no
                    ' division.
                    If lnum2 < 0 Then
                        objectRet = 0
                        Return lRtn
                    End If
                    Dim lnumDiv As Double = lNum / lnum2
                    ' Truncation toward zero already rounds positive quotients down, which is why
                    ' only the negative case is corrected below.
                    Dim lnumDivWhole As Double = Math.Truncate(lnumDiv)
                    If Math.Abs(lnumDiv - lnumDivWhole) > 0 And lNum < 0 Then
                        lnumDivWhole -= 1
                    End If
                    ' A RoundedTo of 0 makes this product NaN, since the quotient is infinite or
                    ' NaN.
                    objectRet = lnumDivWhole * lnum2
                End If
            End If

            Return lRtn
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
         ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property
    End Class
#End Region

#Region "Log"

    ''' <summary>
    ''' Ln gives the natural logarithm through Math.Log; as in .NET, 0 yields negative infinity and
    ''' a negative input yields NaN instead of an error.
    ''' </summary>
    Friend Class CFunc_Ln
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Ln
            End Get
        End Property

        Public Sub New()
            MyBase.New("Ln", _
            "Returns the natural log of a number.", _
            "10126")

            With m_zArguments
                'Value to log
                .Add(New CArgument(EDataType.Float, "Number", _
                    "The number to be logged.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub

        ''' <summary>
        ''' One argument with Nothing disallowed; for example 1 gives 0.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
                        ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult

            Dim lVal As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK
            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                Dim lNum As Double = modCalc.gCastToFloat_re(lVal, env)
                objectRet = Math.Log(lNum)
            End If

            Return lRtn
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
                        ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property
    End Class
#End Region

#Region "Log to Base"
    ''' <summary>
    ''' Log takes the number first and the base second, the same order as Math.Log(a, newBase);
    ''' Log(8, 2) is 3 up to floating-point rounding.
    ''' </summary>
    Friend Class CFunc_Log
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Log
            End Get
        End Property

        Public Sub New()
            MyBase.New("Log", _
            "Calculates the log of a number to any base.", _
            "10127")

            With m_zArguments
                'Value to log
                .Add(New CArgument(EDataType.Float, "Number", _
                    "The number to be logged.", -1), Nothing, Nothing, Nothing)
                .Add(New CArgument(EDataType.Float, "Base", _
                    "The base of the logarithm to log by.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub

        ''' <summary>
        ''' Number and base must both resolve OK, in that order; Math.Log returns NaN rather than
        ''' raising for a base of 1 or a negative base.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
                ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult


            Dim lVal, lVal2 As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK
            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                lRtn = TryGetArg_tr(2, ztermArguments, ua, val, valThis, lVal2, transtype, EOkToReturnNothing.No)
                If lRtn = IXTETO.General.ETryOpenResult.OK Then
                    Dim lNum1 As Double = modCalc.gCastToFloat_re(lVal, env)
                    Dim lNum2 As Double = modCalc.gCastToFloat_re(lVal2, env)
                    objectRet = Math.Log(lNum1, lNum2)
                End If
            End If

            Return lRtn
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
                        ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property
    End Class
#End Region

#Region "Log to Base 10"
    ''' <summary>
    ''' Log10 uses the two-argument Math.Log with base 10, so the result is the base-10 logarithm up
    ''' to floating-point rounding, close to 2 for 100.
    ''' </summary>
    Friend Class CFunc_Log10
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Log10
            End Get
        End Property

        Public Sub New()
            MyBase.New("Log10", _
            "Calculates the log of a number in to base 10.", _
            "10129")

            With m_zArguments
                'Value to log
                .Add(New CArgument(EDataType.Float, "Number", _
                    "The number to be logged.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub

        ''' <summary>
        ''' One argument with Nothing disallowed; a non-OK result from TryGetArg_tr is returned and
        ''' objectRet is left unwritten.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
               ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult

            Dim lVal As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK

            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then

                Dim lNum As Double = modCalc.gCastToFloat_re(lVal, env)
                objectRet = Math.Log(lNum, 10)

            End If

            Return lRtn

        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
          ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property
    End Class
#End Region

#Region "Modulus"
    ''' <summary>
    ''' Mod gives a remainder whose sign follows the dividend, computed by subtracting the truncated
    ''' quotient times the divisor, and it works on fractional values too.
    ''' </summary>
    Friend Class CFunc_Mod
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Modulus
            End Get
        End Property

        Public Sub New()
            MyBase.New("Mod", _
            "Returns the remainder after the 1st argument has been divided by the second.", _
            "10134")

            With m_zArguments
                .Add(New CArgument(EDataType.Float, "Number", _
                    "The number to be divided.", -1), Nothing, Nothing, Nothing)
                .Add(New CArgument(EDataType.Float, "RoundedTo", _
                    "The number to divide by.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub
        ''' <summary>
        ''' Example 7 and 3: 7/3 truncates to 2, and 7 - 6 = 1. For -7 and 3: -2.33 truncates to -2,
        ''' and -7 + 6 = -1. For 7.5 and 2: 3 whole steps, and 7.5 - 6 = 1.5.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
            ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult

            Dim lVal, lVal2 As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK
            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                lRtn = TryGetArg_tr(2, ztermArguments, ua, val, valThis, lVal2, transtype, EOkToReturnNothing.No)
                If lRtn = IXTETO.General.ETryOpenResult.OK Then
                    Dim lNum1 As Double = modCalc.gCastToFloat_re(lVal, env)
                    Dim lNum2 As Double = modCalc.gCastToFloat_re(lVal2, env)
                    ' A divisor of 0 makes the quotient infinite or NaN, so the whole expression
                    ' evaluates to NaN instead of throwing.
                    objectRet = lNum1 - Math.Truncate(lNum1 / lNum2) * lNum2
                End If
            End If

            Return lRtn
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
                        ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property
    End Class
#End Region

#Region "Sign"
    ''' <summary>
    ''' Sign maps zero and positive numbers to 1 and negative numbers to 0, so it only ever returns
    ''' 1 or 0, typed as Int.
    ''' </summary>
    Friend Class CFunc_Sign
        Inherits CFunction
        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Sign
            End Get
        End Property
        Public Sub New()
            MyBase.New("Sign", _
            "Returns 1 if a number is positive and 0 if it is negative.", _
            "10141")

            With m_zArguments
                'Number
                .Add(New CArgument(EDataType.Float, "Number", _
                    "A number.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub
        ''' <summary>
        ''' Example: 0 gives 1 and -0.1 gives 0; NaN fails the &gt;= test and so gives 0.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult

            Dim lVal As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK
            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                Dim lNum2 As Double = modCalc.gCastToFloat_re(lVal, env)
                If lNum2 >= 0 Then
                    objectRet = 1
                Else
                    objectRet = 0
                End If
            End If

            Return lRtn
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
          ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            ' Int matches the Integer 1 and 0 stored by the Resolve step.
            Return New CDataType(EDataType.Int)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property
    End Class
#End Region

#Region "IsPositive"
    ''' <summary>
    ''' IsPositive is the Boolean counterpart of Sign and uses the same &gt;= 0 test, so zero counts
    ''' as positive.
    ''' </summary>
    Friend Class CFunc_IsPositive
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.IsPositive
            End Get
        End Property

        Public Sub New()
            MyBase.New("IsPositive", _
            "Returns true if a number is positive else returns false.", _
            "10117")

            With m_zArguments
                'Number
                .Add(New CArgument(EDataType.Float, "Number", _
                    "A number.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub
        ''' <summary>
        ''' A NaN input compares false and gives False; the Boolean result matches the Bool return
        ''' type and the Logical category.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
                    ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult

            Dim lVal As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK
            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                Dim lNum2 As Double = modCalc.gCastToFloat_re(lVal, env)
                objectRet = (lNum2 >= 0)
            End If

            Return lRtn
        End Function
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
              ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Bool)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Logical
            End Get
        End Property
    End Class
#End Region

#Region "Square Root"
    ''' <summary>
    ''' Sqrt returns 0 for a negative input instead of the NaN that Math.Sqrt would give.
    ''' </summary>
    Friend Class CFunc_SqrRoot
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Sqrt
            End Get
        End Property

        Public Sub New()
            MyBase.New("Sqrt", _
            "Returns the square root of a number.", _
            "10144")

            With m_zArguments
                'Number
                .Add(New CArgument(EDataType.Float, "Number", _
                    "The number to find the square root of.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub

        ''' <summary>
        ''' Example: 9 gives 3 and -9 gives 0; the &gt;= test sends 0 itself to Math.Sqrt, which
        ''' gives 0.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
                        ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult

            Dim lVal As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK
            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                Dim lNum2 As Double = modCalc.gCastToFloat_re(lVal, env)
                If lNum2 >= 0 Then
                    objectRet = Math.Sqrt(lNum2)
                Else
                    objectRet = 0
                End If
            End If

            Return lRtn
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
         ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property
    End Class
#End Region

#Region "If"
    ''' <summary>
    ''' If selects one of two values by a Boolean condition; either branch may be Nothing, and both
    ''' the return type and the validity check are derived from the branch arguments.
    ''' </summary>
    Friend Class CFunc_If
        Inherits CFunction
        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Iff
            End Get
        End Property

        Public Sub New()
            MyBase.New("If", _
            "Returns the 2nd argument if the 1st argument is true; or the 3rd argument if the 1st is false.", _
            "10115")

            With m_zArguments
                'Condition
                .Add(New CArgument(EDataType.Bool, "Condition", _
                    "The value which controls which argument to return.", -1), Nothing, Nothing, Nothing)
                .Add(New CArgument(EDataType.Any, "True", _
                    "The value which will be returned if the Condition (1st argument) is true.", -1), Nothing, Nothing, Nothing)
                .Add(New CArgument(EDataType.Any, "False", _
                    "The value which will be returned if the Condition (1st argument) is false.", -1), Nothing, Nothing, Nothing)
            End With

        End Sub

        ''' <summary>
        ''' All three arguments are fetched in order before the condition is tested, so a non-OK
        ''' result from either branch stops resolution even when that branch would not be chosen.
        ''' The condition may not resolve to Nothing; the branches may.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
                         ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult

            Dim lValCondition As Object
            Dim lValTrue As Object
            Dim lValFalse As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK

            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lValCondition, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                lRtn = TryGetArg_tr(2, ztermArguments, ua, val, valThis, lValTrue, transtype, EOkToReturnNothing.Yes)
                If lRtn = IXTETO.General.ETryOpenResult.OK Then
                    lRtn = TryGetArg_tr(3, ztermArguments, ua, val, valThis, lValFalse, transtype, EOkToReturnNothing.Yes)
                    If lRtn = IXTETO.General.ETryOpenResult.OK Then

                        ' ToBool_tr turns the condition into a Boolean, while the chosen branch
                        ' value is passed through unconverted, so Nothing can be the result.
                        Dim lVal As Boolean = ToBool_tr(lValCondition)

                        If lVal Then
                            objectRet = lValTrue
                        Else
                            objectRet = lValFalse
                        End If

                    End If
                End If
            End If

            Return lRtn
        End Function
        ''' <summary>
        ''' Collection(Of T) is zero-based, so Item(1) and Item(2) below are the second and third
        ''' arguments, the two branch values. The result is the second argument's type, or the
        ''' third's when the second has type Nothing, with Int widened to Float. Any error leaves
        ''' sError set and returns Nothing.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
            ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType

            'IF( [bool], [x], [x]) Logic. 
            Dim dtAns As CDataType
            Dim dt2nd3rd As CDataType

            'Check At least 3 arguments
            If zArgTerms IsNot Nothing Then
                ' A count other than 3 sets sError, and the checks below then skip all work, so
                ' Nothing is returned; a null collection instead takes the Else path and yields
                ' AnyCalcType.
                If zArgTerms.Count <> 3 Then sError = "If function must have 3 arguments"
            Else
                'If there are no arguments then return the default type
                Return New CDataType(EDataType.AnyCalcType)
            End If

            'Allow conditional on IF...
            If sError = "" Then
                Dim dtConditional As CDataType
                Dim ConditionalTerm As CTerm
                ConditionalTerm = zArgTerms.Item(1)
                ' Errors from the term's own type lookup are written into sError, and that stops
                ' the third argument's lookup below.
                dtConditional = ConditionalTerm.GetReturnType(dtContext, sError)

                'Get the type of the 3rd argument.
                If sError = "" Then
                    Dim TrueTerm As CTerm = zArgTerms.Item(2)
                    dt2nd3rd = TrueTerm.GetReturnType(dtContext, sError)
                End If

                ' dtAns stays Nothing unless both lookups succeeded, and that Nothing is what the
                ' caller receives on failure.
                If dtConditional IsNot Nothing And dt2nd3rd IsNot Nothing And sError = "" Then
                    dtAns = dtConditional
                    ' A branch of type Nothing defers to the other branch, so If(c, Nothing, 2.5)
                    ' is typed Float from its third argument.
                    If dtAns.m_dt = EDataType.Nothing Then dtAns = dt2nd3rd
                    ' Int is reported as Float, so an Int branch result is typed Float.
                    If dtAns.m_dt = EDataType.Int Then dtAns.m_dt = EDataType.Float
                End If
            End If
            Return dtAns
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Logical
            End Get
        End Property


        ''' <summary>
        ''' Checks the count, then that the second and third arguments (Item(1) and Item(2),
        ''' zero-based) return matching types; returns the error text, or an empty string when
        ''' execution may go ahead. A pair of Bool branches, or a pair where either side has type
        ''' Nothing, passes without the exact comparison. Int against Float fails, while Int against
        ''' Nothing passes.
        ''' </summary>
        Public Overrides Function IsOkToExecute(ByVal env As IEnv, ByVal dtContext As CDataType, ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm)) As String
            With Me
                Dim ConditionTerm As CTerm
                Dim TrueTerm As CTerm
                Dim dtCondition, dt2nd3rd As CDataType
                Dim sError As String

                'Must be 3 arguments IF( x, y, z)
                If zArgTerms.Count <> 3 Then Return "If function must have 3 arguments"

                '2nd and 3rd arguments
                ConditionTerm = zArgTerms.Item(1)
                TrueTerm = zArgTerms.Item(2)

                sError = ""
                ' An error from either type lookup is returned as the result, and the type
                ' comparison is skipped.
                dtCondition = ConditionTerm.GetReturnType(dtContext, sError)
                If sError = "" Then
                    dt2nd3rd = TrueTerm.GetReturnType(dtContext, sError)
                End If

                'Make sure the arguments are the same.
                If sError = "" AndAlso _
                            ((Not dtCondition.bIs(EDataType.Bool) Or Not dt2nd3rd.bIs(EDataType.Bool)) AndAlso _
                                        (dtCondition.m_dt <> EDataType.Nothing And dt2nd3rd.m_dt <> EDataType.Nothing) AndAlso _
                                                    Not dtCondition.IsExactlyTheSameAs(dt2nd3rd)) Then
                    ' Reached only when at least one side is not Bool, neither side has type
                    ' Nothing, and IsExactlyTheSameAs reports a difference.
                    sError = "Argument 2 and 3 of function 'IF' must return exactly the same type."
                End If
                Return sError
            End With
        End Function
    End Class
#End Region

#Region "Heigest"
    ''' <summary>
    ''' Registered as "Max": returns whichever of two values IsObjGrThanObj ranks higher, with the
    ''' static type taken from the second argument.
    ''' </summary>
    Friend Class CFunc_Heigest
        Inherits CFunction
        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.PairHighest
            End Get
        End Property


        Public Sub New()
            MyBase.New("Max", _
            "Returns the highest of the two arguments.", _
            "10192")

            ' Both arguments accept any calc type or Nothing, so the declarations alone don't
            ' force them to match; IsOkToExecute does that.
            With m_zArguments
                .Add(New CArgument(EDataType.AnyCalcOrNothingType, _
                    "Value1", "The 1st value.", -1), Nothing, Nothing, Nothing)
                .Add(New CArgument(EDataType.AnyCalcOrNothingType, _
                "Value2", "The 2nd value.", -1), Nothing, Nothing, Nothing)
            End With


        End Sub
        ''' <summary>
        ''' The first value must not resolve to Nothing but the second may. Ties, and every case
        ''' where IsObjGrThanObj reports false, return the second value: Max(5, 2) gives 5, and
        ''' Max(3, 3) gives the second 3.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), _
        ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal transtype As ETransType) As IXTETO.General.ETryOpenResult


            Dim lVal1, lVal2 As Object
            Dim lRtn As IXTETO.General.ETryOpenResult = IXTETO.General.ETryOpenResult.OK
            'This( 
            lRtn = TryGetArg_tr(1, ztermArguments, ua, val, valThis, lVal1, transtype, EOkToReturnNothing.No)
            If lRtn = IXTETO.General.ETryOpenResult.OK Then
                lRtn = TryGetArg_tr(2, ztermArguments, ua, val, valThis, lVal2, transtype, EOkToReturnNothing.Yes)
                If lRtn = IXTETO.General.ETryOpenResult.OK Then
                    If COpTerm.IsObjGrThanObj(env, lVal1, lVal2) Then
                        objectRet = lVal1
                    Else
                        objectRet = lVal2
                    End If
                End If
            End If

            Return lRtn
        End Function

        ''' <summary>
        ''' As in If, Item(1) is the second argument of a zero-based Collection, and its type
        ''' becomes the result, with Int widened to Float. A wrong count sets sError and returns
        ''' Nothing; a null collection returns AnyCalcType.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), _
         ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType

            Dim dt As CDataType

            'Check At least 2 arguments
            If zArgTerms IsNot Nothing Then
                If zArgTerms.Count <> 2 Then sError = "'Highest()' function must have 2 arguments"
            Else
                'If there are no arguments then default type.
                Return New CDataType(EDataType.AnyCalcType)
            End If

            'If Error then cannot process
            If sError = "" Then
                Dim argTerm As CTerm
                argTerm = zArgTerms.Item(1)
                ' If the term reports an error, the widening below is skipped and whatever it
                ' returned is passed back.
                dt = argTerm.GetReturnType(dtContext, sError)

                'If is an integer then force to a float.
                If dt IsNot Nothing And sError = "" AndAlso dt.m_dt = EDataType.Int Then dt.m_dt = EDataType.Float
            End If

            Return dt
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Logical
            End Get
        End Property
        ''' <summary>
        ''' Unlike GetReturnType, this compares Item(0) and Item(1), the first and second arguments,
        ''' and requires exactly the same type, with no exception for Bool or Nothing; it returns an
        ''' empty string when they match.
        ''' </summary>
        Public Overrides Function IsOkToExecute(ByVal env As IEnv, ByVal dtContext As CDataType, ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm)) As String

            'Must be 2 arguments
            If zArgTerms.Count <> 2 Then Return "'Highest()' function must have 2 arguments"

            'Arguments
            Dim Term1 As CTerm = zArgTerms.Item(0)
            Dim Term2 As CTerm = zArgTerms.Item(1)

            'Make sure the arguments are the same.
            Dim sError As String = ""
            Dim dt1 As CDataType = Term1.GetReturnType(dtContext, sError)
            Dim dt2 As CDataType
            If sError = "" Then
                dt2 = Term2.GetReturnType(dtContext, sError)
            End If
            ' IsExactlyTheSameAs decides the match; an error from either type lookup is returned
            ' in its place and the comparison is skipped.
            If sError = "" AndAlso Not dt1.IsExactlyTheSameAs(dt2) Then
                sError = "Argument 1 and 2 of function 'Highest' must return the same type."
            End If
            Return sError

        End Function
    End Class
#End Region

End Namespace
