' Holds a file's name and check-out state, and compares two such snapshots.
Option Explicit On
Option Strict On

Namespace UI_File

Friend Class CFileInfo
  Friend m_sName As String = ""
  Friend m_sCheckOutPath As String = ""
  ''' <summary>
  ''' -1 means the file is not checked out.
  ''' </summary>
  Friend m_idCheckOutTo As Integer = -1
  Friend m_bCheckOutToLocalUser As Boolean = False

  Sub New()

  End Sub

  Public ReadOnly Property p_bIsCheckedOutToOtherUser As Boolean
    Get
      Return (m_idCheckOutTo <> -1 AndAlso Not m_bCheckOutToLocalUser)
    End Get
  End Property


  Friend Function IsSame(ByVal fi As CFileInfo) As Boolean

    If fi.m_sName <> m_sName Then
      Return False
    End If

    If fi.m_bCheckOutToLocalUser <> Me.m_bCheckOutToLocalUser Then
      Return False
    End If

    If fi.p_bIsCheckedOutToOtherUser <> Me.p_bIsCheckedOutToOtherUser Then
      Return False
    End If

    'Is this check out to the local user?
    If fi.m_bCheckOutToLocalUser = True Then
      If fi.m_idCheckOutTo <> Me.m_idCheckOutTo Then
        Return False
      End If
      If fi.m_sCheckOutPath <> Me.m_sCheckOutPath Then
        Return False
      End If
    End If

    Return True

  End Function

End Class
End Namespace
