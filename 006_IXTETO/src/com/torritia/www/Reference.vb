' Client proxy for a SOAP web service that offers Activate and DeActivate licence operations, each
' callable synchronously or asynchronously with a completion event. The endpoint address comes
' from the application settings. The Url and UseDefaultCredentials properties shadow the base
' ones, so the current user's default credentials are switched on for a local endpoint and
' switched off again when the URL moves away from it, unless the caller has set them. Async calls
' go through a lazily created callback that wraps the raw results in a typed event-args class,
' whose Result rethrows any error.
Option Strict On
Option Explicit On


Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace com.torritia.www
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="http://TorriTia.com/")>  _
    Partial Public Class Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first async call and reused afterwards.
        ''' </summary>
        Private ActivateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeActivateOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Becomes True once UseDefaultCredentials is assigned through the shadowing property;
        ''' after that, Url changes no longer alter the credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The address goes through the shadowing Url setter like any later assignment.
            Me.Url = My.MySettings.Default.IXTETO_com_torritia_www_Service
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment goes through the shadowing setter, which marks the value as
                ' explicit, so the next line must reset the flag. Otherwise, a later move to a
                ' remote URL would leave default credentials on.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are dropped only when the URL moves from a local endpoint to
                ' a non-local one and the setting came from the constructor, not from a caller.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event ActivateCompleted As ActivateCompletedEventHandler
        
        Public Event DeActivateCompleted As DeActivateCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/Activate", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Activate(ByVal sLicenceKey As String, ByVal sActivationRequestKey As String, ByVal sComment As String) As String
            ' Invoke sends the request described by this method's SoapDocumentMethod attribute and
            ' returns the response values, the first of which is the returned string.
            Dim results() As Object = Me.Invoke("Activate", New Object() {sLicenceKey, sActivationRequestKey, sComment})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ActivateAsync(ByVal sLicenceKey As String, ByVal sActivationRequestKey As String, ByVal sComment As String)
            Me.ActivateAsync(sLicenceKey, sActivationRequestKey, sComment, Nothing)
        End Sub
        
        Public Overloads Sub ActivateAsync(ByVal sLicenceKey As String, ByVal sActivationRequestKey As String, ByVal sComment As String, ByVal userState As Object)
            ' The callback is created once and shared by every later Activate call.
            If (Me.ActivateOperationCompleted Is Nothing) Then
                Me.ActivateOperationCompleted = AddressOf Me.OnActivateOperationCompleted
            End If
            ' userState identifies this call in the completion event and in CancelAsync.
            Me.InvokeAsync("Activate", New Object() {sLicenceKey, sActivationRequestKey, sComment}, Me.ActivateOperationCompleted, userState)
        End Sub
        
        Private Sub OnActivateOperationCompleted(ByVal arg As Object)
            ' ActivateCompletedEvent is the delegate field VB keeps for the event; with no handler
            ' attached, the completion is dropped.
            If (Not (Me.ActivateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ActivateCompleted(Me, New ActivateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/DeActivate", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeActivate(ByVal sLicenceKey As String, ByVal sDeactivationCode As String) As String
            Dim results() As Object = Me.Invoke("DeActivate", New Object() {sLicenceKey, sDeactivationCode})
            ' The first response value is the operation's string result.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub DeActivateAsync(ByVal sLicenceKey As String, ByVal sDeactivationCode As String)
            Me.DeActivateAsync(sLicenceKey, sDeactivationCode, Nothing)
        End Sub
        
        Public Overloads Sub DeActivateAsync(ByVal sLicenceKey As String, ByVal sDeactivationCode As String, ByVal userState As Object)
            ' The callback is created once and shared by every later DeActivate call.
            If (Me.DeActivateOperationCompleted Is Nothing) Then
                Me.DeActivateOperationCompleted = AddressOf Me.OnDeActivateOperationCompleted
            End If
            Me.InvokeAsync("DeActivate", New Object() {sLicenceKey, sDeactivationCode}, Me.DeActivateOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeActivateOperationCompleted(ByVal arg As Object)
            ' With no DeActivateCompleted handler attached, the completion is dropped.
            If (Not (Me.DeActivateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeActivateCompleted(Me, New DeActivateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending async call that was started with the same userState.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing or the empty string is treated as not local, before any parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' New Uri throws UriFormatException for a relative or malformed address.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Local means the host is localhost in any letter case, on port 1024 or higher; any
            ' other host or a lower port is treated as remote.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ActivateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw response values; Result reads the first one.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' RaiseExceptionIfNecessary throws if the call failed or was cancelled, so Result
                ' yields a value only from a completed call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DeActivateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' As for Activate, a failed or cancelled call throws here instead of returning a
                ' value.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
