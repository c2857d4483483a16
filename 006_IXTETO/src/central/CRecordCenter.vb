' Keeps a linear undo/redo history of IRecord actions, with a cursor m_recindexAt and a flag that
' marks the data as changed since the last reset. AddAction throws away any redo branch past the
' cursor before appending. Undo replays the action at the cursor and then steps back, while Redo
' steps forward and then replays, so the cursor stays on the last applied action, or -1 when none
' is applied. Changes to the stack, changes to the flag and each replay raise separate events.
Imports System.Windows.Forms.Control
Imports System.Web.HttpUtility
Imports System.Collections.ObjectModel

Namespace central

Class CRecordCenter

    Friend m_zActions As Collection(Of IRecord)
    Friend m_recindexAt As Integer       'index into the actions; actions up to m_recindexAt are available for undo, later ones for redo

    Friend m_bChangeFlag As Boolean

#Region "Events"
    Public Event Event_AlterationStateChanged As modRtf.EventType_NoArgs
    Public Event Event_RecordStackChanged As modRtf.EventType_NoArgs
    Public Event Event_RecordPlayed As modRtf.EventType_NoArgs


    Public Sub OnRecordPlayed()
        RaiseEvent Event_RecordPlayed(Me, New EventArgs())
    End Sub
    Public Sub OnRecordStackChanged()
        RaiseEvent Event_RecordStackChanged(Me, New EventArgs())
    End Sub
    Public Sub OnAlterationStateChanged()
        RaiseEvent Event_AlterationStateChanged(Me, New EventArgs())
    End Sub
#End Region

    Public Sub New()

        m_zActions = New Collection(Of IRecord)
        ' -1 means no action is applied, so Undo stays unavailable until AddAction runs.
        m_recindexAt = -1

    End Sub

    'set change status to FALSE
    Public Sub ResetChangeFlag()
        p_bChangeFlag = False
    End Sub

    '---------------------------------------------
    'Return true IFF there is one or more Do-Actions not undone
    'AND if current data state <> saved
    Public ReadOnly Property p_bChanged() As Boolean
        Get
            ' All three must hold: once every action is undone the cursor is -1, and the data
            ' counts as unchanged even if the flag is still True.
            Return (m_zActions.Count > 0) And p_bChangeFlag And (m_recindexAt >= 0)
        End Get
    End Property


    '=== ADD
    Public Sub AddAction(ByVal action As Irecord)

        'Action history: Throw away the future branch which is no longer relevant:
        While m_zActions.Count > m_recindexAt + 1
            ' Example: five actions with the cursor at 2 after two undos; indices 4 and 3 are
            ' removed, the new action lands at index 3 and the cursor moves to 3.
            m_zActions.RemoveAt(m_zActions.Count - 1)
        End While

        m_zActions.Add(action)
        m_recindexAt = m_recindexAt + 1
        p_bChangeFlag = True

        OnRecordStackChanged()
    End Sub
    Public ReadOnly Property p_bUndoAvailable() As Boolean
        Get
            Return (m_recindexAt >= 0)
        End Get
    End Property
    Public ReadOnly Property p_bRedoAvailable() As Boolean
        Get
            ' True when an action exists just past the cursor, e.g. with 3 actions and the cursor
            ' at 0, 3 >= 2 holds and Redo replays index 1.
            Return (m_zActions.Count >= m_recindexAt + 2)
        End Get
    End Property

   
    '--- UNDO
    Public Sub Undo()
        If p_bUndoAvailable Then
            ' Undo replays before the cursor moves, the reverse of Redo, so both always act on the
            ' entry between the applied and unapplied parts.
            m_zActions(m_recindexAt).Undo(ERecActions.UpdateAndSelect)
            m_recindexAt = m_recindexAt - 1
            OnRecordPlayed()
        End If
    End Sub
    '--- REDO
    Public Sub Redo()
        If p_bRedoAvailable Then
            m_recindexAt = m_recindexAt + 1
            m_zActions(m_recindexAt).Redo(ERecActions.UpdateAndSelect)
            OnRecordPlayed()
        End If
    End Sub

    Public Sub Clear()
        m_zActions = New Collection(Of IRecord)
        m_recindexAt = -1
        p_bChangeFlag = False

        OnRecordStackChanged()
    End Sub


    Public Property p_bChangeFlag() As Boolean
        Get
            Return m_bChangeFlag
        End Get
        Set(ByVal Value As Boolean)
            ' The event fires only on a real change, so setting the same value twice stays silent.
            If Value <> m_bChangeFlag Then
                m_bChangeFlag = Value
                OnAlterationStateChanged()
            End If
        End Set
    End Property




End Class

End Namespace
