' Parses the reference pieces of a calculation expression (dotted word chains, function calls with
' argument lists, bracketed row references and string literals) and turns them into calc term
' objects. Text is consumed from SText inside the constructors: SReference gathers SRefPart_Word
' and SRefPart_Function parts split by dots or colons, SArgList gathers SExpression arguments, and
' SString gathers literal characters. When terms are built, SReference gives the first part a
' pass-through term and an enumerator over all its parts; each part advances that shared
' enumerator, builds its own term and passes the result to ContinueReferencing if parts remain.
' CParseContext carries the context type, required type, environment, named terms and this-id, and
' argument building overwrites and then restores its context and required type. Problems are
' reported on a syntax target or wrapped in CTermError terms rather than thrown.
Imports IXTETO.general

Namespace Parser
	'--------------------------------------------------------------------
	Friend Class SRefPart_Function
		Inherits SRefPart
		''' <summary>
		''' Arguments parsed from the text after the opening bracket; the caller has already
		''' consumed that bracket before constructing this part.
		''' </summary>
		Friend m_arglist As SArgList
		Private m_symbol As SSymbol
		''' <summary>
		''' Gives only the function name, without arguments, so SReference.p_text shows a call as
		''' its bare name; Nothing when no symbol is set.
		''' </summary>
		Public Overrides ReadOnly Property p_sPart() As String
			Get
				If m_symbol IsNot Nothing Then
					Return m_symbol.m_sWord
				End If
				Return Nothing
			End Get
		End Property
		''' <summary>
		''' Rebuilds the call as name(args), with SArgList.p_text joining the arguments by commas.
		''' </summary>
		Friend Overrides Function p_text() As String
			Dim s As String = m_symbol.m_sWord & "("
			s += m_arglist.p_text()
			s += ")"
			Return s
		End Function
		''' <summary>
		''' Parses the argument list at once and copies any syntax error from it onto this part, so
		''' SReference.AddRefPart stops the chain there.
		''' </summary>
		Public Sub New(ByVal env As calc.IEnv, ByVal symbol As SSymbol, ByVal st As SText)
			MyBase.New(env, st.m_at)
			m_symbol = symbol
			m_arglist = New SArgList(m_env, st)
			If m_arglist.p_bIsSyntaxError Then
				SetSyntaxError(m_arglist)
			End If
		End Sub

		''' <summary>
		''' Converts an argument term's referent element type into an Obj data type with that object
		''' id so later arguments can use it as their context; returns Nothing when the term has no
		''' referent element type.
		''' </summary>
		Friend Function GetReferenceDataType(ByVal termArg As calc.CTerm, ByVal dtArgContext As calc.CDataType, ByVal env As calc.IEnv) As calc.CDataType

			Dim dt As calc.CDataType
			Dim odArg As calc.IObjDef = termArg.GetReferantElementType(dtArgContext, env)
			If odArg IsNot Nothing Then
				dt = New calc.CDataType(calc.EDataType.Obj, odArg.p_id)

			End If
			Return dt
		End Function
		''' <summary>
		''' Resolves the function by name and matches the parsed arguments against its declared
		''' arguments in order, building each argument under its own context and required type; the
		''' result is a CTermFunction, a CTermError or Nothing after a reported syntax error.
		''' </summary>
		Friend Overrides Function MakeTerm(ByVal termRolling As calc.CTerm,
				ByVal dtRollingStartContext As calc.CDataType,
				ByVal pc As CParseContext,
				ByVal ieRefParts As IEnumerator, ByVal RefPartLocation As ERefPartLocation, ByVal syntaxTarget As SSyntax) As calc.CTerm
			' Advancing the shared enumerator past this part tells whether another part follows;
			' when it does, Current is that next part for ContinueReferencing.
			Dim bMore As Boolean = ieRefParts.MoveNext()
			Dim sContextError As String = ""

			'Get function

			Dim dtContextSaved As calc.CDataType = pc.m_dtContext
			' Unknown names are reported on the syntax target and return Nothing rather than an
			' error term.
			Dim function1 As calc.CFunction = calc.g_CalcSngtn.GetFunction(m_symbol.m_sWord)
			If function1 Is Nothing Then
				syntaxTarget.SyntaxError(m_symbol.m_iStart, "Function not recognized - '" & m_symbol.m_sWord & "'")
				Return Nothing
			End If
			'Build arguments

			Dim zIsRefColMember As New Collection
			' zIsRefColMember is a one-based Collection that receives one entry per processed
			' argument, including failed ones, so entry positions stay aligned with argument
			' positions; iArg is the one-based number of the argument being processed.
			Dim iArg As Int32 = 1
			Dim zTermArg As New ObjectModel.Collection(Of calc.CTerm)
			Dim ieArgDef As IEnumerator = function1.m_zArguments.GetEnumerator
			Dim cArgDefs As Int32 = function1.m_zArguments.Count
			'CONSIDER:  This is too complex.  Maybe could use sModelArgument 
			If RefPartLocation = ERefPartLocation.Subsequent Then
				'If we are processing subsequent reference parts then the context is reflected inthe termOperand.  (Note: the operand is passed thru.
				If Not ieArgDef.MoveNext Then
					'If there are no more argument to match, then a syntax error occured.]
					syntaxTarget.SyntaxError(m_symbol.m_iStart, "Context does not support this function - '" & m_symbol.m_sWord & "'")
					Return Nothing
				End If
				' In a Subsequent position the rolling term is checked against the function's
				' first declared argument, and every path of this branch ends in Nothing or a
				' CTermError; only the other branch reaches CTermFunction.
				Dim argdef As calc.CArgument = CType(ieArgDef.Current, calc.CArgument)
				If Not termRolling.IsTypePossible(pc.m_dtContext, argdef.m_dtRequired, sContextError) Then
					Return New calc.CTermError(pc.m_env, pc.m_tdRequired, sContextError & " Context does not support this function - '" & m_symbol.m_sWord & "'", p_text)
				End If

				gAssert(sContextError = "", "")
				Return New calc.CTermError(pc.m_env, pc.m_tdRequired, sContextError & " - '" & m_symbol.m_sWord & "'", p_text)
			Else
				' Supplying more arguments than declared is an error, while fewer are allowed
				' because only the supplied arguments are iterated below.
				If m_arglist.m_zArgs.Count > cArgDefs Then
					Return New calc.CTermError(pc.m_env, pc.m_tdRequired, "Function '" & m_symbol.m_sWord & "' has the wrong number of arguments.", p_text)
				End If
				For Each exArg As SExpression In m_arglist.m_zArgs
					' Each supplied argument takes the next declared argument definition, so
					' matching is purely positional.
					ieArgDef.MoveNext()
					Dim argdef As calc.CArgument = CType(ieArgDef.Current, calc.CArgument)
					'Define the context for the argument
					Dim dtContextArg As calc.CDataType = pc.m_dtContext
					' A value of -1 means the argument uses the caller's context; any other value
					' names an earlier argument whose referent type becomes this argument's
					' context.
					If argdef.m_iRefContextArg <> -1 Then
						'The context for this argument comes from a previous argument
						gAssert(argdef.m_iRefContextArg < iArg, "")
						' The reference is zero-based while the Collection is one-based, hence the
						' +1: for example m_iRefContextArg = 0 reads Item(1), the referent type
						' recorded for the first argument.
						If argdef.m_iRefContextArg < iArg Then
							'The context for an argument must be an earlier argument.  (This restriction removes any dependency loop issue from the design.
							dtContextArg = CType(zIsRefColMember(argdef.m_iRefContextArg + 1), calc.CDataType)

						Else
							gAssert(False, "")
							syntaxTarget.SyntaxError(m_symbol.m_iStart, "Internal error:  Context argument must be to the left of the argument in which it is consumed." & function1.m_sDisplay)
							Return Nothing
						End If
					End If

					'build the term for the argument expression
					Dim termArgExp As calc.CTerm
					' Context is missing when the referenced earlier argument had no referent
					' element type, since GetReferenceDataType returned Nothing for it.
					If dtContextArg Is Nothing Then
						termArgExp = New calc.CTermError(pc.m_env, argdef.m_dtRequired, "Argument context is missing.", exArg.p_text)
					Else
						If exArg.p_bEmpty Then
							termArgExp = New calc.CTermError(pc.m_env, argdef.m_dtRequired, "Argument is missing.", "")
						Else
							' The shared parse context is switched to this argument's context and
							' required type only for the nested MakeTerm call, and restored right
							' after, so neither setting leaks to later arguments or to the caller.
							Dim dtContextSavedLocal As calc.CDataType = pc.m_dtContext
							pc.m_dtContext = dtContextArg
							Dim dtArgRequiredSaved As calc.CDataType = pc.m_tdRequired
							pc.m_tdRequired = argdef.m_dtRequired
							termArgExp = exArg.MakeTerm(pc)
							pc.m_tdRequired = dtArgRequiredSaved
							pc.m_dtContext = dtContextSavedLocal
							' A syntax error inside the argument expression replaces whatever term
							' was built with an error term carrying that message.
							If exArg.p_bIsSyntaxError Then
								termArgExp = New calc.CTermError(pc.m_env, argdef.m_dtRequired, exArg.m_sSyntaxError, exArg.p_text)

							End If
						End If
						' A Nothing term abandons the remaining arguments: the error is reported
						' and the error term itself is returned instead of a function term.
						If termArgExp Is Nothing Then
							termArgExp = New calc.CTermError(pc.m_env, argdef.m_dtRequired, "Syntax Error.", exArg.p_text)
							syntaxTarget.SyntaxError(m_symbol.m_iStart, "Sytax Error.")
							Return termArgExp
						End If
						'Determine if the argument expression is valid for this argument

						If termArgExp.IsTypePossible(dtContextArg, argdef.m_dtRequired, sContextError) = False Then
							' IsTypePossible may leave a message in sContextError whether it
							' succeeds or not; a message always wins over the generic type-list
							' text, which names the argument by its one-based number.
							If sContextError <> "" Then
								termArgExp = New calc.CTermError(pc.m_env, argdef.m_dtRequired, sContextError, exArg.p_text)
							Else
								termArgExp = New calc.CTermError(pc.m_env, argdef.m_dtRequired,
									"Argument " & iArg.ToString & " of function '" & m_symbol.m_sWord & "' must be type(s) " & calc.MakeDataTypeList(pc.m_env, argdef.m_dtRequired),
									exArg.p_text)
							End If
						Else
							If sContextError <> "" Then
								termArgExp = New calc.CTermError(pc.m_env, argdef.m_dtRequired, sContextError, exArg.p_text)

							End If
						End If
					End If
					'Add the argument to the list of successful arguments

					zTermArg.Add(termArgExp)

					' Every argument records its referent type here, even error terms, so a later
					' argument that refers back by index reads the right entry.
					zIsRefColMember.Add(GetReferenceDataType(termArgExp, dtContextArg, pc.m_env))

					iArg += 1

				Next
			End If
			' Error terms for individual arguments stay inside the function term, so bad arguments
			' surface when it is evaluated rather than aborting the parse.
			Dim term As calc.CTerm = New calc.CTermFunction(pc.m_env, function1, zTermArg)

			If term Is Nothing Then
				Return New calc.CTermError(pc.m_env, pc.m_tdRequired, "symbol not recognized - '" & m_symbol.m_sWord & "'", p_text)
			End If


			' Remaining parts of the reference are applied to the function result.
			If bMore Then
				term = ContinueReferencing(term, dtRollingStartContext, ieRefParts, pc, syntaxTarget)
			End If
			Return term

		End Function


	End Class
	''' <summary>
	''' One plain word in a reference chain, such as a keyword, enum name or value, environment
	''' property, named term, this-reference or member of the current object type.
	''' </summary>
	Friend Class SRefPart_Word
		Inherits SRefPart
		Private m_symbol As SSymbol
		Public Overrides ReadOnly Property p_sPart() As String
			Get
				If m_symbol IsNot Nothing Then
					Return m_symbol.m_sWord
				End If
				Return Nothing
			End Get
		End Property
		''' <summary>
		''' Reproduces the word's own text through its symbol.
		''' </summary>
		Friend Overrides Function p_text() As String
			Return m_symbol.p_text
		End Function

		''' <summary>
		''' In the First position the word is tried, in order, as a literal keyword, an enum type
		''' followed by a value, a bare value of the required enum type, an environment property, a
		''' named term and a this-reference; if none matches, or in a later position, it is looked
		''' up as a member of the context object type, giving either a single field or a flat list.
		''' </summary>
		Friend Overrides Function MakeTerm(ByVal termRolling As calc.CTerm,
				ByVal dtRollingStartContext As calc.CDataType,
				ByVal pc As CParseContext,
				ByVal ieRefParts As IEnumerator,
				ByVal RefPartLocation As ERefPartLocation,
				ByVal syntaxErrorTarget As SSyntax) As calc.CTerm

			Dim term As calc.CTerm = Nothing

			' Peeks whether another part follows; Current is then that following part, which enum
			' handling and list building read directly.
			Dim bMore As Boolean = ieRefParts.MoveNext()

			If RefPartLocation = Parser.ERefPartLocation.First Then
				'If this is the first part it could be one of the intrinsic classes.
				Dim bIsProperty As Boolean = False
				' Keywords are compared case-insensitively, so "True", "TRUE" and "true" all give
				' the literal True.
				If m_symbol.m_sWord.ToLower = "TRUE".ToLower Then
					term = New calc.CTermLiteral(pc.m_env, True)
					bIsProperty = True
				End If

				If m_symbol.m_sWord.ToLower = "FALSE".ToLower Then
					term = New calc.CTermLiteral(pc.m_env, False)
					bIsProperty = True
				End If

				If m_symbol.m_sWord.ToLower = "Nothing".ToLower Then
					term = New calc.CTermLiteral(pc.m_env)
					bIsProperty = True
				End If

				If m_symbol.m_sWord.ToLower = "Pi".ToLower Then
					term = New calc.CTermLiteral(pc.m_env, Math.PI)
					bIsProperty = True
				End If

				If m_symbol.m_sWord.ToLower = "e".ToLower Then
					term = New calc.CTermLiteral(pc.m_env, Math.E)
					bIsProperty = True
				End If


				' Literal keywords cannot be extended, so any following part is a syntax error.
				If bIsProperty Then
					If bMore Then
						syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, "End of term expected.")
						Return Nothing
					End If
					Return term
				End If

				' An enum type name is only complete with a following word naming one of its
				' values; without a following part the lookup falls through to the other checks.
				Dim etd As calc.CEnumTypeDefId = calc.g_CalcSngtn.GetEtd(pc.m_env, m_symbol.m_sWord)
				If etd IsNot Nothing Then
					'The term is valid enum type
					Dim sValue As String = ""
					If bMore Then

						'If we are referencing the enum then the next part is the vvalue
						Dim rp As SRefPart = CType(ieRefParts.Current, SRefPart)

						Dim rpw As SRefPart_Word = rp.GetRefPartWord
						If rpw IsNot Nothing Then
							sValue = rpw.m_symbol.m_sWord
						End If
						If sValue = "" Then
							syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, "Enum value expected after " & m_symbol.m_sWord)
							Return Nothing
						End If
						'Validate the value:
						If etd.IsValidValue(sValue) = False Then
							syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, "Enum value expected after " & m_symbol.m_sWord)
							Return Nothing
						End If
						' The value name is turned into its ordinal, and the literal stores the
						' enum uid with that ordinal.
						Dim ordinal As Integer = etd.p_iVal(sValue)

						Return New calc.CTermLiteral(pc.m_env, New calc.CEnum(etd.m_uid, ordinal))


					End If
				End If
				' When the required type is a particular enum, a bare value name is accepted
				' without its type prefix.
				If pc.m_tdRequired.bIs(calc.EDataType.Enumeration) Then
					'If the symbol is an enum value then the first part of that is just the value.
					'IE rather than saying we need to say if uidEnum = the symbol is in it.
					If pc.m_tdRequired.p_uidEnum <> 0 Then
						etd = calc.g_CalcSngtn.GetEtd(pc.m_env, pc.m_tdRequired.p_uidEnum)
						If etd IsNot Nothing Then
							If etd.IsValidValue(m_symbol.m_sWord) Then

								Dim ordinal As Integer = etd.p_iVal(m_symbol.m_sWord)

								Return New calc.CTermLiteral(pc.m_env, New calc.CEnum(etd.m_uid, ordinal))

							End If
						End If
					End If
				End If


				'(env.GetValue)
				If term Is Nothing Then
					' Environment properties are checked before named terms, so an environment
					' property hides a named term with the same name.
					Dim propdef As calc.IPropDef = pc.m_env.GetEnvProp(m_symbol.m_sWord)
					If propdef IsNot Nothing Then
						term = New calc.CTermEnvValue(pc.m_env, propdef)
					End If
				End If


				If term Is Nothing Then

					term = pc.GetNamedTerm(m_symbol.m_sWord)
					If term IsNot Nothing Then
						' A named term that is itself an error becomes a syntax error carrying the
						' term's message.
						If term.GetType Is GetType(calc.CTermError) Then
							syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, CType(term, calc.CTermError).p_sError)

							term = Nothing
							Return Nothing
						End If

					End If
				End If

				If term Is Nothing Then
					' Any word that starts with "this", in any letter case, becomes a
					' this-reference using the context's this-id.
					If m_symbol.m_sWord.Length >= "this".Length Then
						If m_symbol.m_sWord.Substring(0, "this".Length).ToLower = "this".ToLower Then
							'Generate an error as "this" is not allowed in this context.
							gAssert(pc.p_odContext IsNot Nothing, "")
							g_Log.Log("General", ell.Verbose, "sRefPart_Word:MakeTerm:pc.m_uidThis = " & pc.m_uidThis.ToString)
							term = New calc.CTermThis(pc.m_env, pc.m_uidThis)
						End If
					End If
				End If

			End If
			' Member lookup on the context type, used when no earlier case produced a term and for
			' every word after the first part.
			If term Is Nothing Then
				'Determine if this is a syntax error.
				Dim sContextError As String = ""

				If sContextError <> "" Then
					syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, sContextError & " '" & m_symbol.m_sWord & "'")

					Return Nothing
				End If
				' Only Obj and ObjCollection contexts can be extended with a member name.
				If pc.m_dtContext.m_dt <> calc.EDataType.Obj And pc.m_dtContext.m_dt <> calc.EDataType.ObjCollection Then

					syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, " '" & m_symbol.m_sWord & "' Dot can not be used to extend type '" & pc.m_dtContext(pc.m_env) & "'")
					Return Nothing
				End If

				' The context's element type id gives the object definition whose property the
				' word must name.
				Dim objdef As calc.IObjDef = pc.m_env.GetObjDef(pc.m_dtContext.p_uidElementType, calc.EGhost.No)
				If objdef Is Nothing Then
					syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, "Row reference/list has no explicit type '" & m_symbol.m_sWord & "'")
					Return Nothing
				End If
				Dim propdef2 As calc.IPropDef = objdef.p_Prop(m_symbol.m_sWord)
				If propdef2 Is Nothing Then
					syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, "Symbol '" & m_symbol.m_sWord & "' does not exist in '" & objdef.p_sName & "'")
					Return Nothing
				End If

				'1)Here we are converting to a field or a list.

				'Here we want to determine if it is a to convert to a simple ref or a list.
				'We know if it is a simple ref if:
				'The field is standard
				'There are no more words.

				If pc.m_dtContext.m_dt = calc.EDataType.Obj And Not calc.gIsDTSet(propdef2.p_dt, calc.EDataType.Obj Or calc.EDataType.ObjCollection Or calc.EDataType.AggReference Or calc.EDataType.CompRefSolo Or calc.EDataType.CompRefCol) Then
					' A non-reference field of a single object becomes a plain field access on the
					' rolling term.
					term = New calc.CTermDotField(pc.m_env, termRolling, objdef.p_id, propdef2.p_id)
				Else
					' Otherwise the chain of fields is collected into one flat list, consuming
					' following words: for example on a context with a collection field Items
					' whose element type has an Int field Qty, "Items.Qty" adds Items, moves to
					' Items' element type, checks and adds Qty, then stops because Int ends the
					' chain.
					Dim flatlist As New calc.CFlatListDef(pc.m_env, objdef.p_id)
					Dim bContinue As Boolean = False
					While Not bContinue

						' Reference kinds must name their referenced object type; scalar and
						' value-collection kinds end the chain; any other kind cannot be part of a
						' list.
						Select Case propdef2.p_dt
							Case calc.EDataType.AggReference, calc.EDataType.ObjCollection, calc.EDataType.Obj, calc.EDataType.CompRefSolo, calc.EDataType.CompRefCol
								If propdef2.p_RefObjDef Is Nothing Then
									syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, "Composite reference has no explicit type '" & m_symbol.m_sWord & "'")
									Return Nothing
								End If

							Case calc.EDataType.Int, calc.EDataType.Float, calc.EDataType.Duration, calc.EDataType.D8, calc.EDataType.ValueCollection      '(Nothing).
								'If it is one of these then ok
								bContinue = True
							Case Else
								Dim dtList As calc.CDataType = propdef2.MakeDataType
								Dim sMsg As String = "Illegal list extension - '" & m_symbol.m_sWord & "'.  A list can not be extended with type '"
								If dtList IsNot Nothing Then
									sMsg += propdef2.p_sName & dtList.p_sSimpleName & "."
								Else
									sMsg += propdef2.p_sName & "None'."
								End If
								syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, sMsg)

								Return Nothing

						End Select
						flatlist.AddField(propdef2.p_id)


						If bMore Then
							gAssert(objdef IsNot Nothing, "")

							' Only a following word part can extend the list; any other kind of
							' part ends the loop and is left for ContinueReferencing.
							Dim rp As SRefPart = CType(ieRefParts.Current, SRefPart)

							Dim rpw As SRefPart_Word = rp.GetRefPartWord
							If rpw IsNot Nothing Then

								' The next word is looked up in the object type referenced by the
								' current field, not in the original context.
								objdef = propdef2.p_RefObjDef
								If objdef Is Nothing Then
									syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, "Row reference/list has no explicit type '" & m_symbol.m_sWord & "'")
									Return Nothing
								End If
								propdef2 = objdef.p_Prop(rpw.m_symbol.m_sWord)
								If propdef2 Is Nothing Then
									syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, "'" & rpw.m_symbol.m_sWord & "' is not a member of'" & objdef.p_sName & "'")
									Return Nothing
								End If
								Select Case propdef2.p_dt
									Case calc.EDataType.AggReference, calc.EDataType.CompRefCol, calc.EDataType.CompRefSolo, calc.EDataType.Obj, calc.EDataType.ValueCollection, calc.EDataType.ObjCollection, calc.EDataType.D8, calc.EDataType.Duration, calc.EDataType.Int, calc.EDataType.Float
										'ok
									Case Else
										'Throw terms can not be added to a list element.
										Dim sMsg As String = "Invalid list extension - '." & propdef2.p_sName & "'.  "
										Dim dtList As calc.CDataType = propdef2.MakeDataType
										If dtList IsNot Nothing Then
											sMsg += propdef2.p_sName & "'Can not make a list of '" & dtList.p_sSimpleName & "'"
										Else
											sMsg += propdef2.p_sName & "'Can not make a list of 'none'"
										End If
										syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, sMsg)
										Return Nothing
								End Select

								' Properties flagged NotInObjectList may be referenced directly
								' but cannot become a list element.
								If (propdef2.p_Flags And calc.EPropDefFlags.NotInObjectList) <> 0 Then
									syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, "Field can not be made into a list - '" & propdef2.p_sName & "'")
									Return Nothing
								End If


								' The word consumed into the list is passed over so it is not
								' processed again, and bMore is updated for the rest of the chain.
								bMore = ieRefParts.MoveNext
							Else
								bContinue = True
							End If
						Else
							bContinue = True
						End If
					End While
					' The flat list is applied to the rolling term, which is a pass-through when
					' this word is the first part.
					term = New calc.CTermDotFlatList(pc.m_env, termRolling, flatlist)

					'If they do not, meaning the object is included in the list then we want to get it and then subscript if desired.
				End If

			End If
			' Parts still left after the word or list are applied to the built term; a Nothing
			' term is reported as an unrecognised symbol.
			If term IsNot Nothing Then
				If bMore Then
					term = ContinueReferencing(term, dtRollingStartContext, ieRefParts, pc, syntaxErrorTarget)
				End If
				Return term
			Else
				syntaxErrorTarget.SyntaxError(m_symbol.m_iStart, "Symbol not recognized - '" & m_symbol.m_sWord & "'")
				Return term
			End If

		End Function

		''' <summary>
		''' Lets callers reach the word of a following part without type checks; this type answers
		''' with itself.
		''' </summary>
		Friend Overrides Function GetRefPartWord() As SRefPart_Word
			Return Me
		End Function
		Public Sub New(ByVal env As calc.IEnv, ByVal iStart As Int32, ByVal symbol As SSymbol)
			MyBase.New(env, iStart)

			m_symbol = symbol
		End Sub
	End Class
	''' <summary>
	''' Shared state for turning syntax into terms; m_dtContext and m_tdRequired are overwritten
	''' temporarily by argument building and restored afterwards.
	''' </summary>
	Friend Class CParseContext
		Friend m_dtContext As calc.CDataType
		Friend m_zNamedTerms As New Collection
		Friend m_SyntaxType As ESyntaxType

		Friend m_env As calc.IEnv
		Friend m_tdRequired As calc.CDataType
		'Symbols defined by the processors.
		Friend m_uidThis As Int64 = 0
		''' <summary>
		''' Returns the object definition only for object and reference kinds of context; for any
		''' other kind the property returns Nothing.
		''' </summary>
		Public ReadOnly Property p_odContext() As calc.IObjDef
			Get
				Select Case m_dtContext.m_dt
					Case calc.EDataType.AggReference, calc.EDataType.Obj, calc.EDataType.ObjCollection, calc.EDataType.CompRefCol, calc.EDataType.CompRefSolo
						Return m_env.GetObjDef(m_dtContext.p_uidElementType, calc.EGhost.No)
				End Select
			End Get
		End Property
		''' <summary>
		''' A Nothing zNamedTerms keeps the empty Collection created at declaration, so GetNamedTerm
		''' can always iterate it.
		''' </summary>
		Public Sub New(ByVal dtContext As calc.CDataType, ByVal zNamedTerms As Collection, ByVal SyntaxType As ESyntaxType, ByVal env As calc.IEnv, ByVal tdRequired As calc.CDataType, ByVal uidThis As Int64)

			m_dtContext = dtContext
			m_SyntaxType = SyntaxType

			m_env = env

			If zNamedTerms IsNot Nothing Then
				m_zNamedTerms = zNamedTerms
			End If
			m_tdRequired = tdRequired
			m_uidThis = uidThis
		End Sub
		''' <summary>
		''' Returns the first named term whose symbol matches case-insensitively; terms without a
		''' symbol are skipped, and Nothing is returned when none match.
		''' </summary>
		Friend Function GetNamedTerm(ByVal sTermName As String) As calc.CTerm
			For Each term As calc.CTerm In m_zNamedTerms
				If Not term.m_sSymbol Is Nothing Then
					If term.m_sSymbol.ToLower = sTermName.ToLower Then
						Return term
					End If
				End If
			Next
			Return Nothing
		End Function

	End Class

	''' <summary>
	''' Comma-separated arguments of a function call, read up to and including the closing bracket.
	''' </summary>
	Friend Class SArgList
		Inherits SSyntax
		Friend m_zArgs As New Collection

		''' <summary>
		''' Joins argument texts with commas and no spaces.
		''' </summary>
		Friend Overrides Function p_text() As String
			Dim exArg As SExpression
			Dim sArgs As String = ""
			For Each exArg In m_zArgs
				If sArgs <> "" Then
					sArgs += ","
				End If
				sArgs += exArg.p_text
			Next
			Return sArgs
		End Function

		''' <summary>
		''' Reads one expression at a time, and after each one a comma continues, a closing bracket
		''' ends the list, and anything else is an error; the first syntax error from an expression
		''' also ends the list.
		''' </summary>
		Public Sub New(ByVal env As calc.IEnv, ByVal st As SText)

			MyBase.New(env, st.m_at)

			Dim bDone As Boolean = False

			While Not bDone
				' Expressions are parsed without requiring content, so an empty slot such as in
				' "f()" is allowed.
				Dim exArg As New SExpression(env, st, SExpression.EExpectingExpression.no)
				If exArg.p_bIsSyntaxError Then
					SetSyntaxError(exArg)
					bDone = True
				Else
					st.SkipWhiteSpace()
					' Expressions with no terms are not stored, so "f()" yields no arguments and
					' "f(a,,b)" yields two.
					If exArg.m_zTerms.Count > 0 Then
						m_zArgs.Add(exArg)
					End If
					If Not bDone Then
						Select Case st.p_CharacterizeAt
							Case SText.ESimType.Comma
								st.Advance()
							Case SText.ESimType.CloseBracket
								st.Advance()
								bDone = True
							Case Else
								SyntaxError(st, "Expecting end of argument list.")
								bDone = True
						End Select
					End If
				End If

			End While

		End Sub

	End Class

	''' <summary>
	''' A chain of reference parts separated by dots or colons, optionally opened by a row reference
	''' in square brackets.
	''' </summary>
	Friend Class SReference
		Inherits STerm
		Private m_zRefParts As New Collection


		''' <summary>
		''' Empty means no parts, or one part whose name is empty.
		''' </summary>
		Public Overrides ReadOnly Property p_bEmpty() As Boolean
			Get
				If m_zRefParts.Count = 0 Then
					Return True
				End If

				If m_zRefParts.Count = 1 Then
					Dim rp As SRefPart = CType(m_zRefParts.Item(1), SRefPart)
					If rp.p_sPart = "" Then
						Return True
					Else
						Return False
					End If
				End If

				Return False
			End Get
		End Property


		''' <summary>
		''' The first part receives a pass-through rolling term, the current context and the shared
		''' enumerator already positioned on itself; each part then advances the enumerator to drive
		''' the rest of the chain.
		''' </summary>
		Friend Overrides Function Do_MakeTerm(ByVal pc As CParseContext) As calc.CTerm
			If Not p_bEmpty Then
				Dim ieRefParts As System.Collections.IEnumerator = m_zRefParts.GetEnumerator
				If ieRefParts.MoveNext Then
					Dim rp As SRefPart = CType(ieRefParts.Current, SRefPart)

					'Determine if a reference
					'If it the references with anything other than a member then it is an error.
					Return rp.MakeTerm(New calc.CTermPassThru(pc.m_env), pc.m_dtContext, pc, ieRefParts, ERefPartLocation.First, Me)
				End If
			Else
				' An empty reference yields a null term rather than an error.
				Return New calc.CTermNull(pc.m_env)
			End If

			Return Nothing
		End Function
		''' <summary>
		''' Parts are joined by dots, even where they were separated by a colon in the source.
		''' </summary>
		Friend Overrides Function p_text() As String

			Dim sText As String = ""
			For Each rp As SRefPart In m_zRefParts
				If sText <> "" Then
					sText += "."
				End If
				sText += rp.p_sPart
			Next
			Return sText

		End Function
		''' <summary>
		''' Returns True when the reference ends: a dot or colon is consumed and parsing continues,
		''' while whitespace, end of line, comma, operator or closing bracket end it without
		''' consuming the character, and any other character is an error.
		''' </summary>
		Private Function GetSeparator(ByVal st As SText) As Boolean
			Dim bDone As Boolean = False
			'A reference must be followed by 
			Select Case st.p_CharacterizeAt
				Case SText.ESimType.dot
					st.Advance()
				Case SText.ESimType.Colon
					st.Advance()
				Case SText.ESimType.WhiteSpace, SText.ESimType.EOL, SText.ESimType.Comma, SText.ESimType.OpChar, SText.ESimType.CloseBracket
					bDone = True
				Case Else
					SyntaxError_CharacterUnexpected(st)
					bDone = True
			End Select
			Return bDone
		End Function
		''' <summary>
		''' Starts a reference from an already parsed first part and reads further parts only if
		''' that part had no syntax error.
		''' </summary>
		Public Sub New(ByVal env As calc.IEnv, ByVal refpart As SRefPart, ByVal st As SText)
			MyBase.New(env, refpart.m_iStart)

			Dim bDone As Boolean = False
			bDone = AddRefPart(refpart)
			If Not bDone Then
				'A reference must be followed by 

				GetDotRest(st)

			End If

		End Sub
		''' <summary>
		''' Each loop reads a symbol; a symbol followed by an opening bracket becomes a function
		''' part, and any other symbol becomes a word part.
		''' </summary>
		Sub GetDotRest(ByVal st As SText)
			Dim bDone As Boolean = False
			While Not bDone
				Dim symbol As New SSymbol(m_env, st)
				If Not symbol.p_bIsSyntaxError Then


					' The bracket is consumed here, so SArgList starts at the first argument.
					If st.p_CharacterizeAt = SText.ESimType.OpenBracket Then
						st.Advance()
						'A symbol followed by a bracket is specifically a function.
						If AddRefPart(New SRefPart_Function(m_env, symbol, st)) Then bDone = True
					Else
						If AddRefPart(New SRefPart_Word(m_env, symbol.m_iStart, symbol)) Then
							bDone = True
						End If
					End If
					' After a part without errors, the separator decides whether another symbol
					' must follow.
					If Not bDone Then
						bDone = GetSeparator(st)
					End If
				Else
					'Problem the reference must always be a symbol or if it did not start catagorically with a symbol then a symbol must have followed a dot/colon
					If m_zRefParts.Count = 0 Then
						' A failed first symbol passes its own error up, while a failure after a
						' dot or colon gets the specific message.
						Me.SetSyntaxError(symbol)
					Else
						SyntaxError(st, "Symbol expected after dot/colon.")
					End If
					bDone = True
				End If
			End While

		End Sub
		''' <summary>
		''' Parses a reference from text, first handling an optional row reference in square
		''' brackets and then any dotted parts.
		''' </summary>
		Public Sub New(ByVal env As calc.IEnv, ByVal st As SText)
			MyBase.New(env, st.m_at)
			st.SkipWhiteSpace()

			Dim bDone As Boolean = False
			If st.p_CharacterizeAt = SText.ESimType.OpenSqrBracket Then
				st.Advance()
				' A syntax error inside the bracketed row reference stops parsing at once.
				If AddRefPart(New SRefPart_Reference(m_env, st)) Then
					bDone = True
				Else
					st.SkipWhiteSpace()
					' The row reference must close with a square bracket before any dotted
					' continuation.
					If st.p_CharacterizeAt <> SText.ESimType.CloseSqrBracket Then
						bDone = True
						SyntaxError(st, "Row reference ( [..] )must end with a square bracket.")
					Else
						st.Advance()

						' After the closing bracket the same separator rules decide whether dotted
						' parts follow.
						bDone = GetSeparator(st)
					End If
				End If

			End If
			If Not bDone Then
				GetDotRest(st)
			End If
		End Sub
		''' <summary>
		''' Parts are stored even when they carry an error, so p_text still shows them; True tells
		''' callers to stop parsing.
		''' </summary>
		Friend Function AddRefPart(ByVal rp As SRefPart) As Boolean
			m_zRefParts.Add(rp)
			If rp.p_bIsSyntaxError Then
				SetSyntaxError(rp)
				Return True

			End If
			Return False
		End Function
	End Class
	''' <summary>
	''' A double-quoted string literal in which a doubled quote stands for one quote character.
	''' </summary>
	Friend Class SString
		Inherits STerm
		Dim m_sString As String = ""
		Friend Overrides Function p_text() As String
			Return """" & m_sString & """"
		End Function
		''' <summary>
		''' Reads characters until a single quote, taking two quote characters in a row as one
		''' literal quote; reaching end of line first is a syntax error.
		''' </summary>
		Public Sub New(ByVal env As calc.IEnv, ByVal st As SText)
			MyBase.New(env, st.m_at)
			'Assume we are already on the double quote.
			Dim bDone As Boolean = False
			While Not bDone
				Select Case st.p_CharacterizeAt
					Case SText.ESimType.Quote
						' For a doubled quote one quote is appended and the extra Advance here,
						' plus the Advance below, consumes both characters: text ab""c" yields
						' ab"c.
						If st.p_CharacterizeNext = SText.ESimType.Quote Then
							m_sString += """"
							'Though you have it in the string skip the next quore since you have already included the quote charcter as part of the 2 quotes.
							st.Advance()
						Else
							bDone = True
						End If
					Case SText.ESimType.EOL
						SyntaxError(st, "Expecting '""' at end of string.")
						bDone = True
					Case Else
						m_sString += st.p_At
				End Select
				' Runs for every case, including the closing quote, so the text is left positioned
				' after the string.
				st.Advance()
			End While
		End Sub
		''' <summary>
		''' The collected characters become a string literal term; escaping of doubled quotes is
		''' already resolved.
		''' </summary>
		Friend Overrides Function Do_MakeTerm(ByVal pc As CParseContext) As calc.CTerm
			Return New calc.CTermLiteral(pc.m_env, m_sString)

		End Function

	End Class
End Namespace
