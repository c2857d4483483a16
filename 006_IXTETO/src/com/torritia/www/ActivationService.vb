' Declares the completion-event delegates for the asynchronous Activate and DeActivate web-service
' calls, each receiving the sender and its own completed-event arguments. Option Strict Off allows
' late binding in this file.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports IXTETO.general
Imports System.Windows.Forms

Namespace com.torritia.www
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")> _
    Public Delegate Sub ActivateCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateCompletedEventArgs)


    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")> _
    Public Delegate Sub DeActivateCompletedEventHandler(ByVal sender As Object, ByVal e As DeActivateCompletedEventArgs)

End Namespace
