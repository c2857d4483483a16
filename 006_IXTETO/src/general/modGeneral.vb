' Holds application-wide state and helpers: a record of application paths, a shared property
' exposing it, the global log, file-path splitting and control-tree teardown. A debug module lets
' tests make chosen disk operations fail. A Prime call arms a counter, and each matching
' DiskXxxError_io call counts it down and throws an IOException when it reaches zero. The log keys
' are string constants that the module constructor registers on the log it creates.
Namespace general
Public Class CAppData
   Public StartupPath As String
   Public UserAppDataPath As String
   Public LocalUserAppDataPath As String
   Public ExecutablePath As String
End Class

Module modDebug
   ''' <summary>
   ''' A zero count means disarmed. The three counters are independent, so read, write and creation
   ''' failures can be primed separately.
   ''' </summary>
   Private g_iIoReadThrowCount As Integer = 0
   Private g_iIoWriteThrowCount As Integer = 0
   Private g_iIoCreationThrowCount As Integer = 0
   Friend g_bWaitFail As Boolean = False
   Friend g_WTestIXTETO As IXTETO.test.WTestIXTETO

   Friend Sub PrimeReadIoThrow(Optional ByVal iCount As Integer = 1)
      g_iIoReadThrowCount = iCount
   End Sub

   Friend Sub PrimeWriteIoThrow(Optional ByVal iCount As Integer = 1)
      g_iIoWriteThrowCount = iCount
   End Sub

   Friend Sub PrimeCreationIoThrow(Optional ByVal iCount As Integer = 1)
      g_iIoCreationThrowCount = iCount
   End Sub

   ''' <summary>
   ''' The count is passed ByRef, so the module field itself is decremented. With a count of 3, the
   ''' first two calls only decrement and the third logs and throws, leaving 0. Calls after that do
   ''' nothing until the counter is primed again.
   ''' </summary>
   Private Sub Throw_io(ByRef iIoThrowCount As Integer)
      If iIoThrowCount > 0 Then
         iIoThrowCount = iIoThrowCount - 1
         If iIoThrowCount = 0 Then
            g_Log.Log(modGenerlPublic.k_sLK_General, ELL.Er, "DEDBUG IO THROW DEDBUG IO THROW DEDBUG IO THROW DEDBUG IO THROW DEDBUG IO THROW ")
            Throw New System.IO.IOException("Error artificially generated as part of testing")
         End If
      End If
   End Sub

   Public Sub DiskReadError_io()
      Throw_io(g_iIoReadThrowCount)
   End Sub

   Public Sub DiskWriteError_io()
      Throw_io(g_iIoWriteThrowCount)
   End Sub

   Public Sub DiskCreationError_io()
      Throw_io(g_iIoCreationThrowCount)
   End Sub

End Module

Public Module PubGen
   Friend g_AppData As CAppData

   Public Property p_AppData() As CAppData
      Get
         Return g_AppData
      End Get
      Set(ByVal value As CAppData)
         g_AppData = value
      End Set
   End Property

End Module

Public Module modGenerlPublic

   ''' <summary>
   ''' The field starts with a null target, and the module constructor below replaces it with a
   ''' deploy-target log.
   ''' </summary>
   Public g_Log As New CLog(New CLogTarget_Null())

   Public Sub SetActIconFolder(ByVal sIconFolder As String)
      SetIconFolder(sIconFolder)
   End Sub

   Public Sub gSplitFilePath(ByVal sFilePath As String, ByRef sPath As String, ByRef sName As String, ByRef sExt As String, Optional ByRef sNameDotExt As String = "")
      ' "\" and, for the paths Mono's dialogs return, "/" are separators. "C:\a\b.txt" gives
      ' "C:\a\", "b.txt", "b" and "txt". With neither, sPath is "" and sNameDotExt is the whole input.
      Dim i As Integer = sFilePath.LastIndexOfAny(New Char() {"\"c, "/"c})
      sPath = Left(sFilePath, i + 1)
      sNameDotExt = Right(sFilePath, Len(sFilePath) - (i + 1))
      i = sNameDotExt.LastIndexOf(".")
      ' Because the test is i > 0, a name such as ".txt" with a leading dot counts as having no
      ' extension. In that case, and when there is no dot, sName and sExt keep whatever values the
      ' caller passed in.
      If i > 0 Then
         sExt = Right(sNameDotExt, Len(sNameDotExt) - i - 1)
         sName = Left(sNameDotExt, i)
      End If
   End Sub

   Public Sub TearDownAndDispose_ControlTree(ByVal c As Control)
      If Not c Is Nothing Then
         TearDown_ControlTree(c)
         c.Dispose()
      End If
   End Sub

   ''' <summary>
   ''' Recurses depth-first, so every descendant goes through TearDownValue before its parent does.
   ''' </summary>
   Public Sub TearDown_ControlTree(ByVal c As Control)
      If Not c Is Nothing Then
         Dim c2 As Control
         For Each c2 In c.Controls
            TearDown_ControlTree(c2)
         Next
         TearDownValue(c)
      End If
   End Sub

   Public Const k_sLK_Session As String = "Session"
   Public Const k_sLK_Write As String = "Write"
   Public Const k_sLK_Read As String = "Read"
   Public Const k_sLK_Create As String = "Create"
   Public Const k_sLK_ElLife As String = "ElLife"
   Public Const k_sLK_General As String = "General"
   Public Const k_sLK_Keyboard As String = "Keyboard"
   Public Const k_sLK_Coms As String = "Coms"
   Public Const k_sLK_Macro As String = "Macro"


   ' // ========================================================================================
   ' //                         CONFIGURE LOG UNIT
   ' // ========================================================================================
   Sub New()
      ' All nine key constants above are registered on the new log.
      g_Log = New CLog(New CLogTarget_Deploy())
      g_Log.AddLogKey(k_sLK_Coms)
      g_Log.AddLogKey(k_sLK_Create)
      g_Log.AddLogKey(k_sLK_ElLife)
      g_Log.AddLogKey(k_sLK_General)
      g_Log.AddLogKey(k_sLK_Keyboard)
      g_Log.AddLogKey(k_sLK_Macro)
      g_Log.AddLogKey(k_sLK_Read)
      g_Log.AddLogKey(k_sLK_Session)
      g_Log.AddLogKey(k_sLK_Write)

   End Sub

End Module
End Namespace
