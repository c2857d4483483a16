' Calculation term for field access: it evaluates an inner term to get an object, then reads one
' field of it, named by m_FieldRef as a field id plus the id of its parent element type. The
' return type comes from the field's definition, and the syntax is the inner term's syntax, a dot
' and the field name. During resolution the transaction type also decides side work: marking the
' object as non-garbage, or signalling a composite-container field with an exception. The stream
' layout is the base term, then the inner term, then the field reference.
Option Strict Off
Option Explicit On

Imports IXTETO.general

Namespace calc
	Friend Class CTermDotField
		Inherits CTerm
		
		''' <summary>
		''' The term that yields the object whose field is read; the (env, uid, fid) constructor
		''' sets it to a CTermPassThru.
		''' </summary>
		Friend m_termInstance As CTerm
		''' <summary>
		''' Created up front so the (env, uid, fid) constructor can Load into it; other constructors
		''' replace it.
		''' </summary>
		Friend m_FieldRef As New CFieldRef
		Public Overrides Function DoContainsTermType(ByVal t As Type) As Boolean
			' False when there is no inner term; the field reference itself is not searched.
			Return Not (m_termInstance Is Nothing) AndAlso m_termInstance.ContainsTermType(t)
		End Function
		
		Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of IXTETO.Element.CCreatedImg))
			If m_termInstance IsNot Nothing Then
				m_termInstance.AssureAbsoluteRefs(zCreatedImgs)
			End If
		End Sub
		
		Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
			Return Not (m_termInstance Is Nothing) AndAlso m_termInstance.ContainsSymbol(sSymbol)
		End Function
		
		''' <summary>
		''' Terms of another type end with the default False. Inner terms must be both absent or
		''' both the same, and then the field references decide.
		''' </summary>
		Public Overrides Function IsSameAs(ByVal term As CTerm) As Boolean
			If IsType(term, GetType(CTermDotField)) Then
				Dim termDotField As CTermDotField = term
				If (m_termInstance Is Nothing) <> (termDotField.m_termInstance Is Nothing) Then Return False
				If (Not (m_termInstance Is Nothing)) AndAlso (Not m_termInstance.IsSameAs(termDotField.m_termInstance)) Then Return False
				Return m_FieldRef.IsSameAs(termDotField.m_FieldRef)
			End If
		End Function
		
		Public Overrides Sub Event_EnvChanged()
			MyBase.Event_EnvChanged()
			' The new environment is passed on so the inner term resolves against the same env.
			If Not (m_termInstance Is Nothing) Then m_termInstance.SetNewEnv(m_env)
		End Sub
		
		Public Overrides Function DoClone() As CTerm
			' Deep copy of both parts; the inner term must not be Nothing here.
			Return New CTermDotField(m_env, m_termInstance.Clone(), m_FieldRef.Clone())
		End Function
		
		Public Sub New(ByVal env As IEnv, ByVal termInstance As CTerm, ByVal FieldRef As CFieldRef)
			MyBase.New(env)
			m_termInstance = termInstance
			m_FieldRef = FieldRef
		End Sub
		
		Public Overrides ReadOnly Property p_type() As ETermType
			Get
				Return ETermType.DotField
			End Get
		End Property
		
		Friend Overrides Function Do_IsOkToExecute(ByVal dtContext As CDataType, ByRef sError As String) As Boolean
			' Only the inner term is checked; a missing field shows up instead in DoGetReturnType.
			Return m_termInstance.IsOkToExecute(dtContext, sError)
		End Function

		Friend ReadOnly Property p_SubjectFieldDef(ByVal fder As EFieldDefErrorResponse) As IPropDef
			Get
				Return m_FieldRef.GetFieldDef(m_env, fder)
			End Get
		End Property
		
		Public Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)
			' Read order must match WriteToBw: base term, inner term, field reference.
			MyBase.New(env, br)

			m_termInstance = gBrGetTerm(env, br)
			m_FieldRef = New CFieldRef(br)
		End Sub
		
        Public Overrides Sub WriteToBw(ByVal Bw As System.IO.BinaryWriter)
            MyBase.WriteToBw(Bw)
            m_termInstance.WriteToBw(Bw)
            m_FieldRef.WriteToBw(Bw)
        End Sub

		Public Sub New(ByVal env As IEnv, ByVal uidElementType As Long, ByVal fidField As Integer)
			MyBase.New(env)
			
			m_FieldRef.Load(fidField, uidElementType)
			m_termInstance = New CTermPassThru(env)
		End Sub
		Public Sub New(ByVal env As IEnv, ByVal termElement As CTerm, ByVal uidElementType As Long, ByVal fidField As Integer)
			' Sets up the field reference through the other constructor, then replaces its
			' pass-through inner term with termElement.
			Me.New(env, uidElementType, fidField)
			m_termInstance = termElement
			
			Dim sTest As String
			sTest = ""
		End Sub
		
		''' <summary>
		''' Types the term by the field's definition. A missing field gives an Err type built from
		''' the message "Field does not exist."; a field with no data type gives an Err type and a
		''' message. An Err data type copies its own error only when sError is still empty, so an
		''' earlier message is kept.
		''' </summary>
		Friend Overrides Function DoGetReturnType(ByVal dtContext As CDataType, ByRef sError As String) As CDataType
			Dim fldRef As IPropDef
			fldRef = Me.p_SubjectFieldDef(EFieldDefErrorResponse.None)
			If Not (fldRef Is Nothing) Then
				Dim dt As CDataType
				dt = fldRef.MakeDataType
				If dt Is Nothing Then
					sError = "Field '" & fldRef.p_sName & "' can not be referred to in this way."
					Return New CDataType(EDataType.Err)
				Else
					If dt.m_dt = EDataType.Err And sError = "" Then sError = dt.p_sError
					
					' Normalises the field's data type to its calc type before returning it.
					dt.EnsureCalcType()
					
					Return dt
				End If
			Else
				sError = "Field does not exist."
				Return New CDataType(sError)
			End If
		End Function
		
		''' <summary>
		''' Resolves the inner term into valPartial first; the field is read only when that
		''' succeeds, the value is an Obj and the object's type is the field's parent. Otherwise tr
		''' stays OK and result becomes Nothing, because ret2 is never assigned.
		''' </summary>
		Friend Overrides Function DoResolve_try_tr( _
				ByVal val As Object, _
				ByVal valThis As CResAssist, _
				ByVal ua As CUpdateArgs, _
		 ByRef result As Object, _
				ByVal TransType As ETransType) As IXTETO.general.ETryOpenResult
			Dim valPartial As Object
			Dim tr As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
			
			tr = m_termInstance.DoResolve_try_tr(val, valThis, ua, valPartial, TransType)
			
			Dim ret2 As Object
			If tr = IXTETO.general.ETryOpenResult.OK Then
				If gGetDataType(valPartial) = EDataType.Obj Then
					Dim ptObj As IObj
					' Throws when the value cannot be turned into an object, so the null check
					' after it is a second guard.
					ptObj = gCastToObj_re(valPartial, EThrowOnNothing.Yes)
					If Not ptObj Is Nothing Then
						If m_FieldRef.IsParentID(ptObj.p_ObjDef.p_id) Then
							' Marking still goes on to read the field below, so the field value is
							' fetched in every transaction type.
							If TransType = ETransType.MarkingNonGarbage Then
								ptObj.MarkAsNonGarbage(ua)
							ElseIf TransType = ETransType.GetField Then
								Dim pdOb As IPropDef
								pdOb = m_FieldRef.GetFieldDef(ptObj.p_ObjDef, EFieldDefErrorResponse.None)
								If Not pdOb Is Nothing Then
									' A composite-container field read directly, outside a list
									' context, is signalled by exception for the caller to handle
									' rather than returned as a value.
									If (pdOb.p_Flags And EPropDefFlags.CompositeContainer) <> 0 Then
										'We are trying to get a list - but not as part of a ListContext.
										Throw New CException_TermFindField(ptObj, pdOb.p_id)
									End If
								End If
							ElseIf TransType = ETransType.VerifyParent Then
								Dim pdOb As IPropDef
								pdOb = ptObj.p_ObjDef.p_Prop(m_FieldRef.p_fidField)
								If Not pdOb Is Nothing Then
									' Throws only when the field is a composite container, the
									' call is not part of a flat list, and the object is the one
									' being validated as parent; the exception itself carries the
									' verification result.
									If ((pdOb.p_Flags And EPropDefFlags.CompositeContainer) <> 0) And Not valThis.IsCalledAsSubOfFlatList Then
										'If the field is a composite container then
										If ptObj Is valThis.m_objValidatingAsParent Then
											'This is a Flat list: (Either a Specialized Element - which has exclusive-to-or, constraints
											'or a list with a child with an optional containing field (one-to-one))
											Throw New CException_ParentVerified
										End If
									End If
								End If
							End If
							
							tr = m_FieldRef.GetPropertyValue_try(ptObj, ua, ret2)
							' A general failure while reading the field becomes OK with Nothing,
							' so a missing value reads as empty; other failures are returned as
							' they are and result is left untouched.
							If tr = IXTETO.general.ETryOpenResult.GeneralFailure Then
								ret2 = Nothing
								ret2 = Nothing
								tr = IXTETO.general.ETryOpenResult.OK
							End If
						End If
					End If
				End If
			End If
			If tr = IXTETO.general.ETryOpenResult.OK Then result = ret2
			
			Return tr
		End Function
		
		''' <summary>
		''' Builds hint text for field pid of odHost, which must not be Nothing. With host "Order"
		''' and field "Total", BodyPart gives "'Order :: Total'", FullBody gives "Property -
		''' 'Order::Total' - " followed by the type display, and Header gives the type display
		''' alone. A missing field, empty names, no data type or any other hint part give "".
		''' </summary>
		Friend Shared Function MakeDotFieldHint( _
					ByVal HintPart As EHintPart, _
					ByVal iHintLevel As Integer, _
					ByVal odHost As IObjDef, _
					ByVal pid As Integer, _
					ByVal env As IEnv) As String
			Dim Hint As String = ""
			Dim sHostName As String
			
			sHostName = ""
			sHostName = odHost.p_sName
			
			Dim s2 As String = ""
			
			Dim sDotFieldTypeName As String
			Dim sFieldName As String
			Dim sFieldType As String
			
			Dim fldRef As IPropDef
			Dim dtFieldsDataType As CDataType
			
			sDotFieldTypeName = ""
			sFieldName = ""
			sFieldType = ""
			fldRef = odHost.p_Prop(pid)
			If Not fldRef Is Nothing Then
				sFieldName = fldRef.p_sName
				dtFieldsDataType = fldRef.MakeDataType
			End If
			
			If Not (sFieldName = "") And Not (sHostName = "") And Not (dtFieldsDataType Is Nothing) Then
				Select Case HintPart
					Case EHintPart.Header
						Hint = dtFieldsDataType.p_Display(env)
					Case EHintPart.FullBody
						Hint = "Property - '" & sHostName & "::" & sFieldName & "' - " & dtFieldsDataType.p_Display(env)
					Case EHintPart.BodyPart
						Hint = "'" & sHostName & " :: " & sFieldName & "'"
				End Select
			End If
			
			MakeDotFieldHint = Hint
		End Function
		
		''' <summary>
		''' Finds the host and the field through env and only delegates to MakeDotFieldHint when
		''' both names and the field's data type exist; otherwise the hint is "".
		''' </summary>
		Friend Overrides Function MakeHint(ByVal HintPart As EHintPart, _
				ByVal iHintLevel As Integer, _
				ByVal dtContext As CDataType, _
				ByVal env As IEnv) As String
			Dim Hint As String = ""
			
			Dim sHostName As String
			sHostName = ""
			
			Dim odHost As IObjDef
			odHost = m_FieldRef.GetParentObjDef(env, EFieldDefErrorResponse.None)
			If Not odHost Is Nothing Then
				sHostName = odHost.p_sName
			End If
			
			Dim s2 As String
			s2 = ""
			
			Dim sDotFieldTypeName As String
			Dim sFieldName As String
			Dim sFieldType As String
			
			Dim fldRef As IPropDef
			Dim dtFieldsDataType As CDataType
			
			sDotFieldTypeName = ""
			sFieldName = ""
			sFieldType = ""
			fldRef = m_FieldRef.GetFieldDef(env, EFieldDefErrorResponse.None)
			If Not fldRef Is Nothing Then
				sFieldName = fldRef.p_sName
				dtFieldsDataType = fldRef.MakeDataType
			End If
			
			If Not (sFieldName = "") And Not (sHostName = "") And Not (dtFieldsDataType Is Nothing) Then
				Hint = MakeDotFieldHint(HintPart, iHintLevel, odHost, fldRef.p_id, env)
			End If
			
			Return Hint
		End Function
		
		''' <summary>
		''' An inner syntax of "customer" and field "Name" gives "customer.Name". An empty inner
		''' syntax gives "Name" with no dot, an unknown host gives just the inner syntax, and an
		''' unknown field leaves a trailing dot, as in "customer.".
		''' </summary>
		Friend Overrides Function DoMakeSyntax(ByVal env As IEnv, ByVal zNamedTerms As Collection, ByVal ExpType As EExpType) As String
			Dim s2 As String
			s2 = m_termInstance.MakeSyntax(env, zNamedTerms, EExpType.Exp, ERecursiveCall.Yes)
			Dim odHost As IObjDef
			odHost = m_FieldRef.GetParentObjDef(env, EFieldDefErrorResponse.None)
			If Not odHost Is Nothing Then
				If s2 <> "" Then s2 = s2 & "."
				Dim fldRef As IPropDef
				fldRef = m_FieldRef.GetFieldDef(odHost, EFieldDefErrorResponse.None)
				If fldRef Is Nothing Then
					s2 = s2 & ""
				Else
					s2 = s2 & fldRef.p_sName
				End If
			End If
			
			Return s2
		End Function
		
		''' <summary>
		''' A dot-field term always counts as non-empty.
		''' </summary>
		Public Overrides Function bIsEmpty() As Boolean
			Return False
		End Function
	End Class
End Namespace
