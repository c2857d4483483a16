' Keeps a stack of forms that own message boxes. GetMsgBoxParentForm returns the most recently
' added form that is not disposed, or Nothing if there is none.
Option Explicit On
Option Strict On
Imports System.Collections.ObjectModel
Namespace UI_General

Public Module modPublicUI_General



  Private m_zformMsgBoxParents As Collection(Of Form) = New Collection(Of Form)

  Public Sub SetMsgBoxParentForm(ByVal formMsgBoxParent As Form)
    m_zformMsgBoxParents.Add(formMsgBoxParent)
  End Sub
  Public Sub ClearMsgBoxParentForm(ByVal formMsgBoxParent As System.Windows.Forms.Form)
    If m_zformMsgBoxParents.Contains(formMsgBoxParent) Then
      ' Add allows duplicates and Remove drops only the first match, so a form that was set twice
      ' needs two clears.
      m_zformMsgBoxParents.Remove(formMsgBoxParent)
    End If
  End Sub
  Public Sub ClearAllMsgBoxParents()
    m_zformMsgBoxParents = New Collection(Of Form)
  End Sub
  Friend Function GetMsgBoxParentForm() As System.Windows.Forms.Form
    Dim form As Form
    For i As Integer = m_zformMsgBoxParents.Count - 1 To 0 Step -1
      form = m_zformMsgBoxParents(i)
      If Not form.IsDisposed Then
        Return form
      End If
    Next
    Return Nothing
  End Function

End Module

End Namespace
