' Wraps a TimeSpan as a calculation value; DoOp adds, subtracts and compares durations and, when
' the operand is a date, produces an SValue_DateTime, while ToInt and ToFloat expose the tick
' count.
Namespace calc
    ''' <summary>
    ''' Value passed in the calculation process. This one holds a DurationTicks.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Structure SValue_Duration
        Implements IValue

        Private m_duration As TimeSpan

        Public Sub New(ByVal duration As TimeSpan)
            m_duration = duration
        End Sub

#Region "IValue implementation"

        ''' <summary>
        ''' duration2 is read from every operand; for a DateTime operand it is TimeSpan.MinValue, so
        ''' the Add and Subtract branches test the operand's type first and work on its date
        ''' instead.
        ''' </summary>
        Public Function DoOp(ByVal Op As EMathsOp, ByVal operand As calc.IValue) As IValue Implements IValue.DoOp
            If operand Is Nothing Then operand = New SValue_Nothing
            Dim duration2 As TimeSpan = operand.ToTimeSpan
            Select Case Op
                Case EMathsOp.Subtract
                    ' With a date operand the result is that date minus this duration, whichever
                    ' side the date was on: 2 h minus 10:00 on a given day gives 08:00 that day.
                    If operand.p_Type = EValueType.DateTime Then
                        Dim Date_ As Date = operand.ToDateTime
                        Return New SValue_DateTime(Date_.Subtract(m_duration))
                    Else
                        Return New SValue_Duration(m_duration.Subtract(duration2))
                    End If
                Case EMathsOp.Add
                    If operand.p_Type = EValueType.DateTime Then
                        Dim Date_ As Date = operand.ToDateTime
                        Return New SValue_DateTime(Date_.Add(m_duration))
                    Else
                        Return New SValue_Duration(m_duration.Add(duration2))
                    End If
                Case EMathsOp.Equal          ' Return a Bool SValue
                    ' Comparisons use duration2; against a date operand that is TimeSpan.MinValue,
                    ' so GrThan is true for any duration other than MinValue.
                    Return New SValue_Boolean(m_duration = duration2)
                Case EMathsOp.NotEqual
                    Return New SValue_Boolean(m_duration <> duration2)
                Case EMathsOp.GrEquThan
                    Return New SValue_Boolean(m_duration >= duration2)
                Case EMathsOp.GrThan
                    Return New SValue_Boolean(m_duration > duration2)
                Case EMathsOp.LssEquThan
                    Return New SValue_Boolean(m_duration <= duration2)
                Case EMathsOp.LssThan
                    Return New SValue_Boolean(m_duration < duration2)
                Case Else
                    ' Any other operator gives SValue_Nothing.
                    Return New SValue_Nothing
            End Select
        End Function

        Public ReadOnly Property p_Type() As EValueType Implements IValue.p_Type
            Get
                p_Type = EValueType.Timespan
            End Get
        End Property

        Public Function ToBoolean() As Boolean Implements IValue.ToBoolean
            ' False whatever the duration, including zero.
            Return False
        End Function

        Public Function ToDateTime() As Date Implements IValue.ToDateTime
            ' Returns the default Date, midnight 1 January 0001.
            Return Nothing
        End Function

        Public Function ToFloat() As Double Implements IValue.ToFloat
            ' Ticks are 100 ns each: 1.5 h gives 54,000,000,000.
            Return m_duration.Ticks
        End Function

        Public Function ToInt() As Long Implements IValue.ToInt
            Return m_duration.Ticks
        End Function

        Public Function ToObj() As IObj Implements IValue.ToObj
            Return Nothing
        End Function

        Public Function ToObjList() As ZObj Implements IValue.ToObjList
            Return Nothing
        End Function

        Public Function ToText() As String Implements IValue.ToText
            ' TimeSpan format [-][d.]hh:mm:ss[.fffffff], e.g. 1.02:03:04.
            Return m_duration.ToString
        End Function

        Public Function ToTimeSpan() As TimeSpan Implements IValue.ToTimeSpan
            Return m_duration
        End Function

        Public Function ToValueList() As zvalues Implements IValue.ToValueList
            Return Nothing
        End Function
#End Region
    End Structure
End Namespace
