' Wraps a ZObj object list as a calculation value with set-like operators: Add concatenates,
' Subtract removes, LogicalAnd intersects, LogicalOr unites, and Equal compares as unordered
' collections. Two lists combine only when their p_uidRefObj values match; otherwise, and for
' unsupported operators, DoOp returns SValue_Nothing. A Nothing list on one side is handled per
' operator, and IsListsEqual serves both Equal and NotEqual.
Namespace calc
    Friend Structure SValue_ObjList
        Implements IValue

        ''' <summary>
        ''' May be Nothing; each operator tests it together with the operand's list before use.
        ''' </summary>
        Private m_zObj As ZObj

        Public Sub New(ByVal zObj As ZObj)
            m_zObj = zObj
        End Sub

        ''' <summary>
        ''' Equal when both lists are Nothing, or when they share p_uidRefObj and count and each
        ''' item of this list is in the operand; order is ignored, and with duplicates [a,a,b] and
        ''' [a,b,b] also test equal.
        ''' </summary>
        Public Function IsListsEqual(ByVal zobjOperand As ZObj) As Boolean
            If (zobjOperand Is Nothing) = (m_zObj Is Nothing) Then
                If zobjOperand Is Nothing Then
                    Return True
                ElseIf zobjOperand.Count = m_zObj.Count Then
                    If zobjOperand.p_uidRefObj = m_zObj.p_uidRefObj Then
                        For Each objOperand As IObj In m_zObj
                            If Not zobjOperand.Contains(objOperand) Then Return False
                        Next
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If

        End Function
        ''' <summary>
        ''' The operand's list is read once; SValue_DateTime, SValue_Duration and SValue_ValueList
        ''' return Nothing from ToObjList, so such operands take the one-side-Nothing branches.
        ''' </summary>
        Public Function DoOp(ByVal Op As EMathsOp, ByVal operand As calc.IValue) As IValue Implements IValue.DoOp
            If operand Is Nothing Then operand = New SValue_Nothing
            Dim zobj2 As ZObj = operand.ToObjList


            ' Stays Nothing when the operator does not apply, which turns into SValue_Nothing at
            ' the end.
            Dim zobjConcat As ZObj = Nothing
            Select Case Op
                Case EMathsOp.Add
                    ' Concatenation keeps order and duplicates: [a,b] + [b,c] is [a,b,b,c];
                    ' differing p_uidRefObj leaves the result Nothing.
                    If (zobj2 Is Nothing) = (m_zObj Is Nothing) Then
                        If zobj2 IsNot Nothing Then
                            'join: concatenate
                            If zobj2.p_uidRefObj = m_zObj.p_uidRefObj Then

                                zobjConcat = m_zObj.Clone()

                                For Each objOperand As IObj In zobj2.Items
                                    zobjConcat.Add(objOperand)
                                Next
                            End If
                        End If
                    ElseIf zobj2 IsNot Nothing Then
                        zobjConcat = zobj2
                    Else
                        zobjConcat = m_zObj
                    End If
                Case EMathsOp.Subtract
                    If (zobj2 Is Nothing) = (m_zObj Is Nothing) Then
                        If zobj2 IsNot Nothing Then
                            If zobj2.p_uidRefObj = m_zObj.p_uidRefObj Then

                                ' Difference in this list's order, keeping its duplicates:
                                ' [a,b,b,c] - [b] is [a,c]; if either list is Nothing the result
                                ' is SValue_Nothing.
                                zobjConcat = New ZObj(m_zObj.p_uidRefObj)
                                'add the items from the this that are not in the operand, min.
                                For Each objOperand As IObj In m_zObj.Items
                                    If Not zobj2.Contains(objOperand) Then
                                        zobjConcat.Add(objOperand)
                                    End If
                                Next

                            End If
                        Else
                            'nothing
                        End If
                    Else
                        'nothing
                    End If
                Case EMathsOp.Equal
                    Return New SValue_Boolean(IsListsEqual(zobj2))
                Case EMathsOp.NotEqual
                    Return New SValue_Boolean(Not IsListsEqual(zobj2))
                Case EMathsOp.LogicalAnd
                    'and
                    If (zobj2 Is Nothing) = (m_zObj Is Nothing) Then
                        If zobj2 IsNot Nothing Then
                            If zobj2.p_uidRefObj = m_zObj.p_uidRefObj Then
                                ' Intersection in the operand's order with duplicates dropped:
                                ' [a,b,c] And [c,a,a] is [c,a].
                                zobjConcat = New ZObj(m_zObj.p_uidRefObj)
                                'take only the objects in both lists
                                For Each objOperand As IObj In zobj2.Items
                                    If m_zObj.Contains(objOperand) And Not zobjConcat.Contains(objOperand) Then
                                        zobjConcat.Add(objOperand)
                                    End If
                                Next
                            End If
                        Else
                            'nothing
                        End If
                    Else
                        'nothing
                    End If
                Case EMathsOp.LogicalOr
                    'or
                    If (zobj2 Is Nothing) = (m_zObj Is Nothing) Then
                        If zobj2 IsNot Nothing Then
                            If zobj2.p_uidRefObj = m_zObj.p_uidRefObj Then
                                zobjConcat = New ZObj(m_zObj.p_uidRefObj)
                            End If
                        Else
                            'nothing
                        End If
                    Else
                        If zobj2 IsNot Nothing Then
                            zobjConcat = New ZObj(zobj2.p_uidRefObj)
                        Else
                            zobjConcat = New ZObj(m_zObj.p_uidRefObj)
                        End If
                    End If
                    ' Operand items go first, then the missing items of this list, with duplicates
                    ' dropped: this [a,b] Or operand [b,c] gives [b,c,a].
                    If zobjConcat IsNot Nothing Then
                        If zobj2 IsNot Nothing Then
                            For Each objOperand As IObj In zobj2.Items
                                If Not zobjConcat.Contains(objOperand) Then
                                    zobjConcat.Add(objOperand)
                                End If
                            Next
                        End If

                        If m_zObj IsNot Nothing Then
                            For Each objOperand As IObj In m_zObj.Items
                                If Not zobjConcat.Contains(objOperand) Then
                                    zobjConcat.Add(objOperand)
                                End If
                            Next
                        End If
                    End If

            End Select

            If zobjConcat IsNot Nothing Then
                Return New SValue_ObjList(zobjConcat)
            Else
                Return New SValue_Nothing
            End If
        End Function

        Public ReadOnly Property p_Type() As EValueType Implements IValue.p_Type
            Get
                p_Type = EValueType.ObjList
            End Get
        End Property

        Public Function ToBoolean() As Boolean Implements IValue.ToBoolean
            ' True for any list object, including an empty one.
            Return (m_zObj IsNot Nothing)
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
            ' Only a one-item list converts to a single object; empty or longer lists give
            ' Nothing.
            If (m_zObj IsNot Nothing) AndAlso (m_zObj.Count = 1) Then
                Return m_zObj(0)
            Else
                Return Nothing
            End If
        End Function

        Public Function ToObjList() As ZObj Implements IValue.ToObjList
            Return m_zObj
        End Function

        Public Function ToText() As String Implements IValue.ToText
            If m_zObj IsNot Nothing Then
                ' e.g. "List of 3 rows."
                Return "List of " & m_zObj.Count.ToString & " rows."
            Else
                Return ""
            End If
        End Function

        Public Function ToValueList() As zvalues Implements IValue.ToValueList
            Return Nothing
        End Function

        Public Function ToTimeSpan() As TimeSpan Implements IValue.ToTimeSpan
            Return TimeSpan.MinValue
        End Function

    End Structure

End Namespace
