' Records a flattened-list change as two sets of element instance ids: ids that were added and ids
' that were removed. Both sets are keyed by each id's p_sLocalInstKey. The constructors copy
' entries either from another description or from caller-supplied collections. Merge folds a
' second description into this one, so several changes can be collected into a single description.
' The key property calls gStop and returns an empty string, and the type text says this change is
' not reported through a watcher.
Option Explicit On
Option Strict On

Imports System.Collections

Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.Watching
Imports IXTETO.UI_General
Imports IXTETO.Store
Imports IXTETO.UI_Commands
Imports IXTETO.UI_Help

Imports TestScript

Namespace GenericUI

Friend Class CChangeEventDescription_Flattened
    Inherits CChangeEventDescription

    ''' <summary>
    ''' Added ids, keyed by p_sLocalInstKey through CList_Eiid; adding a second item with the same
    ''' key throws ArgumentException, as KeyedCollection does.
    ''' </summary>
    Friend m_azeiidNew As CList_Eiid = New CList_Eiid
    ''' <summary>
    ''' Removed ids, with p_sLocalInstKey as the key and the CEIID as the value; Hashtable.Add also
    ''' throws on a duplicate key.
    ''' </summary>
    Friend m_azeiidRemoved As New Hashtable
    Friend Overrides Function Copy() As CChangeEventDescription
        Return New CChangeEventDescription_Flattened(Me)
    End Function


    ''' <summary>
    ''' Copy constructor used by Copy. It puts the same CEIID references into new containers.
    ''' Removed entries are re-keyed from each value's p_sLocalInstKey, not from the source entry's
    ''' key.
    ''' </summary>
    Public Sub New(cedf As CChangeEventDescription_Flattened)
        MyBase.New(cedf.m_eChange)

        Dim eiid As CEIID
        For Each eiid In cedf.m_azeiidNew
            m_azeiidNew.Add(eiid)
        Next

        Dim de As DictionaryEntry
        For Each de In cedf.m_azeiidRemoved
            eiid = CType(de.Value, CEIID)
            m_azeiidRemoved.Add(eiid.p_sLocalInstKey, eiid)

        Next
    End Sub

    ''' <summary>
    ''' Either collection may be Nothing, which leaves that set empty. The enum value is passed to
    ''' the base as an Integer change code.
    ''' </summary>
    Public Sub New(flc As EFlattendListChange, azeiidNew As CList_Eiid, azeiidRemoved As Hashtable)
        MyBase.New(CInt(flc))

        Dim eiid As CEIID
        If Not azeiidNew Is Nothing Then
            For Each eiid In azeiidNew
                m_azeiidNew.Add(eiid)
            Next
        End If
        Dim de As DictionaryEntry
        If Not azeiidRemoved Is Nothing Then
            For Each de In azeiidRemoved
                eiid = CType(de.Value, CEIID)
                m_azeiidRemoved.Add(eiid.p_sLocalInstKey, eiid)

            Next
        End If
    End Sub

    ''' <summary>
    ''' Unions another description into this one. CType throws InvalidCastException unless ced is a
    ''' flattened description. Example: this has removed {A}, the other has removed {A, B};
    ''' afterwards this has {A, B} and A is not added twice.
    ''' </summary>
    Friend Sub Merge(ced As CChangeEventDescription)
        Dim cedf As CChangeEventDescription_Flattened = CType(ced, CChangeEventDescription_Flattened)

        Dim eiid As CEIID
        For Each eiid In cedf.m_azeiidNew
            ' Membership here is tested with the element itself. The removed set below is tested
            ' by key.
            If Not m_azeiidNew.Contains(eiid) Then
                m_azeiidNew.Add(eiid)
            End If

        Next
        Dim de As DictionaryEntry
        For Each de In cedf.m_azeiidRemoved
            eiid = CType(de.Value, CEIID)
            If Not m_azeiidRemoved.Contains(eiid.p_sLocalInstKey) Then
                m_azeiidRemoved.Add(eiid.p_sLocalInstKey, eiid)
            End If

        Next
    End Sub

    Friend Overrides ReadOnly Property p_sKey As String
        Get
            gStop()
            Return ""
        End Get
    End Property
    Friend Overrides ReadOnly Property p_sType As String
        Get
            Return "This kind of change is not supposed to be reported via a watcher"
        End Get
    End Property
End Class
End Namespace
