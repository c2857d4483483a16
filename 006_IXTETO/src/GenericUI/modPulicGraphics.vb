' Loads the server status icons from files in the folder given by g_sIconPath; each call creates a
' new Icon object.
Option Explicit On
Option Strict Off

Imports IXTETO.TypeDefinitions
Imports System.Reflection
Imports System.Security.Cryptography
Imports IXTETO.general.modGeneral


Namespace GenericUI
Public Module modPulicGraphics
	
	Public Function GetServerActiveIcon() As drawing.Icon
        Return New Drawing.Icon(g_sIconPath() & "/ServerActive.ico")
    End Function
    Public Function GetServerInactiveIcon() As drawing.Icon
        Return New Drawing.Icon(g_sIconPath() & "/ServerInactive.ico")
    End Function
End Module
End Namespace
