' Serves as the shared base for calculation functions. It holds the name shown to users, a hint, a
' help link and the declared CArgument list, while subclasses supply the return type, category,
' function type and resolution. The tooltip, ToString and IText members all reuse m_sDisplay, and
' p_sFullDisplay joins the argument names into a call-style signature. Argument terms are resolved
' one at a time through TryGetArg_tr, which passes each one to that term's own DoResolve_try_tr.
Imports System.Collections.ObjectModel
Imports IXTETO.General
Imports IXTETO.calc.functions

Namespace calc
Friend MustInherit Class CFunction
    Implements IToolTipProvider
    Implements IText

    Friend m_sDisplay As String
    Friend m_sHint As String = ""
    ''' <summary>
    ''' Holds CArgument objects in a 1-based Visual Basic Collection; p_PrimeArg and p_sFullDisplay
    ''' read it in insertion order.
    ''' </summary>
    Friend m_zArguments As New Collection()
    Friend m_bMethod As Boolean = False
    Friend m_ExtendedArgs As EExtendableArguments = EExtendableArguments.No
    Friend m_sHelpLink As String = ""
    Public ReadOnly Property p_sHelpLink() As String
        Get
            Return m_sHelpLink
        End Get
    End Property
    Friend MustOverride Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
    Public Overridable Function IsOkToExecute(ByVal env As IEnv, ByVal dtContext As CDataType, ByVal zArgTerms As Collection(Of CTerm)) As String
        Return ""
    End Function

    Friend MustOverride ReadOnly Property p_FunctionCategory() As EFunctionCategory
    ''' <summary>
    ''' Asks the subclass for its return type with no argument terms, so the answer depends only on
    ''' env and dtContext. The result is False when no type comes back or sError is filled;
    ''' otherwise it is whatever IsCompatibleWith reports against dtRequired.
    ''' </summary>
    Friend Function IsTypePossible(ByVal env As IEnv, ByVal dtContext As CDataType, ByVal dtRequired As CDataType, ByRef sError As String) As Boolean
        Dim bOK As Boolean = False
        Dim dtDeclared As CDataType = GetReturnType(Nothing, env, dtContext, sError)
        If dtDeclared IsNot Nothing And sError & "" = "" Then
            bOK = dtDeclared.IsCompatibleWith(dtRequired)
        End If
        Return bOK
    End Function
    Friend MustOverride ReadOnly Property p_Type() As EFunctionType

    Friend Overridable ReadOnly Property p_sMinimumDescription() As String
        Get
            Return m_sDisplay
        End Get
    End Property
    Friend Overridable Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
        Return m_sDisplay
    End Function

    Friend ReadOnly Property p_PrimeArg() As CArgument
        Get
            ' The Collection is 1-based, so index 1 is the first declared argument; with zero
            ' arguments the property yields Nothing instead of failing on the index.
            If p_NumArgs > 0 Then
                Return CType(m_zArguments(1), CArgument)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Friend ReadOnly Property p_NumArgs() As Integer
        Get
            If m_zArguments IsNot Nothing Then
                Return m_zArguments.Count
            Else
                Return 0
            End If
        End Get
    End Property

    Public Sub New(ByVal sDisplay As String, ByVal sHint As String, ByVal sHelpLink As String, Optional ByVal ExtendableArguments As EExtendableArguments = EExtendableArguments.No)
        m_sDisplay = sDisplay
        m_sHint = sHint
        m_sHelpLink = sHelpLink
        m_ExtendedArgs = ExtendableArguments
    End Sub

    Public Overrides Function ToString() As String
        Return m_sDisplay
    End Function

    ''' <summary>
    ''' nArg counts from 1 like the declared arguments, but zArgs is a 0-based generic Collection,
    ''' so argument 1 maps to zArgs(0). The term's value lands in objectArg and its status is
    ''' returned unchanged.
    ''' </summary>
    Protected Function TryGetArg_tr(ByVal nArg As Integer, ByVal zArgs As System.Collections.ObjectModel.Collection(Of CTerm), ByVal ua As CUpdateArgs, ByVal val As Object, ByVal valThis As CResAssist, ByRef objectArg As Object, ByVal TransType As ETransType, Optional ByVal OkToReturnNothing As EOkToReturnNothing = EOkToReturnNothing.No) As ETryOpenResult
        Dim RetVal As ETryOpenResult = zArgs(nArg - 1).DoResolve_try_tr(val, valThis, ua, objectArg, TransType)

        Return RetVal


    End Function
    Friend Overridable Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As ETryOpenResult
        Dim RetVal As ETryOpenResult
        Return RetVal
    End Function

    Friend Overridable ReadOnly Property p_sDisplay() As String
        Get
            Return m_sDisplay
        End Get
    End Property

#Region "IToolTip implementation"


    Public ReadOnly Property p_ToolTop() As CToolTipDesc Implements IToolTipProvider.p_ToolTop
        Get
            ' The tooltip pairs the signature from p_sFullDisplay with the hint text.
            Return New CToolTipDesc(p_sFullDisplay, m_sHint)
        End Get
    End Property

    Friend ReadOnly Property p_sFullDisplay() As String
        Get
            Dim argCurr As CArgument
            Dim sArgs As String = ""
            ' Example: display "Sum" with arguments "x" and "y" gives "Sum( x , y )"; with no
            ' arguments the result is "Sum(  )" with two spaces between the brackets.
            For Each argCurr In m_zArguments
                If sArgs <> "" Then sArgs &= " , "
                sArgs &= argCurr.m_sDisplay
            Next
            Return m_sDisplay & "( " & sArgs & " )"
        End Get

    End Property
#End Region

#Region "IText implementation"
    Public ReadOnly Property p_sText() As String Implements General.IText.p_sText
        Get
            Return m_sDisplay
        End Get
    End Property
#End Region

End Class
End Namespace
