' Gates and formats log output. CLog keeps, for each registered key, a CLogLevel that holds a
' current level plus a stack of earlier ones, and it writes keyed text only when the level falls
' within that key's current level. Passing text goes to an ILogTarget, which may first rewrite it
' through QualifyComemnt and then prefixes three spaces per indent step before DoPrint. Level,
' indent and logging calls all hold one mutex; AddLogKey, SetLogTarget and StopLogging do not. The
' deploy and null targets discard text, and the base DoPrint prints nothing.
Namespace general
Public Class CLogLevel
    ''' <summary>
    ''' Holds earlier levels, which PopLevel restores in last-in, first-out order.
    ''' </summary>
    Private m_stkLevel As New Stack
    ''' <summary>
    ''' Starts at 0, so only levels at or below 0 pass until a PushLevel.
    ''' </summary>
    Private m_iCurrentLevel As Integer = 0
    Private m_iGlobalCeiling As Integer = 999
    ''' <summary>
    ''' Saves the current level before replacing it; each push needs one matching PopLevel.
    ''' </summary>
    Friend Sub PushLevel(ByVal iLevel As ell)
        m_stkLevel.Push(m_iCurrentLevel)
        m_iCurrentLevel = iLevel
    End Sub
    Friend Sub PopLevel()
        ' Popping more times than pushing finds the stack empty, and Stack.Pop then throws
        ' InvalidOperationException.
        m_iCurrentLevel = m_stkLevel.Pop()
    End Sub
    Public ReadOnly Property bIsIn(ByVal iLevel As ell) As Boolean
        Get
            ' A level passes only when it is at or below both the current level and the fixed
            ' ceiling of 999. For example, after PushLevel(3) a level of 3 passes and a level of 4
            ' does not.
            Return (iLevel <= m_iCurrentLevel And iLevel <= m_iGlobalCeiling)
        End Get
    End Property
End Class

Friend Class CLogTarget_Deploy
    Inherits CLogTarget
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Overriding Log drops the text before any indenting or DoPrint, so this target writes
    ''' nothing.
    ''' </summary>
    Public Overrides Sub Log(ByVal sComment As String)
    End Sub
    Public Overrides Sub DoPrint(ByVal sComment As String)
    End Sub
End Class

Friend Class CLogTarget_Null
    Inherits CLogTarget
    Public Sub New()
        MyBase.New()
    End Sub


    Public Overrides Sub Log(ByVal sComment As String)
    End Sub

    Public Overrides Sub DoPrint(ByVal sComment As String)
    End Sub


End Class

''' <summary>
''' Keeps the base Log, which indents the text and calls DoPrint.
''' </summary>
Friend Class CLogTarget_Debug
    Inherits CLogTarget
    Public Sub New()
        MyBase.new()
    End Sub
End Class

Public Class CLogTarget
    Implements ILogTarget

    ''' <summary>
    ''' Current indent depth; it never goes below 0, because DecIndent stops at 0 and SetIndent
    ''' ignores negative values.
    ''' </summary>
    Private m_iIndents As Integer = 0

    Public Sub New()
        MyBase.new()
    End Sub

    Public Sub DecIndent() Implements ILogTarget.DecIndent
        If m_iIndents > 0 Then
            m_iIndents -= 1
        End If
    End Sub

    ''' <summary>
    ''' Returns the depth before the increment, so a caller can restore it later with SetIndent.
    ''' </summary>
    Public Function IncIndent() As Integer Implements ILogTarget.IncIndent
        Dim iIndentsPrev As Integer = m_iIndents
        m_iIndents += 1
        Return iIndentsPrev
    End Function
    Public Overridable Sub Log(ByVal sComment As String) Implements ILogTarget.Log
        Dim sIndent As String = ""
        ' Three spaces per indent step: a depth of 2 gives six spaces before the text.
        sIndent = sIndent.PadRight(m_iIndents * 3, " ")
        sComment = sIndent & sComment

        Me.DoPrint(sComment)


    End Sub

    Public Overridable Sub DoPrint(ByVal sComment As String)

    End Sub

    Public Sub SetIndent(ByVal iIndent As Integer) Implements ILogTarget.SetIndent
        If iIndent >= 0 Then
            m_iIndents = iIndent
        End If
    End Sub

    Public Overridable Function StartLogging(ByRef sError As String) As Boolean Implements ILogTarget.StartLogging
        Return True
    End Function

    Public Overridable Sub StopLogging() Implements ILogTarget.StopLogging

    End Sub

    ''' <summary>
    ''' Empty hook that CLog.Log calls just before Log; because the argument is ByRef, an override
    ''' can rewrite the text.
    ''' </summary>
    Public Overridable Sub QualifyComemnt(ByRef sComment As String) Implements ILogTarget.QualifyComemnt
    End Sub

End Class

Public Class CLog
    Private m_zLogLevels As New Collection
    Private m_LogTarget As ILogTarget = New CLogTarget_Null

    ''' <summary>
    ''' Replaces the target without taking the mutex.
    ''' </summary>
    Public Sub SetLogTarget(ByVal LogTarget As ILogTarget)
        m_LogTarget = LogTarget

    End Sub
    ''' <summary>
    ''' One mutex guards level lookups, target calls and indent changes; a Mutex can be re-entered
    ''' by the thread that owns it.
    ''' </summary>
    Dim m_mutex As New System.Threading.mutex

    Public Sub New(ByVal LogTarget As ILogTarget)
        MyBase.new()
        m_LogTarget = LogTarget
    End Sub

    Public Sub AddLogKey(ByVal sKey As String)
        ' Each key gets a fresh CLogLevel at level 0; Collection.Add throws when the key is
        ' already present.
        m_zLogLevels.Add(New CLogLevel, sKey)
    End Sub

    ''' <summary>
    ''' Returns Nothing for an unknown key: pushes and pops are then skipped, IsLevel returns False
    ''' and keyed Log writes nothing.
    ''' </summary>
    Private ReadOnly Property p_LogLevel(ByVal sKey As String) As CLogLevel
        Get
            If m_zLogLevels.Contains(sKey) Then
                Return m_zLogLevels(sKey)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public Sub PopLevel(ByVal skey As String)
        m_mutex.WaitOne()
        Dim LogLevel As CLogLevel = p_LogLevel(skey)
        If LogLevel IsNot Nothing Then
            LogLevel.PopLevel()
        End If
        m_mutex.ReleaseMutex()
    End Sub

    Public Sub PushLevel(ByVal sKey As String, ByVal iLevel As ell)
        m_mutex.WaitOne()
        Dim LogLevel As CLogLevel = p_LogLevel(sKey)
        If LogLevel IsNot Nothing Then
            LogLevel.PushLevel(iLevel)
        End If
        m_mutex.ReleaseMutex()
    End Sub
    Public Function IncIndent() As Integer
        m_mutex.WaitOne()
        Dim iIndentPrev As Integer = m_LogTarget.IncIndent()
        m_mutex.ReleaseMutex()
        Return iIndentPrev
    End Function
    Public Sub DecIndent()
        m_mutex.WaitOne()
        m_LogTarget.DecIndent()
        m_mutex.ReleaseMutex()
    End Sub

    Public Sub SetIndent(ByVal iIndent As Integer)
        m_mutex.WaitOne()
        m_LogTarget.SetIndent(iIndent)
        m_mutex.ReleaseMutex()
    End Sub
    Public Function IsLevel(ByVal sKey As String, ByVal Level As ell) As Boolean
        Dim bIsLevel As Boolean = False
        m_mutex.WaitOne()
        Dim LogLevel As CLogLevel = p_LogLevel(sKey)
        If LogLevel IsNot Nothing Then
            bIsLevel = LogLevel.bIsIn(Level)
        Else
            bIsLevel = False
        End If
        m_mutex.ReleaseMutex()
        Return bIsLevel
    End Function

    Public Sub Log(ByVal sComment As String)
        m_mutex.WaitOne()
        ' The target may rewrite the comment in place before it is written.
        m_LogTarget.QualifyComemnt(sComment)
        m_LogTarget.Log(sComment)
        m_mutex.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Text is dropped for an unknown key or for a level above the key's current level. The inner
    ''' Log call takes the same mutex again on this thread, and each acquisition is released by its
    ''' own ReleaseMutex.
    ''' </summary>
    Public Sub Log(ByVal sKey As String, ByVal Level As ell, ByVal sComment As String)
        m_mutex.WaitOne()
        Dim LogLevel As CLogLevel = p_LogLevel(sKey)
        If LogLevel IsNot Nothing Then
            If LogLevel.bIsIn(Level) Then
                Log(sComment)
            End If
        End If
        m_mutex.ReleaseMutex()
    End Sub

    Public Sub StopLogging()
        ' Skipped when no target is set.
        If m_LogTarget IsNot Nothing Then
            m_LogTarget.StopLogging()

        End If
    End Sub

End Class
End Namespace
