' Wraps a ZValues list as a calculation value; Add, which concatenates two lists of the same
' p_ValueType, is the only operator DoOp supports, and apart from ToBoolean, ToText and
' ToValueList the conversions return Nothing or TimeSpan.MinValue.
Namespace calc
    Friend Structure SValue_ValueList
        Implements IValue

        Private m_zValues As ZValues

        Public Sub New(ByVal zVAlues As ZValues)
            m_zValues = zVAlues
        End Sub

#Region "Implementation of IValue"

        ''' <summary>
        ''' Every path that does not return inside the Select ends in SValue_Nothing: both lists
        ''' Nothing, differing p_ValueType, or any operator other than Add.
        ''' </summary>
        Public Function DoOp(ByVal Op As EMathsOp, ByVal operand As calc.IValue) As IValue Implements IValue.DoOp
            If operand Is Nothing Then operand = New SValue_Nothing
            Dim zvalues2 As ZValues = operand.ToValueList
            Select Case Op
                Case EMathsOp.Add
                    If (m_zValues Is Nothing) = (zvalues2 Is Nothing) Then
                        If m_zValues IsNot Nothing Then
                            If zvalues2.p_ValueType = m_zValues.p_ValueType Then
                                ' A new list receives this list's values first, then the
                                ' operand's, keeping duplicates, and neither input list is added
                                ' to: [1,2] + [2,3] is [1,2,2,3].
                                Dim valuesNew As New ZValues(m_zValues.p_ValueType)
                                For Each value As Object In m_zValues
                                    valuesNew.AddObject(value)
                                Next
                                For Each value As Object In zvalues2
                                    valuesNew.AddObject(value)
                                Next
                                Return New SValue_ValueList(valuesNew)
                            End If
                        End If
                    ElseIf m_zValues Is Nothing Then
                        ' With one list Nothing, the side holding a list is returned as it is: the
                        ' operand itself, or Me, which boxes a copy of this structure that still
                        ' refers to the same ZValues.
                        Return operand
                    Else
                        Return Me
                    End If
            End Select

            'Nothing of what was asked has been done. (most likely data types are incompatible)
            Return New SValue_Nothing
        End Function

        Public ReadOnly Property p_Type() As EValueType Implements IValue.p_Type
            Get
                p_Type = EValueType.ValueList
            End Get
        End Property

        Public Function ToBoolean() As Boolean Implements IValue.ToBoolean
            ' True for any list object, even an empty one.
            Return (m_zValues IsNot Nothing)
        End Function

        Public Function ToDateTime() As Date Implements IValue.ToDateTime
            Return Nothing
        End Function

        Public Function ToFloat() As Double Implements IValue.ToFloat
            Return Nothing
        End Function

        Public Function ToInt() As Long Implements IValue.ToInt
            Return Nothing
        End Function

        Public Function ToObj() As IObj Implements IValue.ToObj
            Return Nothing
        End Function

        Public Function ToObjList() As ZObj Implements IValue.ToObjList
            Return Nothing
        End Function

        Public Function ToText() As String Implements IValue.ToText
            If m_zValues IsNot Nothing Then
                Return "List of " & m_zValues.Count.ToString & " values."
            Else
                Return ""
            End If
        End Function

        Public Function ToTimeSpan() As TimeSpan Implements IValue.ToTimeSpan
            Return TimeSpan.MinValue
        End Function

        Public Function ToValueList() As zvalues Implements IValue.ToValueList
            Return m_zValues
        End Function

#End Region

    End Structure
End Namespace
