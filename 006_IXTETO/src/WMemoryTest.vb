' Test form for database memory use: Add attaches a file database at a fixed folder and keeps it
' in m_zDatabases, Remove disconnects and drops the oldest, and the form title shows the current
' count.
Option Strict On
Option Explicit On

Imports IXTETO.Element
Imports IXTETO.calc
Imports IXTETO.Storage

Public Class WMemoryTest

  Friend m_zDatabases As New Microsoft.VisualBasic.Collection

  Private Sub c_btnAdd_Click(sender As System.Object, e As System.EventArgs) Handles c_btnAdd.Click
    Dim s As CStorage_File
    Dim Env As New CNullEnv
    Dim d As CDataBase
    Dim attachState As EAttachState
    s = New CStorage_File("C:\NewDataBases\test\", "test", Env)
    ' d goes in unassigned and is stored only when the attach reports Attatched_Full.
    attachState = s.AttachToDatabaseShellAndInfrastructure_io(d)
    If attachState = Storage.EAttachState.Attatched_Full Then
      Me.m_zDatabases.Add(d, Nothing, Nothing, Nothing)
    End If
    d = Nothing : s = Nothing
    Me.Text = m_zDatabases.Count.ToString
  End Sub

  Private Sub c_btnRemove_Click(sender As System.Object, e As System.EventArgs) Handles c_btnRemove.Click
    If m_zDatabases.Count > 0 Then
      ' Collection indices start at 1, so this is the oldest database added.
      Dim db As CDataBase = CType(m_zDatabases.Item(1), CDataBase)
      db.Disconnect_WithoutStop("", EVolume.Quiet, Element.ERaiseDisconnectedEvent.No)
      m_zDatabases.Remove(1)
      db = Nothing
    End If
    Me.Text = m_zDatabases.Count.ToString
  End Sub

  Private Sub c_btnGarbageCollect_Click(sender As System.Object, e As System.EventArgs) Handles c_btnGarbageCollect.Click
    ' Collection is forced before the counters are read and shown.
    GC.Collect()
    Dim s As String = m_iNumberOfDataBasesInstanciated.ToString & vbCrLf
    s = s & m_iNumberOfEiidsInstanciated.ToString & vbCrLf
    c_lblComment.Text = s
  End Sub
End Class
