' Implements calculator functions that each take one value, or two for ATan2: logical Not, the
' circular and hyperbolic trigonometric functions and their inverses, absolute value, radian and
' degree conversion, and e to a power. Each class derives from CFunction. Its constructor hands a
' display name, a description, a numeric string and EExtendableArguments.No to the base, then adds
' typed CArgument entries to m_zArguments. At evaluation, Resolve_re_try pulls arguments through
' TryGetArg_tr and computes only when that reports OK, converting each value with gCastToFloat_re
' (ToBool_tr for Not). It then stores the outcome in objectRet and hands back the try result
' unchanged. GetReturnType, p_Type and p_FunctionCategory report fixed values that do not depend
' on the arguments.
#Region " Imports "
Imports IXTETO.calc.terms
#End Region 'Imports

Namespace calc.functions

#Region " Logical"

    ''' <summary>
    ''' Inverts a single Bool argument. It is the only class here that converts with ToBool_tr
    ''' rather than the float cast. It maps an empty value to False instead of inverting it.
    ''' </summary>
    Friend Class CFunc_Not
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                ' Nott is the enum member's spelling as it stands, so any rename must change both
                ' sides together.
                Return EFunctionType.Nott
            End Get
        End Property

        Public Sub New()
            ' With EExtendableArguments.No passed to the base, the one CArgument added below is
            ' the whole declared argument list.
            MyBase.New("Not", "Returns the logical inverse of the 'Value' argument.", "10135", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Bool, "Value", "The value which will be logically inverted.", -1))
        End Sub

        ''' <summary>
        ''' Reads argument 1 and computes only when TryGetArg_tr reports OK. Any other result is
        ''' returned unchanged and objectRet is not assigned, so callers must check the return value
        ''' before reading objectRet.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim Value As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, Value, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' An empty Value yields False rather than the inverse of some default. For
                ' example, Nothing gives False, while a value that ToBool_tr turns into False
                ' gives True.
                If (Value Is Nothing) Then
                    objectRet = False
                Else
                    objectRet = Not modCalc.ToBool_tr(Value)
                End If
            End If

            Return tryResult
        End Function

        ''' <summary>
        ''' Always Bool whatever the argument terms or dtContext hold, so sError is never assigned
        ''' here.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Bool)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Logical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

#End Region 'Logical

#Region " Trigonomical "

    ''' <summary>
    ''' Sine of a Float angle read as radians. Degrees must go through Rad first: Sin(Rad(90)) is
    ''' Sin(π/2), which is 1.
    ''' </summary>
    Friend Class CFunc_Sin
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Sin
            End Get
        End Property

        Public Sub New()
            MyBase.New("Sin", "Returns the sin of an angle.", "10142", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Angle", "The angle (in radians) whose sin is to be calculated.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim Angle As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            ' A non-OK result from fetching the angle skips the sine entirely and is passed back
            ' to the caller.
            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, Angle, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' gCastToFloat_re converts the fetched object using env before Math.Sin runs.
                ' Sin(0) is 0 and Sin(π/6) is about 0.5.
                objectRet = Math.Sin(modCalc.gCastToFloat_re(Angle, env))
            End If

            Return tryResult
        End Function

        ''' <summary>
        ''' Float regardless of what terms the caller supplies; the terms and context are not
        ''' inspected.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Cosine of a radian angle, resolved the same way as Sin. Cos(0) is 1 and Cos(π) is -1.
    ''' </summary>
    Friend Class CFunc_Cos
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Cos
            End Get
        End Property

        Public Sub New()
            MyBase.New("Cos", "Returns the cosine of an angle.", "10094", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Angle", "The angle (in radians) whose cosine is to be calculated.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim Angle As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, Angle, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' Math.Cos returns NaN for NaN or infinite input rather than throwing, and that
                ' NaN becomes the result.
                objectRet = Math.Cos(modCalc.gCastToFloat_re(Angle, env))
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Tangent of a radian angle. Tan(π/4) is about 1.
    ''' </summary>
    Friend Class CFunc_Tan
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Tan
            End Get
        End Property

        Public Sub New()
            MyBase.New("Tan", "Returns the tangent of an angle.", "10145", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Angle", "The angle (in radians) whose tangent is to be calculated.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim Angle As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, Angle, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' Because π/2 is not exact as a Double, inputs near odd multiples of π/2 give very
                ' large magnitudes from Math.Tan instead of an error.
                objectRet = Math.Tan(modCalc.gCastToFloat_re(Angle, env))
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Arcsine of a plain ratio, returned in radians within -π/2..π/2. The argument is a ratio
    ''' rather than an angle, so it is named Value.
    ''' </summary>
    Friend Class CFunc_ASin
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.ASin
            End Get
        End Property

        Public Sub New()
            MyBase.New("ASin", "Returns the arcsine of a number in radians.", "10087", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Value", "The number whose arcsine is to be calculated.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim zValue As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, zValue, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' Math.Asin gives NaN for inputs outside -1..1 instead of failing. Asin(1) is π/2,
                ' about 1.5708, and Asin(0.5) is about 0.5236.
                objectRet = Math.Asin(modCalc.gCastToFloat_re(zValue, env))
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Arccosine of a ratio, giving radians in 0..π.
    ''' </summary>
    Friend Class CFunc_ACos
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.ACos
            End Get
        End Property

        Public Sub New()
            MyBase.New("ACos", "Returns the arccoasine of a number in radians.", "10085", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Value", "The number whose arccosin is to be calculated.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim zValue As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, zValue, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' Math.Acos also yields NaN outside -1..1. Acos(0) is π/2 and Acos(-1) is π.
                objectRet = Math.Acos(modCalc.gCastToFloat_re(zValue, env))
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Arctangent of a single ratio, giving radians in -π/2..π/2.
    ''' </summary>
    Friend Class CFunc_ATan
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.ATan
            End Get
        End Property

        Public Sub New()
            MyBase.New("ATan", "Returns the arc tangent of a number in radians.", "10089", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Value", "The number whose arc tangent is to be calculated.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim zValue As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, zValue, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' Every finite input maps into -π/2..π/2, so Atan(1) is π/4, about 0.785. A single
                ' value cannot reveal the quadrant; ATan2 handles that.
                objectRet = Math.Atan(modCalc.gCastToFloat_re(zValue, env))
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Angle from two Float side lengths, taking the quadrant from the signs of both sides rather
    ''' than from their ratio alone.
    ''' </summary>
    Friend Class CFunc_ATan2
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.ATan2
            End Get
        End Property

        Public Sub New()
            MyBase.New("ATan2", "Returns the angle whose tangent is Opposite over Adjacent.", "10091", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Opposite", "The length of the opposite side.", -1))
            ' Opposite is added first and Adjacent second, matching Resolve_re_try reading
            ' argument 1 as Y and argument 2 as X. Reordering one without the other swaps the
            ' Atan2 operands.
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Adjacent", "The length of the adjacent side.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            ' zValueY holds Opposite and zValueX holds Adjacent. The names follow the (y, x) order
            ' of Math.Atan2.
            Dim zValueX, zValueY As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, zValueY, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' Argument 2 is fetched only after argument 1 came back OK. A failure on the first
                ' argument is returned as is, and the second is never read.
                tryResult = Me.TryGetArg_tr(2, ztermArguments, ua, val, valThis, zValueX, TransType, EOkToReturnNothing.No)
                If (tryResult = general.ETryOpenResult.OK) Then
                    ' Math.Atan2(y, x) gives radians in -π..π. Opposite 1 with Adjacent 1 gives
                    ' π/4, about 0.785. Opposite 1 with Adjacent -1 gives 3π/4, about 2.356, where
                    ' ATan of 1/-1 would give -π/4.
                    objectRet = Math.Atan2(modCalc.gCastToFloat_re(zValueY, env), modCalc.gCastToFloat_re(zValueX, env))
                End If
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Hyperbolic sine. Despite the argument's name, the input is any real number, not an angle in
    ''' a circular sense.
    ''' </summary>
    Friend Class CFunc_Sinh
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Sinh
            End Get
        End Property

        Public Sub New()
            MyBase.New("Sinh", "Returns the hyperbolic sine of an angle.", "10143", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Angle", "The angle whose hyperbolic sine is to be calculated.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim Angle As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, Angle, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' Sinh(0) is 0 and Sinh(1) is about 1.1752. Math.Sinh reaches positive or negative
                ' infinity once the magnitude passes roughly 710.
                objectRet = Math.Sinh(modCalc.gCastToFloat_re(Angle, env))
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                ' The hyperbolic functions share the Trigonomical category with the circular ones.
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Hyperbolic tangent of any real input.
    ''' </summary>
    Friend Class CFunc_Tanh
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Tanh
            End Get
        End Property

        Public Sub New()
            MyBase.New("Tanh", "Returns the hyperbolic tangent of an angle.", "10146", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Angle", "The angle whose hyperbolic tangent is to be calculated.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim Angle As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, Angle, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' Math.Tanh stays within -1..1 and approaches ±1 for large inputs, so it never
                ' overflows. Tanh(0) is 0 and Tanh(1) is about 0.7616.
                objectRet = Math.Tanh(modCalc.gCastToFloat_re(Angle, env))
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Hyperbolic cosine, an even function: Cosh(-x) equals Cosh(x).
    ''' </summary>
    Friend Class CFunc_Cosh
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Cosh
            End Get
        End Property

        Public Sub New()
            MyBase.New("Cosh", "Returns the hyperbolic cosine of an angle.", "10095", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Angle", "The angle whose hyperbolic cosine is to be calculated.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim Angle As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, Angle, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' Cosh(0) is 1, the smallest result possible. Like Sinh, it overflows to infinity
                ' for magnitudes beyond roughly 710.
                objectRet = Math.Cosh(modCalc.gCastToFloat_re(Angle, env))
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Inverse hyperbolic sine, computed from a logarithm identity rather than a Math method.
    ''' </summary>
    Friend Class CFunc_ASinh
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.ASinh
            End Get
        End Property

        Public Sub New()
            MyBase.New("Asinh", "Returns the arc hyperbolic sine of an angle.", "10088", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Angle", "The angle whose arc hyperbolic sine is to be calculated.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim zValue As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, zValue, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' The value is cast once and reused in both terms of the formula below.
                Dim dValue As Double = modCalc.gCastToFloat_re(zValue, env)
                ' asinh(x) = ln(x + √(1 + x²)). For x = 0 this is ln(1) = 0, and for x = 1 it is
                ' ln(1 + 1.4142) = ln(2.4142), about 0.8814. The root always exceeds |x|, so the
                ' Log argument is positive for any finite x.
                objectRet = Math.Log(dValue + Math.Sqrt(1 + (dValue ^ 2)))
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Inverse hyperbolic cosine, also computed from a logarithm identity. Its real domain is x ≥
    ''' 1.
    ''' </summary>
    Friend Class CFunc_ACosh
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.ACosh
            End Get
        End Property

        Public Sub New()
            MyBase.New("Acosh", "Returns the arc hyperbolic cosine of an angle.", "10086", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Angle", "The angle whose arc hyperbolic cosine is to be calculated.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim zValue As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, zValue, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                Dim dValue As Double = modCalc.gCastToFloat_re(zValue, env)
                ' acosh(x) = 2·ln(√((x+1)/2) + √((x−1)/2)). For x = 1 the roots are 1 and 0,
                ' giving 2·ln 1 = 0. For x = 3 it is 2·ln(1.4142 + 1), about 1.7627. Below 1 the
                ' second Math.Sqrt receives a negative number and returns NaN, so the result is
                ' NaN.
                objectRet = (2 * Math.Log(Math.Sqrt((dValue + 1) / 2) + Math.Sqrt((dValue - 1) / 2)))
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Inverse hyperbolic tangent from the difference of two logarithms. Its real domain is
    ''' strictly between -1 and 1.
    ''' </summary>
    Friend Class CFunc_ATanh
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.ATanh
            End Get
        End Property

        Public Sub New()
            MyBase.New("Atanh", "Returns the arc hyperbolic tangent of an angle.", "10090", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Angle", "The angle whose arc hyperbolic tangent is to be calculated.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim zValue As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, zValue, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                Dim dValue As Double = modCalc.gCastToFloat_re(zValue, env)
                ' atanh(x) = (ln(1+x) − ln(1−x)) / 2. For x = 0.5 this is (0.4055 + 0.6931) / 2,
                ' about 0.5493. At x = 1, Math.Log(0) is negative infinity, so the result is
                ' positive infinity (negative infinity at -1). Beyond -1..1 one Log gets a
                ' negative number and the result is NaN.
                objectRet = ((Math.Log(1 + dValue) - Math.Log(1 - dValue)) / 2)
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Trigonomical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

#End Region 'Trigonomical

#Region " Mathematical "

    ''' <summary>
    ''' Absolute value. Even whole-number input comes back as a Double, since the cast goes through
    ''' float first.
    ''' </summary>
    Friend Class CFunc_Abs
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Abs
            End Get
        End Property

        Public Sub New()
            MyBase.New("Abs", "Returns the absolute (positive) size of a number.", "10084", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Number", "The number whose size to return.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim zValue As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, zValue, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                Dim dValue As Double = modCalc.gCastToFloat_re(zValue, env)
                ' Abs(-3) is returned as the Double 3 and Abs(2.5) as 2.5, consistent with the
                ' Float return type declared below.
                objectRet = Math.Abs(dValue)
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Converts radians to degrees.
    ''' </summary>
    Friend Class CFunc_Degrees
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Degrees
            End Get
        End Property

        Public Sub New()
            ' The name handed to the base is Deg, which differs from both the class name and the
            ' EFunctionType.Degrees member it reports.
            MyBase.New("Deg", "Converts an angle from radians to degrees.", "10096", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Radians", "The angle in radians to convert into degrees.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim Radians As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, Radians, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                Dim dArg As Double = modCalc.gCastToFloat_re(Radians, env)
                ' 180·x/π. For x = π the result is 180, and for x = 1 it is about 57.2958. It is
                ' the inverse of Rad.
                objectRet = 180 * dArg / Math.PI
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' Converts degrees to radians. The class name is spelled Radions while its reported type is
    ''' EFunctionType.Radians.
    ''' </summary>
    Friend Class CFunc_Radions
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Radians
            End Get
        End Property

        Public Sub New()
            ' Registered under the name Rad, pairing with Deg for the opposite conversion.
            MyBase.New("Rad", "Converts an angle from degrees into radians.", "10137", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Degrees", "The angle in degrees to convert into radians.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim Degrees As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, Degrees, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                Dim dArg As Double = modCalc.gCastToFloat_re(Degrees, env)
                ' x·π/180. An input of 180 gives π, about 3.1416, and 90 gives π/2, the value Sin
                ' needs to return 1.
                objectRet = dArg * Math.PI / 180
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

    ''' <summary>
    ''' e raised to a Float power.
    ''' </summary>
    Friend Class CFunc_Exp
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Exp
            End Get
        End Property

        Public Sub New()
            MyBase.New("Exp", "Returns e raised to the power of X.", "10097", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Float, "Power", "The power by which e is to be raised.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim Power As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, Power, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                Dim dPower As Double = modCalc.gCastToFloat_re(Power, env)
                ' Math.Exp(0) is 1 and Math.Exp(1) is e, about 2.71828. Powers above roughly
                ' 709.78 overflow to positive infinity, and very negative powers approach 0.
                objectRet = Math.Exp(dPower)
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Float)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Mathematical
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

#End Region 'Mathematical

End Namespace 'IXTETO.calc.functions
