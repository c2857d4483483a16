' Tracks which update work was done in which cycle and decides what is still due. CUpdateRec
' records the cycle in which a cache was last bound, recalculated and initialised, and CUpdateArgs
' carries the current cycle id, its flags and optional tags. Requires, RequiresAny and CycleAction
' compare the current cycle with a recorded one. UpdateCachRec stamps the record afterwards, so
' asking again with the stamped id reports nothing due until a later cycle.
Option Explicit On
Option Strict On

Namespace calc
    Friend Class CUpdateRec
        Friend m_idCycleBound As Integer = 0
        Friend m_idCycleRecalculated As Integer = 0
        Friend m_idCycleInitial As Integer = 0
    End Class
    Friend Class CUpdateArgs
        Friend m_idCycle As Integer = 0
        Friend m_zUpdateTags As Collection
        Friend m_UpdateFlags As EUpdateFlags = EUpdateFlags.none

        Public Sub New(ByVal ua As CUpdateArgs)
            m_idCycle = ua.m_idCycle
            ' The tag Collection is shared with ua, not copied, so a tag added through either
            ' object shows in both.
            m_zUpdateTags = ua.m_zUpdateTags
            m_UpdateFlags = ua.m_UpdateFlags
        End Sub
        Public ReadOnly Property p_bForcedRecalc() As Boolean
            Get
                Return (m_UpdateFlags And EUpdateFlags.ForcedRecalc) <> 0
            End Get
        End Property
        Public ReadOnly Property p_bRefresh() As Boolean
            Get
                Return (m_UpdateFlags And EUpdateFlags.Refresh) <> 0
            End Get
        End Property
        Public ReadOnly Property p_bRecalc() As Boolean
            Get
                Return (m_UpdateFlags And EUpdateFlags.Recalc) <> 0
            End Get
        End Property
        Public ReadOnly Property p_bInitial() As Boolean
            Get
                Return (m_UpdateFlags And EUpdateFlags.Initial) <> 0
            End Get
        End Property
        Public ReadOnly Property p_bRebind() As Boolean
            Get
                Return (m_UpdateFlags And EUpdateFlags.Bind) <> 0
            End Get
        End Property
        Public Sub New(ByVal idCycle As Integer, ByVal UpdateFlags As EUpdateFlags, Optional ByVal zUpdateTags As Collection = Nothing)
            ' A negative id is stored as its magnitude, so -5 becomes 5; Integer.MinValue makes
            ' Math.Abs throw OverflowException.
            m_idCycle = Math.Abs(idCycle)
            m_UpdateFlags = UpdateFlags
            m_zUpdateTags = zUpdateTags
        End Sub
        Friend Function IsTaggedWith(ByVal sUpdateTag As String) As Boolean
            ' Collection.Contains matches keys, so a tag counts only if it was added with the tag
            ' string as its key.
            Return (m_zUpdateTags IsNot Nothing AndAlso m_zUpdateTags.Contains(sUpdateTag))
        End Function
        Friend Sub UpdateCachRec(ByVal UpdateRec As CUpdateRec, ByVal UpdateFlags As EUpdateFlags, ByVal idcycle As Integer)
            ' The stamps follow the flags and cycle passed in, not m_UpdateFlags or m_idCycle.
            If (UpdateFlags And EUpdateFlags.Bind) <> 0 Then
                UpdateRec.m_idCycleBound = idcycle
            End If
            If (UpdateFlags And EUpdateFlags.Calculate) <> 0 Then
                UpdateRec.m_idCycleRecalculated = idcycle
            End If
            If (UpdateFlags And EUpdateFlags.Initial) <> 0 Then
                UpdateRec.m_idCycleInitial = idcycle
            End If
        End Sub
        ''' <summary>
        ''' For example, flags Bind and Calculate at cycle 7 with a recorded id of 5 give Bind Or
        ''' Calculate; with a recorded id of 7 or more they give none.
        ''' </summary>
        Friend Function CycleAction(ByVal idCycle As Integer) As EUpdateFlags
            Dim updateFlags As EUpdateFlags = EUpdateFlags.none
            If (RequiresBind(idCycle)) Then
                updateFlags = updateFlags Or EUpdateFlags.Bind
            End If
            If (RequiresRecalc(idCycle)) Then
                updateFlags = updateFlags Or EUpdateFlags.Calculate
            End If
            If (RequiresInitial(idCycle)) Then
                updateFlags = updateFlags Or EUpdateFlags.Initial
            End If
            Return updateFlags
        End Function
        Friend Function RequiresAny(ByVal idCycleCache As Integer) As Boolean
            Return RequiresBind(idCycleCache) Or RequiresRecalc(idCycleCache) Or RequiresInitial(idCycleCache)
        End Function
        ''' <summary>
        ''' Returns True when at least one flag is both requested here and set in m_UpdateFlags, and
        ''' the current cycle is newer than idCycleCache.
        ''' </summary>
        Friend Function Requires(ByVal idCycleCache As Integer, ByVal UpdateFlags As EUpdateFlags) As Boolean
            If (UpdateFlags And EUpdateFlags.Bind) <> 0 AndAlso RequiresBind(idCycleCache) Then Return True
            If (UpdateFlags And EUpdateFlags.Calculate) <> 0 AndAlso RequiresRecalc(idCycleCache) Then Return True
            If (UpdateFlags And EUpdateFlags.Initial) <> 0 AndAlso RequiresInitial(idCycleCache) Then Return True
            Return False
        End Function
        Friend Function RequiresBind(ByVal idCycleCache As Integer) As Boolean
            ' When the condition fails, the function falls through and returns the Boolean default
            ' of False; the two functions below behave the same way.
            If ((m_UpdateFlags And EUpdateFlags.Bind) <> 0 AndAlso m_idCycle > idCycleCache) Then Return True
        End Function
        Friend Function RequiresRecalc(ByVal idCycleCache As Integer) As Boolean
            If (m_UpdateFlags And EUpdateFlags.Calculate) <> 0 AndAlso m_idCycle > idCycleCache Then Return True
        End Function
        Friend Function RequiresInitial(ByVal idCycleCache As Integer) As Boolean
            If (m_UpdateFlags And EUpdateFlags.Initial) <> 0 AndAlso m_idCycle > idCycleCache Then Return True
        End Function
    End Class
End Namespace
