Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Imports System.Math


Namespace calc
''' <summary>
''' Value holding a single object, or none. It reports itself as an object list.
''' </summary>
Friend Structure SValue_Obj
	Implements IValue
	
	'*******************************************************************************
	'The method performs the passed binary mathematical operation on self
	'with the supplied operand.  A new value is returned holding the result.
	'Note that the exact type of value returned is dependent on the type and
	'current value of self and the operand.
	'*******************************************************************************
	Private m_obj As IObj
	
	Public Sub New(ByVal obj As IObj)
		
		m_obj = obj
	End Sub
	
	Public Function DoOp(ByVal Op As EMathsOp, ByVal operand As IValue) As IValue Implements IValue.DoOp
		' A missing operand becomes an empty value, so ToObj and ToObjList return Nothing below.
		If operand Is Nothing Then
			operand = New SValue_Nothing
		End If
		
		Select Case Op
			'-------------------------------------
			'     BINARY ARITHMETIC OPERATORS
			'-------------------------------------
			'Add obj to operand
			Case EMathsOp.Add
				Dim obj As ZObj = Nothing
				Dim ofOpObj As IObj
				
				'Check if operand is an object list, in under which cases we permit
				'adding self, if its of the same type.
				If operand.p_Type = EValueType.ObjList Then
					Dim ol As ZObj
					ol = operand.ToObjList
					If Not ol Is Nothing Then
						Dim bOK As Boolean
						
						bOK = True
						If Not m_obj Is Nothing Then
							bOK = ol.p_uidRefObj = m_obj.p_ObjDef.p_id
						End If
						
						If bOK Then
							' Self is added to the list returned by Clone, not to ol itself.
							obj = ol.Clone
							If Not m_obj Is Nothing Then
								obj.Add(m_obj)
							End If
						End If
					End If
				End If
				
				' Reached when the operand is not a list or the list type did not match.
				If obj Is Nothing Then
					'Check if operand is an object.
					ofOpObj = operand.ToObj
					If Not m_obj Is Nothing Then
						If Not ofOpObj Is Nothing Then
							'Both objects
							If m_obj.p_ObjDef Is ofOpObj.p_ObjDef Then
								obj = New ZObj(m_obj.p_ObjDef)
								obj.Add(m_obj)
								obj.Add(ofOpObj)
							End If
						Else
							'Self only
							obj = New ZObj(m_obj.p_ObjDef)
							obj.Add(m_obj)
						End If
					Else
						If Not ofOpObj Is Nothing Then
							'Operand only
							obj = New ZObj(ofOpObj.p_ObjDef)
							obj.Add(ofOpObj)
						End If
					End If
				End If
				
				If Not obj Is Nothing Then
					DoOp = New SValue_ObjList(obj)
				Else
					DoOp = New SValue_Nothing
				End If
				
				'-------------------------------------
				'     COMPARISON OPERATORS
				'-------------------------------------
				'Letting = just compare refs here
				'weassume that two otherwise identical objects are not held in separate
				'memory locations
				'We have to: e.g. this function is very often used to check if the current object
				'in the stack is the root of the start one expects it to be.  E.g. temp object doesnt
				'share root objects of persistent storage - so one cant expect an equals test of two
				'different objects to make sense...
				
			Case EMathsOp.Equal
				' Two empty values compare equal, because Nothing Is Nothing.
				DoOp = New SValue_Boolean(m_obj Is operand.ToObj)
			Case EMathsOp.NotEqual
				DoOp = New SValue_Boolean(Not (m_obj Is operand.ToObj))
			Case EMathsOp.GrThan, EMathsOp.LssThan, EMathsOp.GrEquThan, EMathsOp.LssEquThan
				' Objects have no ordering, so every ordering test is False.
				DoOp = New SValue_Boolean(False)
				
			Case Else
				' Unlike the other value types, unhandled operators give an empty value, not
				' Nothing.
				DoOp = New SValue_Nothing
		End Select
	End Function
	
	
	'The Type of the value.
	Public ReadOnly Property p_Type() As EValueType Implements IValue.p_Type
        Get
            ' Callers switching on p_Type treat a single object as a list.
            p_Type = EValueType.ObjList
        End Get
	End Property
	
	
	'Returns self's value as a boolean.
	Public Function ToBoolean() As Boolean Implements IValue.ToBoolean
		'Object is true if a valid object is set. Else set to false.
		
		ToBoolean = Not (m_obj Is Nothing)
	End Function
	
	
	'Returns self's value as a date.
	Public Function ToDateTime() As Date Implements IValue.ToDateTime
		ToDateTime = Nothing
	End Function
	
	
	'Returns self's value as a real number.
	Public Function ToFloat() As Double Implements IValue.ToFloat
		ToFloat = 0.0#
	End Function
	
	
	'Returns self's value as an integer.
	Public Function ToInt() As Long Implements IValue.ToInt
		ToInt = 0
	End Function
	
	
	'Returns self's value as an object.
	Public Function ToObj() As IObj Implements IValue.ToObj
		ToObj = m_obj
	End Function
	
	'Returns self's value as an Object List
	Public Function ToObjList() As ZObj Implements IValue.ToObjList
		' With no object set, Nothing is returned rather than an empty list.
		If Not m_obj Is Nothing Then
			ToObjList = New ZObj(m_obj.p_ObjDef)
			ToObjList.Add(m_obj)
		End If
	End Function
	
	
	'Returns self's value as text.
	Public Function ToText() As String Implements IValue.ToText
		If Not m_obj Is Nothing Then
			ToText = m_obj.p_sInstanceTitle
		Else
			ToText = ""
		End If
	End Function
	
	'Returns self's value as an ZValueList
    Public Function ToValueList() As ZValues Implements IValue.ToValueList
        Return Nothing
    End Function
	
	
	Public Function ToTimeSpan() As TimeSpan Implements IValue.ToTimeSpan
		' TimeSpan.MinValue stands for no span.
		ToTimeSpan = TimeSpan.MinValue
	End Function
End Structure

''' <summary>
''' Empty value. It acts as 0, False and "" in every operation.
''' </summary>
Friend Structure SValue_Nothing
	Implements IValue
	
	'*******************************************************************************
	'The method performs the passed binary mathematical operation on self
	'with the supplied operand.  A new value is returned holding the result.
	'Note that the exact type of value returned is dependent on the type and
	'current value of self and the operand.
	'*******************************************************************************
	Private m_Dummy As Boolean ' For garbage removal, since 1 item only can = garbage
	
	Public Function DoOp(ByVal Op As EMathsOp, ByVal operand As IValue) As IValue Implements IValue.DoOp
		' ValueTrue is never set, so it stays False and self acts as False in the logical
		' operators.
		Dim ValueTrue As Boolean
		Dim NewValue As SValue_Boolean
		Dim NewValueFloat As SValue_Float
		
		If operand Is Nothing Then
			operand = New SValue_Nothing
		End If
		
		Select Case Op
			'-------------------------------------
			'     BINARY ARITHMETIC OPERATORS
			'-------------------------------------
			Case EMathsOp.Add
				'Object is empty, so just return operand
				DoOp = operand
			' The result does not depend on the operand, so a zero divisor still gives 0.
			Case EMathsOp.Devide
				NewValueFloat = New SValue_Float(0)
				DoOp = NewValueFloat
				
				'-------------------------------------
				'     COMPARISON OPERATORS
				'-------------------------------------
			Case EMathsOp.Equal
				' Nothing equals any operand whose number is 0, including another empty value.
				NewValue = New SValue_Boolean(0 = operand.ToFloat)
				DoOp = NewValue
				
			Case EMathsOp.GrEquThan
				NewValue = New SValue_Boolean(0 >= operand.ToFloat)
				DoOp = NewValue
				
			Case EMathsOp.GrThan
				NewValue = New SValue_Boolean(0 > operand.ToFloat)
				DoOp = NewValue
				
				'-------------------------------------
				'     LOGICAL OPERATORS
				'-------------------------------------
			Case EMathsOp.LogicalAnd
				'This logic is very atypical of this operator. But follow it
				'anyways.
				NewValue = New SValue_Boolean(Not operand.ToBoolean)
				' Example: with operand True the result is False, and with operand False it is
				' True.
				DoOp = NewValue
				
			Case EMathsOp.LogicalNand
				' With self False this is always True.
				NewValue = New SValue_Boolean(Not (ValueTrue And operand.ToBoolean))
				DoOp = NewValue
				
			Case EMathsOp.LogicalNor
				NewValue = New SValue_Boolean(Not (ValueTrue Or operand.ToBoolean))
				DoOp = NewValue
				
			Case EMathsOp.LogicalOr
				' The result is just the operand's truth value.
				NewValue = New SValue_Boolean(ValueTrue Or operand.ToBoolean)
				DoOp = NewValue
				
			Case EMathsOp.LogicalXor
				NewValue = New SValue_Boolean(ValueTrue Xor operand.ToBoolean)
				DoOp = NewValue
				
			Case EMathsOp.LssEquThan
				NewValue = New SValue_Boolean(Me.ToFloat <= operand.ToFloat)
				DoOp = NewValue
				
			Case EMathsOp.LssThan
				NewValue = New SValue_Boolean(Me.ToFloat < operand.ToFloat)
				DoOp = NewValue
				
			Case EMathsOp.Multiply
				NewValueFloat = New SValue_Float(0)
				DoOp = NewValueFloat
				
			Case EMathsOp.NotEqual
				NewValue = New SValue_Boolean(Not (0 = operand.ToFloat))
				DoOp = NewValue
				
				
			Case EMathsOp.Subtract
				' Example: Nothing - 5 gives the Float -5.
				NewValueFloat = New SValue_Float(0 - operand.ToFloat)
				DoOp = NewValueFloat
				
			Case EMathsOp.ToThePower
				NewValueFloat = New SValue_Float(0)
				DoOp = NewValueFloat
				
			Case Else
				' Unhandled operators return Nothing, not a value, so callers must check.
				DoOp = Nothing
		End Select
		
	End Function
	
	Public ReadOnly Property p_Type() As EValueType Implements IValue.p_Type
		Get
			p_Type = EValueType.Nothing
		End Get
	End Property
	
	Public Function ToBoolean() As Boolean Implements IValue.ToBoolean
		ToBoolean = False ' i.e. FALSE
	End Function
	
	Public Function ToDateTime() As Date Implements IValue.ToDateTime
		ToDateTime = Nothing
	End Function
	
	Public Function ToFloat() As Double Implements IValue.ToFloat
		ToFloat = 0.0#
	End Function
	
	Public Function ToInt() As Long Implements IValue.ToInt
		ToInt = 0
	End Function
	
	Public Function ToObj() As IObj Implements IValue.ToObj
		ToObj = Nothing
	End Function
	
	Public Function ToObjList() As ZObj Implements IValue.ToObjList
		ToObjList = Nothing
	End Function
	
	Public Function ToText() As String Implements IValue.ToText
		ToText = ""
	End Function
	
	Public Function ToValueList() As ZValues Implements IValue.ToValueList
		ToValueList = Nothing
	End Function
	
	Public Function ToTimeSpan() As TimeSpan Implements IValue.ToTimeSpan
		ToTimeSpan = TimeSpan.MinValue
	End Function
	
End Structure

''' <summary>
''' Boolean value.
''' </summary>
Friend Structure SValue_Boolean
	Implements IValue
	
	'*******************************************************************************
	'The method performs the passed binary mathematical operation on self
	'with the supplied operand.  A new value is returned holding the result.
	'Note that the exact type of value returned is dependent on the type and
	'current value of self and the operand.
	'*******************************************************************************
	
	Private m_b As Boolean    'varible to store boolean value
	
	Public Sub New(ByVal b As Boolean)
		
		m_b = b
	End Sub
	
	
	Public Function DoOp(ByVal Op As EMathsOp, ByVal operand As IValue) As IValue Implements IValue.DoOp
		If operand Is Nothing Then
			' A missing operand is treated as False.
			Dim value1 As New SValue_Boolean(False)
			operand = value1
		End If
		
		Dim NewValueBoolean As SValue_Boolean
		Dim NewValueInt As SValue_Int
		Dim NewValueFloat As SValue_Float
		
		Select Case Op
			
			'-------------------------------------
			'     BINARY ARITHMETIC OPERATORS
			'-------------------------------------
			Case EMathsOp.Add
				NewValueInt = New SValue_Int(Me.ToInt + operand.ToInt)
				DoOp = NewValueInt
				
			Case EMathsOp.Devide
				NewValueFloat = New SValue_Float(Me.ToInt / (operand.ToInt))
				DoOp = NewValueFloat
				
				'-------------------------------------
				'     COMPARISON OPERATORS
				'-------------------------------------
			Case EMathsOp.Equal
				' Operands are converted through ToBoolean, so True equals an Int 5.
				NewValueBoolean = New SValue_Boolean(m_b = operand.ToBoolean)
				DoOp = NewValueBoolean
				
			Case EMathsOp.GrEquThan
				NewValueBoolean = New SValue_Boolean(Me.ToInt >= operand.ToInt)
				DoOp = NewValueBoolean
				
			Case EMathsOp.GrThan
				NewValueBoolean = New SValue_Boolean(Me.ToInt > operand.ToInt)
				DoOp = NewValueBoolean
				
				'-------------------------------------
				'     LOGICAL OPERATORS
				'-------------------------------------
			Case EMathsOp.LogicalAnd
				NewValueBoolean = New SValue_Boolean(m_b = operand.ToBoolean)
				DoOp = NewValueBoolean
				
			Case EMathsOp.LogicalNand
				NewValueBoolean = New SValue_Boolean(Not (m_b And operand.ToBoolean))
				DoOp = NewValueBoolean
				
			Case EMathsOp.LogicalNor
				NewValueBoolean = New SValue_Boolean(Not (m_b Or operand.ToBoolean))
				DoOp = NewValueBoolean
				
			Case EMathsOp.LogicalOr
				NewValueBoolean = New SValue_Boolean(m_b Or operand.ToBoolean)
				DoOp = NewValueBoolean
				
			Case EMathsOp.LogicalXor
				NewValueBoolean = New SValue_Boolean(m_b Xor operand.ToBoolean)
				DoOp = NewValueBoolean
				
			Case EMathsOp.LssEquThan
				NewValueBoolean = New SValue_Boolean(Me.ToInt <= operand.ToInt)
				DoOp = NewValueBoolean
				
			Case EMathsOp.LssThan
				NewValueBoolean = New SValue_Boolean(Me.ToInt < operand.ToInt)
				DoOp = NewValueBoolean
				
			Case EMathsOp.Multiply
				NewValueInt = New SValue_Int(Me.ToInt * operand.ToInt)
				DoOp = NewValueInt
				
			Case EMathsOp.NotEqual
				NewValueBoolean = New SValue_Boolean(Not (Me.ToInt = operand.ToInt))
				DoOp = NewValueBoolean
				
				
			Case EMathsOp.Subtract
				NewValueInt = New SValue_Int(Me.ToInt - operand.ToInt)
				DoOp = NewValueInt
				
			Case EMathsOp.ToThePower
				' ^ always yields a Double in Visual Basic, so the result is a Float.
				NewValueFloat = New SValue_Float(Me.ToInt ^ (operand.ToInt))
				DoOp = NewValueFloat
				
			Case Else
				' Unhandled operators return Nothing.
				DoOp = Nothing
		End Select
		
	End Function
	
	Public Function ToBoolean() As Boolean Implements IValue.ToBoolean
		ToBoolean = m_b
	End Function
	
	Public Function ToDateTime() As Date Implements IValue.ToDateTime
		ToDateTime = Nothing
	End Function
	
	Public Function ToFloat() As Double Implements IValue.ToFloat
		ToFloat = If(m_b, -1.0#, 0.0#)
	End Function
	
	Public Function ToInt() As Long Implements IValue.ToInt
		ToInt = If(m_b, -1, 0)
	End Function
	
	Public Function ToObj() As IObj Implements IValue.ToObj
		ToObj = Nothing
	End Function
	
	Public Function ToObjList() As ZObj Implements IValue.ToObjList
		ToObjList = Nothing
	End Function
	
	Public Function ToText() As String Implements IValue.ToText
		ToText = If(m_b, "TRUE", "FALSE")
	End Function
	
	Public Function ToValueList() As ZValues Implements IValue.ToValueList
		ToValueList = Nothing
	End Function
	
	Public ReadOnly Property p_Type() As EValueType Implements IValue.p_Type
		Get
			p_Type = EValueType.Boolean
		End Get
	End Property
	
	Public Function ToTimeSpan() As TimeSpan Implements IValue.ToTimeSpan
		ToTimeSpan = TimeSpan.MinValue
	End Function
	
End Structure

''' <summary>
''' Real number value. Arithmetic with any operand goes through ToFloat and stays Float.
''' </summary>
Friend Structure SValue_Float
	Implements IValue
	
	'*******************************************************************************
	'The method performs the passed binary mathematical operation on self
	'with the supplied operand.  A new value is returned holding the result.
	'Note that the exact type of value returned is dependent on the type and
	'current value of self and the operand.
	'*******************************************************************************
	
	Private m_n As Double
	
	
	Public Sub New(ByVal n As Double)
		
		m_n = n
	End Sub
	
	
	Public Function DoOp(ByVal Op As EMathsOp, ByVal operand As IValue) As IValue Implements IValue.DoOp
		If operand Is Nothing Then
			' A missing operand is treated as 0.
			Dim value1 As New SValue_Float(0)
			operand = value1
		End If
		Dim NewValueBoolean As SValue_Boolean
		Dim NewValueFloat As SValue_Float
		Select Case Op
			
			'-------------------------------------
			'     BINARY ARITHMETIC OPERATORS
			'-------------------------------------
			Case EMathsOp.Add
				NewValueFloat = New SValue_Float(m_n + operand.ToFloat)
				DoOp = NewValueFloat
				
			Case EMathsOp.Devide
				' Double division does not throw: 1 / 0 gives +Infinity and 0 / 0 gives NaN.
				NewValueFloat = New SValue_Float(m_n / (operand.ToFloat))
				DoOp = NewValueFloat
				
				'-------------------------------------
				'     COMPARISON OPERATORS
				'-------------------------------------
			Case EMathsOp.Equal
				' This is an exact Double comparison, so 0.1 + 0.2 does not equal 0.3.
				NewValueBoolean = New SValue_Boolean(m_n = operand.ToFloat)
				DoOp = NewValueBoolean
				
			Case EMathsOp.GrEquThan
				NewValueBoolean = New SValue_Boolean(m_n >= operand.ToFloat)
				DoOp = NewValueBoolean
				
			Case EMathsOp.GrThan
				NewValueBoolean = New SValue_Boolean(m_n > operand.ToFloat)
				DoOp = NewValueBoolean
				
				'-------------------------------------
				'     LOGICAL OPERATORS
				'-------------------------------------
			Case EMathsOp.LogicalAnd
				' Self is true when nonzero, so 0.5 And True gives True.
				NewValueBoolean = New SValue_Boolean(ToBoolean And operand.ToBoolean)
				DoOp = NewValueBoolean
				
			Case EMathsOp.LogicalNand
				NewValueBoolean = New SValue_Boolean(Not (ToBoolean And operand.ToBoolean))
				DoOp = NewValueBoolean
				
			Case EMathsOp.LogicalNor
				NewValueBoolean = New SValue_Boolean(Not (ToBoolean Or operand.ToBoolean))
				DoOp = NewValueBoolean
				
			Case EMathsOp.LogicalOr
				NewValueBoolean = New SValue_Boolean(ToBoolean Or operand.ToBoolean)
				DoOp = NewValueBoolean
				
			Case EMathsOp.LogicalXor
				NewValueBoolean = New SValue_Boolean(ToBoolean Xor operand.ToBoolean)
				DoOp = NewValueBoolean
				
			Case EMathsOp.LssEquThan
				NewValueBoolean = New SValue_Boolean(m_n <= operand.ToFloat)
				DoOp = NewValueBoolean
				
			Case EMathsOp.LssThan
				NewValueBoolean = New SValue_Boolean(m_n < operand.ToFloat)
				DoOp = NewValueBoolean
				
			Case EMathsOp.Multiply
				NewValueFloat = New SValue_Float(m_n * operand.ToFloat)
				DoOp = NewValueFloat
				
			Case EMathsOp.NotEqual
				NewValueBoolean = New SValue_Boolean(Not (m_n = operand.ToFloat))
				DoOp = NewValueBoolean
				
				
			Case EMathsOp.Subtract
				NewValueFloat = New SValue_Float(m_n - operand.ToFloat)
				DoOp = NewValueFloat
				
			Case EMathsOp.ToThePower
				NewValueFloat = New SValue_Float(m_n ^ operand.ToFloat)
				DoOp = NewValueFloat
				
			Case Else
				DoOp = Nothing
		End Select
	End Function
	
	Public Function ToBoolean() As Boolean Implements IValue.ToBoolean
		' The Double converts implicitly under Option Strict Off: any nonzero value, such as -0.5,
		' is True, and 0 is False.
		ToBoolean = (m_n)
	End Function
	
	Public Function ToDateTime() As Date Implements IValue.ToDateTime
		' The number is read as a DateTime binary form. CLng rounds half to even, and FromBinary
		' throws for values it cannot decode.
		ToDateTime = Date.FromBinary(CLng(m_n))
	End Function
	
	Public Function ToFloat() As Double Implements IValue.ToFloat
		ToFloat = m_n
	End Function
	
	Public Function ToInt() As Long Implements IValue.ToInt
		' CLng converts to a 64-bit Long. Outside that range it throws
		' OverflowException, and halves round to even: 2.5 gives 2, 3.5 gives 4.
		ToInt = CLng(m_n)
	End Function
	
	Public Function ToObj() As IObj Implements IValue.ToObj
		ToObj = Nothing
	End Function
	
	Public Function ToObjList() As ZObj Implements IValue.ToObjList
		ToObjList = Nothing
	End Function
	
	Public Function ToText() As String Implements IValue.ToText
		' Current culture formatting, so 1.5 may read "1,5".
		ToText = m_n.ToString
	End Function
	
	Public Function ToValueList() As ZValues Implements IValue.ToValueList
		' Returns a one-element Number list.
		Dim list As New ZValues(EValueCollectionType.Number)
		list.Add(m_n)
		ToValueList = list
	End Function
	
	Public ReadOnly Property p_Type() As EValueType Implements IValue.p_Type
		Get
			p_Type = EValueType.Float
		End Get
	End Property
	
	Public Function ToTimeSpan() As TimeSpan Implements IValue.ToTimeSpan
		' The number is taken as ticks: 10000000 is one second.
		ToTimeSpan = TimeSpan.FromTicks(CLng(m_n))
	End Function
	
End Structure

''' <summary>
''' Whole number value. Results stay Int unless a Float operand or a division forces Float.
''' </summary>
Friend Structure SValue_Int
	Implements IValue
	'*******************************************************************************
	'The method performs the passed binary mathematical operation on self
	'with the supplied operand.  A new value is returned holding the result.
	'Note that the exact type of value returned is dependent on the type and
	'current value of self and the operand.
	'*******************************************************************************
	
	Private m_i As Long
	
	
	Public Sub New(ByVal i As Long)
		
		m_i = i
	End Sub
	
	
	Public Function DoOp(ByVal Op As EMathsOp, ByVal operand As IValue) As IValue Implements IValue.DoOp
		If operand Is Nothing Then
			' A missing operand is treated as 0.
			Dim value1 As New SValue_Int(0)
			operand = value1
		End If
		
		Dim NewValueBoolean As SValue_Boolean
		Dim NewValueInt As SValue_Int
		Dim NewValueFloat As SValue_Float
		
		Select Case Op
			
			'-------------------------------------
			'     BINARY ARITHMETIC OPERATORS
			'-------------------------------------
			Case EMathsOp.Add
				' Example: 2 + Float 1.5 gives Float 3.5, and 2 + Int 3 gives Int 5.
				If operand.p_Type = EValueType.Float Then
					NewValueFloat = New SValue_Float(m_i + operand.ToFloat)
					DoOp = NewValueFloat
				Else
					NewValueInt = New SValue_Int(m_i + operand.ToInt)
					DoOp = NewValueInt
				End If
				
			Case EMathsOp.Devide
				' Division is always Float: 7 / 2 gives 3.5, and a zero divisor gives Infinity
				' rather than an exception.
				NewValueFloat = New SValue_Float(m_i / (operand.ToFloat))
				DoOp = NewValueFloat
				
			Case EMathsOp.Multiply
				If operand.p_Type = EValueType.Float Then
					NewValueFloat = New SValue_Float(m_i * operand.ToFloat)
					DoOp = NewValueFloat
				Else
					NewValueInt = New SValue_Int(m_i * operand.ToInt)
					DoOp = NewValueInt
				End If
				
			Case EMathsOp.Subtract
				If operand.p_Type = EValueType.Float Then
					NewValueFloat = New SValue_Float(m_i - operand.ToFloat)
					DoOp = NewValueFloat
				Else
					NewValueInt = New SValue_Int(m_i - operand.ToInt)
					DoOp = NewValueInt
				End If
			Case EMathsOp.ToThePower 'extremely unimportant
				NewValueFloat = New SValue_Float((m_i ^ (operand.ToFloat))) 'extremely unimportant
				DoOp = NewValueFloat
				
				'-------------------------------------
				'     COMPARISON OPERATORS
				'-------------------------------------
			Case EMathsOp.LssEquThan
				' Comparisons go through Double, so Int 2 < Float 2.5 is True. Whole numbers
				' beyond 2^53 may lose precision.
				NewValueBoolean = New SValue_Boolean(m_i <= operand.ToFloat)
				DoOp = NewValueBoolean
				
			Case EMathsOp.LssThan
				NewValueBoolean = New SValue_Boolean(m_i < operand.ToFloat)
				DoOp = NewValueBoolean
				
			Case EMathsOp.NotEqual
				NewValueBoolean = New SValue_Boolean(Not (m_i = operand.ToFloat))
				DoOp = NewValueBoolean
				
			Case EMathsOp.Equal
				NewValueBoolean = New SValue_Boolean(m_i = operand.ToFloat)
				DoOp = NewValueBoolean
				
			Case EMathsOp.GrEquThan
				NewValueBoolean = New SValue_Boolean(m_i >= operand.ToFloat)
				DoOp = NewValueBoolean
				
			Case EMathsOp.GrThan
				NewValueBoolean = New SValue_Boolean(m_i > operand.ToFloat)
				DoOp = NewValueBoolean
				
				'-------------------------------------
				'     LOGICAL OPERATORS
				'-------------------------------------
			Case EMathsOp.LogicalAnd
				' These operators are bitwise on Long and return Int, not Boolean. Example: 6 And
				' 3 gives 2, and Not (6 And 3) gives -3.
				NewValueInt = New SValue_Int(m_i And operand.ToInt)
				DoOp = NewValueInt
				
			Case EMathsOp.LogicalNand
				NewValueInt = New SValue_Int(Not (m_i And operand.ToInt))
				DoOp = NewValueInt
				
			Case EMathsOp.LogicalNor
				NewValueInt = New SValue_Int(Not (m_i Or operand.ToInt))
				DoOp = NewValueInt
				
			Case EMathsOp.LogicalOr
				NewValueInt = New SValue_Int(m_i Or operand.ToInt)
				DoOp = NewValueInt
				
			Case EMathsOp.LogicalXor
				NewValueInt = New SValue_Int(m_i Xor operand.ToInt)
				DoOp = NewValueInt
			Case Else
				' Unhandled operators return Nothing.
				DoOp = Nothing
		End Select
	End Function
	
	Public Function ToBoolean() As Boolean Implements IValue.ToBoolean
		' Any nonzero value is True.
		ToBoolean = (m_i)
	End Function
	
	Public Function ToDateTime() As Date Implements IValue.ToDateTime
		' The number is read as a DateTime binary form, and FromBinary throws for values it cannot
		' decode.
		ToDateTime = Date.FromBinary(m_i)
	End Function
	
	Public Function ToFloat() As Double Implements IValue.ToFloat
		ToFloat = m_i
	End Function
	
	Public Function ToInt() As Long Implements IValue.ToInt
		ToInt = m_i
	End Function
	
	Public Function ToObj() As IObj Implements IValue.ToObj
		ToObj = Nothing
	End Function
	
	Public Function ToObjList() As ZObj Implements IValue.ToObjList
		ToObjList = Nothing
	End Function
	
	Public Function ToText() As String Implements IValue.ToText
		ToText = m_i.ToString
	End Function
	
	Public Function ToValueList() As ZValues Implements IValue.ToValueList
		Dim list As New ZValues(EValueCollectionType.Number)
		list.Add(m_i)
		ToValueList = list
	End Function
	
	Public ReadOnly Property p_Type() As EValueType Implements IValue.p_Type
		Get
			p_Type = EValueType.Int
		End Get
	End Property
	
	Public Function ToTimeSpan() As TimeSpan Implements IValue.ToTimeSpan
		' The number is taken as ticks.
		ToTimeSpan = TimeSpan.FromTicks(m_i)
	End Function
	
End Structure
End Namespace
