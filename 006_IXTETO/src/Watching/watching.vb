' Collects change notifications: a watchable object forwards each change description to every
' registered watcher. Each watcher folds descriptions with the same key into one by OR-ing their
' flags, until GetAndClearChanges hands over the batch and starts an empty one. Registration is
' recorded on both sides, so a watcher can remove itself from every watchable it joined.
Namespace Watching

Friend MustInherit Class CChangeEventDescription

    Friend m_eChange As Integer

    Friend MustOverride Function Copy() As CChangeEventDescription
    Friend Sub New(ByVal iChange As Integer)

        m_eChange = iChange

    End Sub

    Friend MustOverride ReadOnly Property p_sKey() As String

    Friend Overridable Sub Merge(ByVal ced As CChangeEventDescription)

        ' Example: flags 1 merged with 4 leave 5, and IsChangeFlagSet(4) then returns True while
        ' IsChangeFlagSet(2) returns False.
        m_eChange = m_eChange Or ced.m_eChange


    End Sub

    Friend Function IsChangeFlagSet(ByVal iFlag As Int32) As Boolean

        Return (m_eChange And iFlag) <> 0

    End Function

    Friend MustOverride ReadOnly Property p_sType() As String

End Class


Friend Class CEventArgs_EndOfWatchSession
    Inherits EventArgs

    Friend m_zChanges As Collection
    Friend m_eventargs_EndOfSynchronization As IXTETO.general.CEventArgs_EndOfSynchronization

    Public Sub New(ByVal zChanges As Collection, ByVal eventargs_EndOfSynchronization As IXTETO.general.CEventArgs_EndOfSynchronization)
        MyBase.New()

        m_zChanges = zChanges
        m_eventargs_EndOfSynchronization = eventargs_EndOfSynchronization
    End Sub


End Class

Friend Class CWatchable


    Private m_zWatchers As New Collection


    Friend Sub RegisterWatcher(ByVal iw As CWatcher)

        ' Watchers are keyed by p_sKey, so registering the same watcher twice has no effect.
        If m_zWatchers.Contains(iw.p_sKey) = False Then
            m_zWatchers.Add(iw, iw.p_sKey)
            iw.AddWatchable(Me)
        End If


    End Sub

    Friend Sub UnRegisterAllWatchers()

        ' The watchers' own lists are not updated; their later UnregisterFromAllWatchables still
        ' works because UnRegisterWatcher ignores absent keys.
        m_zWatchers = New Collection

    End Sub

    Friend Sub UnRegisterWatcher(ByVal iw As CWatcher)

        If m_zWatchers.Contains(iw.p_sKey) = True Then
            m_zWatchers.Remove(iw.p_sKey)
        End If

    End Sub

    Friend Sub DistributeChangeToWatchers(ByVal ced As CChangeEventDescription)

        Dim w As CWatcher
        For Each w In m_zWatchers
            w.AddChange(ced)
        Next

    End Sub

End Class


Friend Class CWatcher

    Private Shared m_iNextKey As Int32
    Private m_skey As String
    Friend m_zcedChanges As New Collection


    Friend m_eseh As EndOfSessionEventHandler

    Friend m_zwatchablesRegisteredAt As New Collection

    Friend Sub AddWatchable(ByVal w As CWatchable)

        m_zwatchablesRegisteredAt.Add(w)

    End Sub

    Friend Sub UnregisterFromAllWatchables()

        Dim w As CWatchable
        For Each w In m_zwatchablesRegisteredAt
            w.UnRegisterWatcher(Me)
        Next

        m_zwatchablesRegisteredAt = New Collection


    End Sub

    ReadOnly Property p_sKey() As String
        Get
            Return m_skey
        End Get
    End Property


    Friend Function GetAndClearChanges() As Collection

        Dim zReturn As Collection

        If m_zcedChanges Is Nothing Then
            zReturn = New Collection
        Else
            zReturn = m_zcedChanges
        End If

        ' The caller owns the returned collection; later changes go into a new one.
        m_zcedChanges = New Collection

        Return zReturn

    End Function

    Public Sub AddChange(ByVal cedNew As CChangeEventDescription)

        If m_zcedChanges.Contains(cedNew.p_sKey) = True Then

            Dim cedAgg As CChangeEventDescription = m_zcedChanges.Item(cedNew.p_sKey)

            cedAgg.Merge(cedNew)


        Else

            ' A copy is stored because the same description goes to every watcher; merging into
            ' the caller's object would carry one watcher's flags to the others.
            m_zcedChanges.Add(cedNew.Copy, cedNew.p_sKey)

        End If

    End Sub

    Sub New()

        ' Keys come from a counter shared by all watchers, so the first gets "1" and the next "2".
        m_iNextKey += 1

        m_skey = m_iNextKey.ToString.Trim

    End Sub


End Class

End Namespace
