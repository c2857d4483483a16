Imports System
Namespace RegVer
''' <summary>
''' Declares seven entry points of the native RegVerLib.dll, called through platform invoke with
''' string and integer arguments and an Integer result; what they store is decided inside the
''' library.
''' </summary>
Public Class Un_Reg
    ''' <summary>
    ''' A Declare without Ansi or Unicode marshals these strings as ANSI, so the library receives
    ''' single-byte strings.
    ''' </summary>
    Public Declare Function InsertProgInstall Lib "RegVerLib.dll" (ByVal ProID As String, ByVal strPath As String, ByVal strVersion As String, ByVal strDesc As String, ByVal strRecify As String, ByVal strProductPath As String, ByVal type As Integer) As Integer
    Public Declare Function InsertVerRec Lib "RegVerLib.dll" (ByVal ProID As String, ByVal strPath As String, ByVal strVersion As String, ByVal strDesc As String, ByVal strRecify As String, ByVal strProductPath As String) As Integer
    Public Declare Function UPdateVerReg Lib "RegVerLib.dll" (ByVal VerID As String, ByVal ProID As String, ByVal strPath As String, ByVal strVersion As String, ByVal strDesc As String, ByVal strRecify As String) As Integer
    ''' <summary>
    ''' The product id comes before the version id here, while UPdateVerReg takes the version id
    ''' first.
    ''' </summary>
    Public Declare Function DeleteVerReg Lib "RegVerLib.dll" (ByVal ProID As String, ByVal VerID As String) As Integer
    Public Declare Function InsertProgUnInstall Lib "RegVerLib.dll" (ByVal ProID As String, ByVal strPath As String, ByVal strVersion As String, ByVal strDesc As String, ByVal strRecify As String, ByVal strProductPath As String, ByVal ModuleType As Integer) As Integer
    Public Declare Function UPdateProgReg Lib "RegVerLib.dll" (ByVal ProdID As String, ByVal strModule As String, ByVal strPath As String, ByVal strVersion As String, ByVal strDesc As String, ByVal strRecify As String, ByVal strProductPath As String, ByVal ModuleType As Integer) As Integer
    ''' <summary>
    ''' The module name comes before the product id, the reverse of UPdateProgReg.
    ''' </summary>
    Public Declare Function DeleteProgReg Lib "RegVerLib.dll" (ByVal strModule As String, ByVal strProdID As String, ByVal Type As Integer) As Integer
End Class
End Namespace
