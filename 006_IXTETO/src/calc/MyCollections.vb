' Holds the value lists and object lists used by the calculation code. ZValues keeps numbers,
' dates or durations in one ArrayList under a declared kind. It asserts or filters on what gets
' added and converts the contents to a Double array of numbers or ticks on demand. AObj stores
' objects of one referenced type in a fixed-size array filled front to back, while ZObj stores
' them in a growable ArrayList and can clone itself or return a sorted copy after opening each
' object. Both object lists expose the referenced type uid through IObjList and accept untyped
' adds by casting to IObj.
Option Explicit On
Option Strict On

Imports IXTETO.general

Namespace calc
    Friend Class ZValues
        Implements IMyList
        Private m_aNumbers As New System.Collections.ArrayList
        ''' <summary>
        ''' This is the declared kind of the stored values: the Add overloads assert on it,
        ''' AddObject filters by it, and MakeArrayOfDouble chooses its conversion by it.
        ''' </summary>
        Private m_ValueCollectionType As EValueCollectionType = EValueCollectionType.All

        Friend Function Items() As System.Collections.ICollection
            Return m_aNumbers
        End Function
        ''' <summary>
        ''' A time-only Date literal, which VB places at DateTime.MinValue, so DoubleToDate and
        ''' DateToDouble count ticks from the same origin and invert each other up to rounding.
        ''' </summary>
        Public Const k_dateValueListDateConversionReference As DateTime = #12:00:00 AM#
        Friend Shared Function DoubleToDate(ByVal n As Double) As DateTime
            Dim dt2 As DateTime = k_dateValueListDateConversionReference
            ' The Double is a tick count, and CLng rounds any fraction to the nearest whole tick;
            ' 864000000000 gives a point exactly one day after the reference.
            Return dt2.Add(TimeSpan.FromTicks(CLng(n)))
        End Function
        Friend Shared Function DateToDouble(ByVal n As DateTime) As Double
            Dim ts As TimeSpan = n.Subtract(DateTime.MinValue)
            Return ts.Ticks
        End Function
        Friend Function MakeArrayOfDouble() As Double()
            ' Bounds of Count - 1 give exactly Count slots, and a zero-length array when the list
            ' is empty; for a kind with no case below, such as All, every slot stays 0.
            Dim array(Me.Count - 1) As Double
            Dim idati As Integer
            Dim index As Integer
            Dim i0 As Integer
            Select Case Me.p_ValueType

                Case EValueCollectionType.DateTime
                    idati = 0
                    Dim dt As DateTime
                    For Each dt In Me.m_aNumbers
                        Dim ts As TimeSpan = dt.Subtract(k_dateValueListDateConversionReference)
                        array(idati) = ts.Ticks
                        idati += 1
                    Next
                Case EValueCollectionType.Number
                    index = 0
                    Dim n As Double
                    For Each n In Me.m_aNumbers
                        array(index) = CDbl(n)
                        index += 1
                    Next
                Case EValueCollectionType.Duration
                    i0 = 0
                    Dim v As Object
                    ' Duration lists may hold TimeSpan values from AddObject or plain numbers from
                    ' the Add overloads, so each element is checked: a TimeSpan becomes its ticks,
                    ' and anything else goes through CDbl.
                    For Each v In Me.m_aNumbers
                        If TypeOf v Is TimeSpan Then
                            array(i0) = CType(v, TimeSpan).Ticks
                        Else
                            array(i0) = CDbl(v)
                        End If
                        i0 += 1
                    Next
            End Select
            Return array
        End Function
        Public ReadOnly Property p_ValueType() As EValueCollectionType
            Get
                Return m_ValueCollectionType
            End Get
        End Property
        Public Sub New(ByVal ValueCollectionType As EValueCollectionType)
            m_ValueCollectionType = ValueCollectionType
        End Sub
        Public Function Add(ByVal value As DateTime) As Integer
            gAssert(m_ValueCollectionType = EValueCollectionType.DateTime)
            ' Each Add overload asserts the declared kind and then stores the value without the
            ' type filter that AddObject applies.
            Return AddObjectUntested(value)
        End Function
        Public Function Add(ByVal n As Double) As Integer
            gAssert(m_ValueCollectionType = EValueCollectionType.Number Or m_ValueCollectionType = EValueCollectionType.Duration)
            Return AddObjectUntested(n)
        End Function
        ''' <summary>
        ''' Unlike the integer overloads below, this stores the Single as it is rather than
        ''' converting it to Double.
        ''' </summary>
        Public Function Add(ByVal n As Single) As Integer
            gAssert(m_ValueCollectionType = EValueCollectionType.Number Or m_ValueCollectionType = EValueCollectionType.Duration)
            Return AddObjectUntested(n)
        End Function
        Public Function Add(ByVal n As Long) As Integer
            gAssert(m_ValueCollectionType = EValueCollectionType.Number Or m_ValueCollectionType = EValueCollectionType.Duration)
            Return AddObjectUntested(CDbl(n))
        End Function
        Public Function Add(ByVal n As Int16) As Integer
            gAssert(m_ValueCollectionType = EValueCollectionType.Number Or m_ValueCollectionType = EValueCollectionType.Duration)
            Return AddObjectUntested(CDbl(n))
        End Function
        Public Function Add(ByVal n As Integer) As Integer
            gAssert(m_ValueCollectionType = EValueCollectionType.Number Or m_ValueCollectionType = EValueCollectionType.Duration)
            Return AddObjectUntested(CDbl(n))
        End Function
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements IMyList.GetEnumerator
            Return m_aNumbers.GetEnumerator
        End Function
        Private Function AddObjectUntested(ByVal obj As Object) As Integer
            Return m_aNumbers.Add(obj)
        End Function
        ''' <summary>
        ''' Returns the new index when obj matches the declared kind. A rejected value is dropped
        ''' and the current Count is returned instead, so with three stored items, adding a String
        ''' returns 3 and leaves the list unchanged.
        ''' </summary>
        Friend Function AddObject(ByVal obj As Object) As Integer Implements IMyList.Add
            Select Case m_ValueCollectionType
                Case EValueCollectionType.DateTime
                    If IsType(obj, GetType(DateTime)) Then
                        Return m_aNumbers.Add(obj)
                    End If
                Case EValueCollectionType.Duration
                    If IsType(obj, GetType(TimeSpan)) Then
                        Return m_aNumbers.Add(obj)
                    End If
                Case EValueCollectionType.Number
                    If IsType(obj, GetType(Double)) Or IsType(obj, GetType(Long)) Then
                        Return m_aNumbers.Add(obj)
                    ElseIf IsType(obj, GetType(Integer)) Or IsType(obj, GetType(Short)) Then
                        Return m_aNumbers.Add(CLng(obj))
                    End If
            End Select
            Return m_aNumbers.Count
        End Function
        Public ReadOnly Property Count() As Integer Implements IMyList.Count
            Get
                Return m_aNumbers.Count
            End Get
        End Property
    End Class
    Friend Class AObj
        Implements IObjList
        Private m_indexNextInsertionAt As Integer = 0
        Private m_aObjs() As IObj
        Private m_uidRefObj As Long

        Public Sub New(ByVal odRef As IObjDef, ByVal iSize As Integer)
            Me.New(odRef.p_id, iSize)
        End Sub
        Public Sub New(ByVal uidRef As Long, ByVal iSize As Integer)
            ' VB array bounds make this iSize + 1 slots; an Add past the last slot throws
            ' IndexOutOfRangeException.
            ReDim m_aObjs(iSize)
            m_uidRefObj = uidRef
        End Sub
        Public ReadOnly Property p_uidRefObj() As Long Implements IObjList.p_uidRefObj
            Get
                Return m_uidRefObj
            End Get
        End Property
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements IObjList.GetEnumerator
            ' Enumerates every slot, including unfilled ones that are still Nothing, whereas Count
            ' reports only the filled prefix.
            Return m_aObjs.GetEnumerator
        End Function
        Public Function Add(ByVal obj As IObj) As Integer Implements IObjList.Add
            m_aObjs(m_indexNextInsertionAt) = obj
            m_indexNextInsertionAt += 1
            Return m_indexNextInsertionAt - 1
        End Function
        Public ReadOnly Property Count() As Integer Implements IObjList.Count
            Get
                Return m_indexNextInsertionAt
            End Get
        End Property
        Public ReadOnly Property item(ByVal index As Integer) As IObj
            Get
                Return CType(m_aObjs(index), IObj)
            End Get
        End Property
        Public Function AddObject(ByVal obj As Object) As Integer Implements IMyList.Add
            Return Add(CType(obj, IObj))
        End Function
    End Class
    Friend Class ZObj
        Implements IObjList
        Private m_aObjs As System.Collections.ArrayList
        Private m_uidRefObj As Long
        Public ReadOnly Property Items() As System.Collections.IList
            Get
                Return m_aObjs
            End Get
        End Property
        Public Function Clone() As ZObj
            ' A shallow copy: a new list holding the same IObj references under the same type uid.
            Dim z2 As New ZObj(m_uidRefObj)
            Dim obj As IObj
            For Each obj In m_aObjs
                z2.Add(obj)
            Next obj
            Return z2
        End Function
        Public Sub Clear()
            ' Replaces the list rather than emptying it, so a list obtained earlier through Items
            ' keeps its old contents.
            m_aObjs = New System.Collections.ArrayList
        End Sub
        Public Function Sort_try(ByRef zosRet As ZObj) As ETryOpenResult
            Dim ret As ETryOpenResult = ETryOpenResult.OK
            zosRet = New ZObj(m_uidRefObj)
            If (Me.Count > 0) Then
                Dim aSorted(Me.Count - 1) As IObj
                Dim i As Integer = 0
                For Each obj As IObj In Me
                    ' Each object must be open before sorting. NoReadableSession or Disconnected
                    ' stops the loop and is returned with zosRet left empty, while any other
                    ' result lets the object through.
                    Dim tryOpenResult As ETryOpenResult = obj.EnsureOpen_try()
                    Select Case tryOpenResult
                        Case ETryOpenResult.NoReadableSession
                            ret = ETryOpenResult.NoReadableSession : Exit For
                        Case ETryOpenResult.Disconnected
                            ret = ETryOpenResult.Disconnected : Exit For
                    End Select
                    aSorted(i) = obj
                    i = i + 1
                Next
                If (ret = ETryOpenResult.OK) Then
                    ' Array.Sort uses the default comparer, so the IObj instances must supply
                    ' their own ordering through IComparable.
                    Array.Sort(aSorted)
                    For Each obj As IObj In aSorted
                        zosRet.Add(obj)
                    Next obj
                End If
            End If
            Return ret
        End Function
        Public Sub New(ByVal odRef As IObjDef)
            Me.New(odRef.p_id)
        End Sub
        Public Sub New(ByVal uidRef As Long)
            m_aObjs = New System.Collections.ArrayList
            m_uidRefObj = uidRef
        End Sub
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements IObjList.GetEnumerator
            Return m_aObjs.GetEnumerator
        End Function
        Public Function Contains(ByVal obj As IObj) As Boolean
            Return m_aObjs.Contains(obj)
        End Function
        Public Function Add(ByVal obj As IObj) As Integer Implements IObjList.Add
            Return m_aObjs.Add(obj)
        End Function
        Public ReadOnly Property Count() As Integer Implements IObjList.Count
            Get
                Return m_aObjs.Count
            End Get
        End Property
        Public ReadOnly Property p_uidRefObj() As Long Implements IObjList.p_uidRefObj
            Get
                Return m_uidRefObj
            End Get
        End Property
        Public ReadOnly Property item(ByVal index As Integer) As IObj
            Get
                Return CType(m_aObjs.Item(index), IObj)
            End Get
        End Property
        Public Function AddObject(ByVal obj As Object) As Integer Implements IMyList.Add
            Return Add(CType(obj, IObj))
        End Function
    End Class
End Namespace
