' Wraps a Date as a calculation value: DoOp gives date arithmetic and comparisons, the To
' conversions let other value kinds read it, and subtracting two dates hands off to
' SValue_Duration.
Namespace calc
    ''' <summary>
    ''' Value passed in the calculation process. This one holds a Date and/or time
    ''' </summary>
    ''' <remarks></remarks>
    Friend Structure SValue_DateTime
        Implements IValue

        Private m_Date As Date

        Public Sub New(ByVal [date] As Date)
            m_Date = [date]
        End Sub

#Region "IValue implementation"

        ''' <summary>
        ''' The operand's date is read once up front for the comparisons; Add and Subtract read its
        ''' TimeSpan instead, so a Duration operand shifts the date, e.g. 10 Mar 12:00 minus
        ''' 1.06:00:00 is 9 Mar 06:00.
        ''' </summary>
        Public Function DoOp(ByVal Op As EMathsOp, ByVal operand As calc.IValue) As IValue Implements IValue.DoOp
            If operand Is Nothing Then operand = New SValue_Nothing
            Dim Date2 As Date = operand.ToDateTime
            Select Case Op
                Case EMathsOp.Add
                    Return New SValue_DateTime(m_Date.Add(operand.ToTimeSpan))
                Case EMathsOp.Subtract
                    ' Date minus date gives a duration: 10 Mar 12:00 minus 9 Mar 06:00 is an
                    ' SValue_Duration of 1.06:00:00.
                    If operand.p_Type = EValueType.DateTime Then
                        Return New SValue_Duration(m_Date.Subtract(operand.ToDateTime))
                    Else
                        Return New SValue_DateTime(m_Date.Subtract(operand.ToTimeSpan))
                    End If
                Case EMathsOp.Equal          ' Return a Bool SValue
                    ' Comparisons use the operand's ToDateTime; an SValue_Duration operand returns
                    ' Nothing there, so the date is compared with Date.MinValue.
                    Return New SValue_Boolean(Date.Compare(m_Date, Date2) = 0)
                Case EMathsOp.NotEqual
                    Return New SValue_Boolean(Date.Compare(m_Date, Date2) <> 0)
                Case EMathsOp.GrEquThan
                    Return New SValue_Boolean(Date.Compare(m_Date, Date2) >= 0)
                Case EMathsOp.GrThan
                    Return New SValue_Boolean(Date.Compare(m_Date, Date2) > 0)
                Case EMathsOp.LssEquThan
                    Return New SValue_Boolean(Date.Compare(m_Date, Date2) <= 0)
                Case EMathsOp.LssThan
                    Return New SValue_Boolean(Date.Compare(m_Date, Date2) < 0)
                Case Else
                    general.gStop()
                    Return New SValue_Nothing
            End Select
        End Function

        Public ReadOnly Property p_Type() As EValueType Implements IValue.p_Type
            Get
                p_Type = EValueType.DateTime
            End Get
        End Property

        Public Function ToBoolean() As Boolean Implements IValue.ToBoolean
            ' False only for the default Date, midnight 1 January 0001.
            Return (Date.Compare(m_Date, Nothing) <> 0)
        End Function

        Public Function ToDateTime() As Date Implements IValue.ToDateTime
            Return m_Date
        End Function

        Public Function ToFloat() As Double Implements IValue.ToFloat
            ' ToBinary stores the DateTimeKind in the top two bits, so the number equals Ticks
            ' only for a date whose Kind is Unspecified.
            Return m_Date.ToBinary
        End Function

        Public Function ToInt() As Long Implements IValue.ToInt
            Return m_Date.ToBinary
        End Function

        Public Function ToObj() As IObj Implements IValue.ToObj
            Return Nothing
        End Function

        Public Function ToObjList() As ZObj Implements IValue.ToObjList
            Return Nothing
        End Function

        Public Function ToText() As String Implements IValue.ToText
            ' Formatted with the current culture.
            Return m_Date.ToString
        End Function
        Public Function ToTimeSpan() As TimeSpan Implements IValue.ToTimeSpan
            ' A date has no duration; TimeSpan.MinValue is what Add above receives when its
            ' operand is another date.
            Return TimeSpan.MinValue
        End Function

        Public Function ToValueList() As zvalues Implements IValue.ToValueList
            Return Nothing
        End Function

#End Region
    End Structure
End Namespace
