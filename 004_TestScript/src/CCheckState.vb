Imports System.IO

''' <summary>
''' A described state with its sub-states, as a window reports itself to a test script. Two trees
''' are compared node by node in pre-order (node, then its sub-states in the order they were added).
''' </summary>
Public Class CCheckState
    Private m_sDescription As String
    Private m_iValue As Integer
    Private m_zSubStates As New Collection

    Public Sub New(ByVal sDescription As String, Optional ByVal iValue As Integer = 0)
        m_sDescription = sDescription
        m_iValue = iValue
    End Sub

    ''' <summary>
    ''' Reads what WriteToBw wrote: description, value, sub-state count, then each sub-state.
    ''' </summary>
    Public Sub New(ByVal br As BinaryReader)
        m_sDescription = br.ReadString()
        m_iValue = br.ReadInt32()
        Dim iCount As Integer = br.ReadInt32()
        For i As Integer = 1 To iCount
            m_zSubStates.Add(New CCheckState(br))
        Next i
    End Sub

    Public ReadOnly Property p_sDescription() As String
        Get
            Return m_sDescription
        End Get
    End Property

    Public ReadOnly Property p_zSubStates() As Collection
        Get
            Return m_zSubStates
        End Get
    End Property

    Public Function AddSubState(ByVal sDescription As String, Optional ByVal iValue As Integer = 0) As CCheckState
        Return AddSubState(New CCheckState(sDescription), iValue)
    End Function

    ''' <summary>
    ''' Appends cs, with the value given here, after the sub-states already added.
    ''' </summary>
    Public Function AddSubState(ByVal cs As CCheckState, Optional ByVal iValue As Integer = 0) As CCheckState
        cs.m_iValue = iValue
        m_zSubStates.Add(cs)
        Return cs
    End Function

    ''' <summary>
    ''' Adds a sub-state named sDescription that holds cs, and returns the named one.
    ''' </summary>
    Public Function AddSubState(ByVal sDescription As String, ByVal cs As CCheckState) As CCheckState
        AddSubState = AddSubState(sDescription)
        AddSubState.AddSubState(cs)
    End Function

    Public Sub WriteToBw(ByVal bw As BinaryWriter)
        bw.Write(m_sDescription)
        bw.Write(m_iValue)
        bw.Write(m_zSubStates.Count)
        For Each cs As CCheckState In m_zSubStates
            cs.WriteToBw(bw)
        Next cs
    End Sub

    ''' <summary>
    ''' The state as sent back in an ack buffer.
    ''' </summary>
    Public Function MakeBuffer() As Byte()
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        WriteToBw(bw)
        bw.Flush()
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Gives the pre-order positions of the first node that differs in each tree, or -1 in both when
    ''' the trees are the same. A sub-state missing from one tree selects the extra one in the other
    ''' tree and the parent in this one.
    ''' </summary>
    Friend Sub FindFirstDifference(ByVal csOther As CCheckState, ByRef iPos As Integer, ByRef iOtherPos As Integer)
        iPos = 0
        iOtherPos = 0
        If Not FindDifference(Me, iPos, csOther, iOtherPos) Then
            iPos = -1
            iOtherPos = -1
        End If
    End Sub

    ''' <summary>
    ''' On False the positions are left on the last node of each subtree.
    ''' </summary>
    Private Shared Function FindDifference(ByVal csLeft As CCheckState, ByRef iLeft As Integer, ByVal csRight As CCheckState, ByRef iRight As Integer) As Boolean
        If csLeft.m_sDescription <> csRight.m_sDescription OrElse csLeft.m_iValue <> csRight.m_iValue Then Return True
        Dim iLeftParent As Integer = iLeft
        Dim iRightParent As Integer = iRight
        Dim iSub As Integer
        For iSub = 1 To Math.Min(csLeft.m_zSubStates.Count, csRight.m_zSubStates.Count)
            iLeft += 1
            iRight += 1
            If FindDifference(csLeft.m_zSubStates(iSub), iLeft, csRight.m_zSubStates(iSub), iRight) Then Return True
        Next iSub
        If csLeft.m_zSubStates.Count > csRight.m_zSubStates.Count Then
            iLeft += 1
            iRight = iRightParent
            Return True
        ElseIf csLeft.m_zSubStates.Count < csRight.m_zSubStates.Count Then
            iRight += 1
            iLeft = iLeftParent
            Return True
        End If
        Return False
    End Function
End Class
