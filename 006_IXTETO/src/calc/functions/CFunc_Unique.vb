' Implements the Unique list function. It evaluates one list argument and returns a new list that
' holds each distinct row once. A CHashtable_Obj decides which rows are distinct, and the result
' list is filled from that table's entries. The description and the return type both come from the
' first argument term, with plain fallbacks when that term is missing.
Imports IXTETO.Element
Imports IXTETO.General
Imports IXTETO.Store
Imports System.Collections.ObjectModel
Namespace calc.functions
    Class CFunc_Unique
        Inherits CFunction

        Friend Overrides ReadOnly Property p_sMinimumDescription As String
            Get
                Return "List of unique rows."
            End Get
        End Property
        ''' <summary>
        ''' termArg stays Nothing when there are no argument terms, so the minimum description is
        ''' returned. Otherwise the first term's body hint is quoted into the text.
        ''' </summary>
        Friend Overrides Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
            Dim termArg As CTerm
            If ztermArgs.Count > 0 Then
                termArg = ztermArgs(0)
            End If
            If termArg IsNot Nothing Then
                Return "All the unique rows from list, '" & termArg.MakeHint(CTerm.EHintPart.BodyPart, 0, dtContext, env) & "'"
            End If
            Return p_sMinimumDescription
        End Function
        Friend Overrides ReadOnly Property p_Type As EFunctionType
            Get
                Return EFunctionType.Unique
            End Get
        End Property
        Sub New()
            MyBase.New("Unique", "Returns a list of all the unique rows in the argument list.", "10151", EExtendableArguments.No)
            m_zArguments.Add(New CArgument(New CDataType(EDataType.ObjCollection), "ListOfRows", "The list of rows from which the unique rows will be taken."))
            m_bMethod = True 'so you can say "this" to get the element we are currently working with.
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, TransType As ETransType) As ETryOpenResult
            Dim valTerm As Object : Dim resultOk As ETryOpenResult = ETryOpenResult.OK
            ' As in Sort, a Nothing argument value is allowed and gives a Nothing result with an
            ' OK status.
            resultOk = TryGetArg_tr(1, ztermArguments, ua, val, valThis, valTerm, TransType, EOkToReturnNothing.Yes)
            If resultOk = ETryOpenResult.OK Then
                If valTerm Is Nothing Then objectRet = Nothing : Return resultOk
                Dim zObjects As ZObj = gCastToZElements_re(valTerm, EThrowOnNothing.Yes)
                If zObjects IsNot Nothing Then
                    ' The new list is built with the same p_uidRefObj as the source, and the
                    ' source list is only read, never changed.
                    Dim zObjRet As New ZObj(zObjects.p_uidRefObj)
                    Dim htUniqueObjs As New CHashtable_Obj
                    ' Rows that htUniqueObjs already contains are skipped. For example, rows x, y,
                    ' x leave two entries, x and y.
                    For Each obj As IObj In zObjects
                        If Not htUniqueObjs.Contains(obj) Then
                            htUniqueObjs.Add(obj)
                        End If
                    Next

                    ' Rows are copied out of the table's DictionaryEntry values, so the result's
                    ' order is whatever order the table enumerates them in.
                    For Each de As DictionaryEntry In htUniqueObjs
                        zObjRet.Add(CType(de.Value, IObj))
                    Next
                    objectRet = zObjRet
                Else
                    objectRet = Nothing
                End If
            End If
            Return resultOk
        End Function
        ''' <summary>
        ''' Same rule as Sort: no argument collection gives Obj, a resolvable first argument gives a
        ''' collection of its element type id, and anything else gives Nothing.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As calc.CDataType
            If zArgTerms Is Nothing Then Return New CDataType(EDataType.Obj)
            If zArgTerms.Count > 0 Then
                Dim term As CTerm = zArgTerms(0)
                If term IsNot Nothing Then
                    Dim odRet As IObjDef = term.GetReferantElementType(dtContext, env)
                    If odRet IsNot Nothing Then
                        Return New CDataType(EDataType.ObjCollection, odRet.p_id)
                    End If
                End If
            End If
            Return Nothing
        End Function
        Friend Overrides ReadOnly Property p_FunctionCategory As EFunctionCategory
            Get
                Return EFunctionCategory.List
            End Get
        End Property
    End Class
End Namespace
