' Abstract base for one part of a dotted reference, whose MakeTerm turns the part into a
' calc.CTerm from the term built so far. ContinueReferencing links the parts: it works out the
' type the rolling term returns and makes it the parse context type while the next part builds.
Namespace Parser
MustInherit Class SRefPart
  Inherits SSyntax

  Public MustOverride ReadOnly Property p_sPart As String

  ''' <summary>
  ''' ieRefParts is positioned on this part when called. An implementation advances it first,
  ''' returns its term if nothing follows, and otherwise hands on to ContinueReferencing.
  ''' </summary>
  Friend MustOverride Function MakeTerm(ByVal termRolling As IXTETO.calc.CTerm, _
                                        ByVal dtRollingStartContext As IXTETO.calc.CDataType, _
                                        ByVal pc As CParseContext, _
                                        ByVal ieRefParts As System.Collections.IEnumerator, _
                                        ByVal RefPartLocation As ERefPartLocation, _
                                        ByVal syntaxError As SSyntax) As IXTETO.calc.CTerm

  Public Sub New(env As IXTETO.calc.IEnv, iStart As Integer)
    MyBase.new(env, iStart)
  End Sub
  Friend Overridable Function GetRefPartWord() As SRefPart_Word
    Return Nothing
  End Function

  Protected Function ContinueReferencing(termRolling As IXTETO.calc.CTerm, _
                                         dtRollingStartContext As IXTETO.calc.CDataType, _
                                         ieRefParts As System.Collections.IEnumerator, _
                                         pc As CParseContext, _
                                         syntaxErrorTarget As SSyntax) As IXTETO.calc.CTerm
    Dim refpart As SRefPart = DirectCast(ieRefParts.Current, SRefPart)
    Dim sError As String = ""
    ' The next part is resolved against the type of the term built so far. pc.m_dtContext is
    ' swapped to that type only for the nested MakeTerm call and then restored.
    Dim dt As IXTETO.calc.CDataType = termRolling.GetReturnType(dtRollingStartContext, sError)
    If sError <> "" Then
      syntaxErrorTarget.SyntaxError(m_iStart, sError) : Return Nothing
    Else
      If dt IsNot Nothing Then
        Dim dtLast As IXTETO.calc.CDataType = pc.m_dtContext
        pc.m_dtContext = dt
        termRolling = refpart.MakeTerm(termRolling, dtRollingStartContext, pc, ieRefParts, ERefPartLocation.Subsequent, syntaxErrorTarget)
        pc.m_dtContext = dtLast
      Else
        ' A term with no known return type cannot be dot-referenced, so the error names the next
        ' part and the chain yields Nothing.
        syntaxErrorTarget.SyntaxError(m_iStart, "Expression '" & termRolling.MakeSyntax(pc.m_env, Nothing, IXTETO.calc.EExpType.Exp, IXTETO.calc.CTerm.ERecursiveCall.No) & "' can not be followed by a dot reference to '" & refpart.p_sPart & "'")
        termRolling = Nothing
      End If
    End If
    Return termRolling

  End Function

End Class
End Namespace
