' A panel lists the given backups in a list box, exposes the one the user selects, and raises
' Event_SelectedBackupChanged each time the list box reports a new selection.
Option Explicit On
Imports IXTETO.general
Imports IXTETO.UI_Page

Namespace backup


Friend Class WRestore

    Public Event Event_SelectedBackupChanged As EventType_NoArgs

    ''' <summary>
    ''' Child window names are the parent name plus a suffix.
    ''' </summary>
    Public Overloads Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_lbBackups.SetWinName(sWinName & ".lbBackups")
        Label1.SetWinName(sWinName & ".Label1")
    End Sub

    Public Overloads Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_lbBackups.ClearWinName()
        Label1.ClearWinName()
    End Sub

    Protected Sub OnSelectedBackupChanged()
        RaiseEvent Event_SelectedBackupChanged(Me, New System.EventArgs())
    End Sub

    Public Sub New(ByVal store As Store.CStore, ByVal aBackups() As CBackup)
        InitializeComponent()
        Dim backup As CBackup
        ' Backups are listed in the order of the array.
        For Each backup In aBackups
            c_lbBackups.Items.Add(backup)
        Next
    End Sub

    Public ReadOnly Property p_bkSelected() As CBackup
        Get
            ' Casts the selected item, so it gives Nothing while no backup is selected.
            Return CType(c_lbBackups.SelectedItem, CBackup)
        End Get
    End Property

    Private Sub c_lbBackups_Event_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles c_lbBackups.Event_SelectedIndexChanged
        OnSelectedBackupChanged()
    End Sub
End Class


End Namespace
