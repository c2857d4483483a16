' Helpers for the calculation UI that analyse expression terms, validate them, choose display
' formats, parse text into terms and load the calculation icons. The term-analysis functions start
' by passing their input through GetDropThruTerm, so a term wrapped in any depth of one-operand
' calculations is treated like the term inside. MakeBackAdderFieldTermList drives the main chain:
' it uses GetDropThruFilterTerm to find a Filter function, IsTermOkAsFieldTerm to check that the
' filter's first argument is a child list, and GetBackAddFieldFromTerm on each condition, which
' calls GetBafFromEqualityPair once per operand order. Init fills the shared g_imagelistCalc and
' g_bmlExpBtn, so it must run before either is used.
Option Explicit On 

Imports System.Windows.Forms

Namespace UI_calc
Module modUICalc
#Region "PUBLIC STATIC MEMBERS"
	
	''' <summary>
	''' Filled by Init. Each image's index is its position in the Add sequence, so any code that
	''' picks images by index depends on the order used in Init.
	''' </summary>
	Friend g_imagelistCalc As ImageList

    ''' <summary>
    ''' Index at which Init stores the expand-button bitmap in g_bmlExpBtn. Init sets it to 0 before
    ''' loading.
    ''' </summary>
    Friend g_iBm_ExpBtn As Integer
    Friend Const k_sCheckStateType_StandardCalcPage As String = "StandardCalcPage"
    ''' <summary>
    ''' Registry value name written by SaveTermPairSetup.
    ''' </summary>
    Friend Const k_sRegKey_ShowingPairs As String = "ShowPairs"
    ''' <summary>
    ''' Receives the expand-button icon when Init runs.
    ''' </summary>
    Friend g_bmlExpBtn As New IXTETO.General.CBitmapList(1)

#End Region

#Region "STATIC METHODS and FUNCTIONS"
	
	''' <summary>
	''' Follows calculation terms that hold exactly one operand, recursing until it reaches a term
	''' that is not such a wrapper. For example, a one-operand CTermCalc whose operand is another
	''' one-operand CTermCalc around a field term returns that field term. Any other term, including
	''' Nothing, is returned unchanged.
	''' </summary>
	Public Function GetDropThruTerm(ByVal t As IXTETO.Calc.CTerm) As IXTETO.Calc.CTerm
		Dim bDone As Boolean
			
		' bDone records that the recursive branch has already set the result, so the fallback
		' below does not overwrite it.
		bDone = False
        If IXTETO.General.modGeneral.IsType(t, GetType(IXTETO.Calc.CTermCalc)) Then
            With CType(t, IXTETO.Calc.CTermCalc)
                If .p_iNumOpTerms = 1 Then
                    GetDropThruTerm = GetDropThruTerm(.p_OpTerm(1).m_termOperand)
                    bDone = True
                End If
            End With
        End If
		If Not bDone Then
			GetDropThruTerm = t
		End If
		
	End Function
	
    ''' <summary>
    ''' Returns the unwrapped term only when it is a CTermFunction whose function has type Filter.
    ''' In every other case, including a function term with no function attached, the result is
    ''' never assigned and is therefore Nothing.
    ''' </summary>
    Public Function GetDropThruFilterTerm(ByVal t As IXTETO.Calc.CTerm) As IXTETO.Calc.CTermFunction
        t = GetDropThruTerm(t)
        If Not t Is Nothing Then
            If IXTETO.General.modGeneral.IsType(t, GetType(IXTETO.Calc.CTermFunction)) Then
                With CType(t, IXTETO.Calc.CTermFunction)
                    If Not .m_function Is Nothing Then
                        If .m_function.p_Type = IXTETO.Calc.EFunctionType.Filter Then
                            GetDropThruFilterTerm = CType(t, IXTETO.Calc.CTermFunction)
                        End If
                    End If
                End With
            End If
        End If
    End Function
	
    ''' <summary>
    ''' Tests whether the equality t1 = t2 can be used to preset field t1 on new elements of
    ''' dtContext's element type. t1 must be a field read from a pass-through term, and t2 must be a
    ''' value of a supported type. Returns a CBackAddField holding the field id, t2 and whether the
    ''' field is the parent link; otherwise returns Nothing.
    ''' </summary>
    Public Function GetBafFromEqualityPair(ByVal env As IXTETO.Calc.IEnv, ByVal dtContext As IXTETO.Calc.CDataType, ByVal t1 As IXTETO.Calc.CTerm, ByVal t2 As IXTETO.Calc.CTerm) As CBackAddField
        Dim dtReturned As IXTETO.Calc.CDataType
        Dim bParental As Boolean
        Dim fidBackAdd As Integer
        Dim termBackAddValue As IXTETO.Calc.CTerm
        Dim odRef As IXTETO.Calc.IObjDef
        Dim propdef As IXTETO.Calc.IPropDef
        Dim sError As String
        Dim pd As IXTETO.Calc.IPropDef

        t1 = GetDropThruTerm(t1)
        t2 = GetDropThruTerm(t2)
		
        ' fidBackAdd doubles as the found flag: the tests below treat any nonzero value as found.
        fidBackAdd = 0
        termBackAddValue = Nothing
        bParental = False
        If Not t1 Is Nothing And Not t2 Is Nothing Then
            If IXTETO.General.modGeneral.IsType(t1, GetType(IXTETO.Calc.CTermDotField)) Then
                With CType(t1, IXTETO.Calc.CTermDotField)
                    If IXTETO.General.modGeneral.IsType(.m_termInstance, GetType(IXTETO.Calc.CTermPassThru)) Then
                        odRef = .m_FieldRef.GetParentObjDef(env, IXTETO.Calc.EFieldDefErrorResponse.None)
                        If Not odRef Is Nothing Then
                            ' The field must belong to the context's element type itself, so a
                            ' field reached through any other object definition is rejected.
                            If odRef.p_id = dtContext.p_uidElementType Then
                                propdef = odRef.p_Prop(.m_FieldRef.p_fidField)
                                If Not propdef Is Nothing Then
                                    ' Counts the composite-container properties on the parent type
                                    ' that hold this element type. The parent link is accepted
                                    ' only when the count is exactly 1. For example, a parent with
                                    ' two child lists of this type gives 2, and the pair is
                                    ' rejected.
                                    Dim iParentFieldsOfThisType As Integer = 0
                                    If (propdef.p_Flags And IXTETO.Calc.EPropDefFlags.ParentProp) <> 0 Then
                                        Dim odParent As IXTETO.Calc.IObjDef = propdef.p_RefObjDef
                                        If Not odParent Is Nothing Then
                                            For Each pd In odParent.p_zPropDefs
                                                If (pd.p_Flags And IXTETO.Calc.EPropDefFlags.CompositeContainer) <> 0 AndAlso pd.p_RefObjDef Is odRef Then
                                                    iParentFieldsOfThisType += 1
                                                End If
                                            Next pd
                                        End If
                                        If iParentFieldsOfThisType = 1 Then
                                            'it's OK then
                                            fidBackAdd = .m_FieldRef.p_fidField
                                            bParental = True
                                        End If
                                    ElseIf (propdef.p_Flags And Not (IXTETO.Calc.EPropDefFlags.ParentProp Or IXTETO.Calc.EPropDefFlags.CompositeContainer Or IXTETO.Calc.EPropDefFlags.Subtype Or IXTETO.Calc.EPropDefFlags.InferSubtypeFromMetaref Or IXTETO.Calc.EPropDefFlags.CommitNullValue)) = 0 Then
                                        fidBackAdd = .m_FieldRef.p_fidField
                                        bParental = False
                                    End If
                                End If
                            End If
                        End If
                    End If
                End With
            End If
            '- If it exists...
            If fidBackAdd Then
                ' The value side must resolve without error to a number, date, duration, boolean,
                ' string or single-object type. Lists and any other type jump straight to JustExit
                ' with no result.
                dtReturned = t2.GetReturnType(dtContext, sError)
                If Not dtReturned Is Nothing And sError = "" Then
                    Select Case IXTETO.Calc.modCalc.ToCalcType(dtReturned.m_dt)
                        Case IXTETO.Calc.modCalc.ECalcDataType.Int, IXTETO.Calc.modCalc.ECalcDataType.Number, IXTETO.Calc.modCalc.ECalcDataType.Date, IXTETO.Calc.modCalc.ECalcDataType.Duration, IXTETO.Calc.modCalc.ECalcDataType.Obj, IXTETO.Calc.modCalc.ECalcDataType.Boolean, IXTETO.Calc.modCalc.ECalcDataType.String
                            'fine
                        Case Else
                            GoTo JustExit
                    End Select

                    ' A value that itself contains a pass-through term depends on the element
                    ' being added, so it is not accepted as a preset value.
                    If Not t2.ContainsTermType(GetType(IXTETO.Calc.CTermPassThru)) Then
                        termBackAddValue = t2
                    End If
                End If
            End If
        End If
JustExit:
        ' In VB, True converts to -1, so the bitwise And yields fidBackAdd when a value term
        ' exists and 0 when it does not. A result therefore needs both a field and a value.
        If fidBackAdd And Not termBackAddValue Is Nothing Then
            GetBafFromEqualityPair = New CBackAddField(fidBackAdd, termBackAddValue, bParental)
        End If

    End Function
	
    ''' <summary>
    ''' Accepts a term only if, once unwrapped, it is a two-operand equality. It first tries the
    ''' left operand as the field and, if that gives nothing, swaps the sides, so a field on either
    ''' side of the equals sign is found.
    ''' </summary>
    Public Function GetBackAddFieldFromTerm(ByVal env As IXTETO.Calc.IEnv, ByVal dtContext As IXTETO.Calc.CDataType, ByVal t As IXTETO.Calc.CTerm) As CBackAddField
        Dim baf As CBackAddField = Nothing
        t = GetDropThruTerm(t)
        If Not t Is Nothing Then
            If IXTETO.General.modGeneral.IsType(t, GetType(IXTETO.Calc.CTermCalc)) Then
                With CType(t, IXTETO.Calc.CTermCalc)
                    If IsEquality(CType(t, IXTETO.Calc.CTermCalc)) Then
                        baf = GetBafFromEqualityPair(env, dtContext, .p_OpTerm(1).m_termOperand, .p_OpTerm(2).m_termOperand)
                        If baf Is Nothing Then
                            baf = GetBafFromEqualityPair(env, dtContext, .p_OpTerm(2).m_termOperand, .p_OpTerm(1).m_termOperand)
                        End If
                    End If
                End With
            End If
        End If
        GetBackAddFieldFromTerm = baf
    End Function
	
    ''' <summary>
    ''' Classifies a term by how it can lead to a field: GoodObj for a single object, List for a
    ''' composite child list, and Bad otherwise. Field and flat-list terms qualify only when the
    ''' term they are applied to is itself GoodObj. Through recursion, a chain of fields is
    ''' therefore checked link by link back to its root term.
    ''' </summary>
    Public Function IsTermOkAsFieldTerm(ByVal env As IXTETO.Calc.IEnv, ByVal t As IXTETO.Calc.CTerm) As IXTETO.Calc.EFieldRes

        t = GetDropThruTerm(t)
        If Not t Is Nothing Then
            Select Case t.p_type
                Case IXTETO.Calc.ETermType.FlatList
                    With CType(t, IXTETO.Calc.CTermDotFlatList)
                        ' A flat list whose context term is a good object defers to the flat-list
                        ' term's own check. If the context is not a good object, the term falls
                        ' through to Bad.
                        If IsTermOkAsFieldTerm(env, CType(.m_termContext, IXTETO.Calc.CTerm)) = IXTETO.Calc.EFieldRes.GoodObj Then
                            Return .IsOkAsFieldTerm(env)
                        End If
                    End With
                Case IXTETO.Calc.ETermType.DotField
                    With CType(t, IXTETO.Calc.CTermDotField)
                        If IsTermOkAsFieldTerm(env, .m_termInstance) = IXTETO.Calc.EFieldRes.GoodObj Then
                            Dim pd As IXTETO.Calc.IPropDef = .m_FieldRef.GetFieldDef(env, IXTETO.Calc.EFieldDefErrorResponse.None)
                            ' An object-valued field gives GoodObj. An object-list field gives
                            ' List only when it is a composite container, so a plain list of
                            ' references falls through to Bad.
                            Select Case IXTETO.Calc.modCalc.ToCalcType(pd.p_dt)
                                Case IXTETO.Calc.modCalc.ECalcDataType.Obj
                                    Return IXTETO.Calc.EFieldRes.GoodObj
                                Case IXTETO.Calc.modCalc.ECalcDataType.ObjList
                                    If (pd.p_Flags And IXTETO.Calc.EPropDefFlags.CompositeContainer) <> 0 Then
                                        Return IXTETO.Calc.EFieldRes.List
                                    End If
                            End Select
                        End If
                    End With
                'inherently good object terms
                Case IXTETO.Calc.ETermType.PassThru, IXTETO.Calc.ETermType.ObjRef, IXTETO.Calc.ETermType.EnumRef
                    Return IXTETO.Calc.EFieldRes.GoodObj
                Case IXTETO.Calc.ETermType.EnvVariable
                    With CType(t, IXTETO.Calc.CTermEnvValue)
                        ' An environment variable counts as an object only when the environment
                        ' property it names exists and has object type.
                        Dim pdEnv As IXTETO.Calc.IPropDef = env.GetEnvProp(.m_idEnvProp)
                        If Not pdEnv Is Nothing Then
                            If IXTETO.Calc.modCalc.ToCalcType(pdEnv.p_dt) = IXTETO.Calc.modCalc.ECalcDataType.Obj Then
                                Return IXTETO.Calc.EFieldRes.GoodObj
                            End If
                        End If
                    End With
                Case IXTETO.Calc.ETermType.Literal
                    With CType(t, IXTETO.Calc.CTermLiteral)
                        ' A literal counts only when it holds a value that implements IObj.
                        If Not .m_value Is Nothing Then
                            If IXTETO.General.modGeneral.IsInterface(.m_value, GetType(IXTETO.Calc.IObj)) Then
                                Return IXTETO.Calc.EFieldRes.GoodObj
                            End If
                        End If
                    End With
            End Select
        End If

        Return IXTETO.Calc.EFieldRes.Bad

    End Function
	
    ''' <summary>
    ''' Clears the two ByRef outputs and asks the unwrapped term to find the target object and the
    ''' host property path, passing a CResAssist built on objHost. If t unwraps to Nothing, the
    ''' result is GeneralFailure and objTaraget and zpidHost keep the values the caller passed in.
    ''' </summary>
    Public Function GetTargetField_try(ByVal objHost As IXTETO.Calc.IObj, ByVal ua As IXTETO.Calc.CUpdateArgs, ByVal t As IXTETO.Calc.CTerm, ByRef objTaraget As IXTETO.Calc.IObj, ByRef zpidHost As Collection) As IXTETO.General.ETryOpenResult
    
        Dim tDropped As IXTETO.Calc.CTerm
        GetTargetField_try = IXTETO.General.ETryOpenResult.OK

        tDropped = GetDropThruTerm(t)
        If Not tDropped Is Nothing Then
            objTaraget = Nothing
            zpidHost = New Collection
            GetTargetField_try = tDropped.GetTargetField_try(objHost, New IXTETO.Calc.CResAssist(objHost), ua, objTaraget, zpidHost)
            If GetTargetField_try = IXTETO.General.ETryOpenResult.OK Then
                            
            End If

        Else
            GetTargetField_try = IXTETO.General.ETryOpenResult.GeneralFailure
        End If

    End Function

    ''' <summary>
    ''' Recognises an expression naming a child list that new elements can be added to, and fills
    ''' babBase and zSubs. For a Filter function, argument 0 must classify as List, and argument 1
    ''' must be one equality or operands joined by LogicalAnd. Each operand becomes a CBackAddField:
    ''' at most one may be the parent link, which goes into babBase, and the rest go into zSubs. A
    ''' bare list term is accepted with no sub-fields. Returns True only when a base was built from
    ''' a List-classified term.
    ''' </summary>
    Public Function MakeBackAdderFieldTermList(ByVal env As IXTETO.Calc.IEnv, ByVal odRefContext As IXTETO.Calc.IObjDef, ByVal t As IXTETO.Calc.CTerm, ByRef babBase As CBackAddBase, ByRef zSubs As Collections.ObjectModel.Collection(Of CBackAddField)) As Boolean
    
        Dim bOK As Boolean
        Dim dtCtxContainer As IXTETO.Calc.CDataType
        Dim resListType As IXTETO.Calc.EFieldRes = IXTETO.Calc.EFieldRes.Bad
        Dim tBase As IXTETO.Calc.CTerm

        zSubs = New Collections.ObjectModel.Collection(Of CBackAddField)
        ' Context for resolving the filter's element type. The conditions are then judged against
        ' dtCtxChildren, the type of the list's elements.
        dtCtxContainer = New IXTETO.Calc.CDataType(IXTETO.Calc.EDataType.Obj, odRefContext.p_id)
        Dim bafParental As CBackAddField = Nothing
        tBase = Nothing
        bOK = False
        Dim tf As IXTETO.Calc.CTermFunction = GetDropThruFilterTerm(t)
        If Not tf Is Nothing Then
            tBase = tf.m_ztermArguments(0)
            resListType = IsTermOkAsFieldTerm(env, tBase)
            If resListType = IXTETO.Calc.EFieldRes.List Then
                Dim odRefBase As IXTETO.Calc.IObjDef = tf.GetReferantElementType(dtCtxContainer, env)
                If Not odRefBase Is Nothing Then
                    Dim dtCtxChildren As IXTETO.Calc.CDataType = New IXTETO.Calc.CDataType(IXTETO.Calc.EDataType.Obj, odRefBase.p_id)
                    Dim terms As IXTETO.Calc.CTerm = GetDropThruTerm(tf.m_ztermArguments(1))
                    If IXTETO.General.modGeneral.IsType(terms, GetType(IXTETO.Calc.CTermCalc)) Then
                        With CType(terms, IXTETO.Calc.CTermCalc)
                            bOK = True
                            ' When the whole condition is one equality, it is handled directly. If
                            ' that equality gives no field, bOK stays True and the result has no
                            ' sub-fields.
                            If IsEquality(CType(terms, IXTETO.Calc.CTermCalc)) Then
                                Dim baf2 As CBackAddField
                                baf2 = GetBackAddFieldFromTerm(env, dtCtxChildren, terms)
                                If Not baf2 Is Nothing Then
                                    ' Only one parent-link equality is allowed. A second one makes
                                    ' the whole list unusable.
                                    If baf2.m_bParental Then
                                        If bafParental Is Nothing Then
                                            bafParental = baf2
                                        Else
                                            'already loaded one!?!
                                            bOK = False
                                        End If
                                    Else
                                        zSubs.Add(baf2)
                                    End If
                                End If
                            Else
                                Dim baf As CBackAddField = Nothing
                                ' Each operand must carry the LogicalAnd operator or no operator,
                                ' and must yield a back-add field. An operand with any other
                                ' operator, or one that gives no field, sets bOK to False and ends
                                ' the loop.
                                For Each oterm As IXTETO.Calc.COpTerm In .m_zOpTerms
                                    baf = Nothing
                                    If oterm.m_op = IXTETO.Calc.EMathsOp.LogicalAnd Or oterm.m_op = IXTETO.Calc.EMathsOp.None Then

                                        baf = GetBackAddFieldFromTerm(env, dtCtxChildren, oterm.m_termOperand)
                                    End If
                                    If Not baf Is Nothing Then
                                        If baf.m_bParental Then
                                            If bafParental Is Nothing Then
                                                bafParental = baf
                                            Else
                                                'already loaded one!?!
                                                bOK = False
                                                Exit For
                                            End If
                                        Else
                                            zSubs.Add(baf)
                                        End If
                                    Else
                                        bOK = False
                                        Exit For
                                    End If
                                Next oterm
                            End If
                        End With
                    End If
                End If
            End If
        Else
            zSubs = New Collections.ObjectModel.Collection(Of CBackAddField)
            resListType = IsTermOkAsFieldTerm(env, t)
            If resListType = IXTETO.Calc.EFieldRes.List Then
                tBase = t
                bOK = True
            End If
        End If

        ' babBase is cleared first, so a failed analysis never leaves behind the value the caller
        ' passed in.
        babBase = Nothing
        If bOK And Not tBase Is Nothing Then
            babBase = New CBackAddBase(tBase, bafParental)
        End If

        ' All three conditions are required. For example, a filter whose conditions all produced
        ' fields still returns False if its base was not classified as List.
        MakeBackAdderFieldTermList = bOK And resListType = IXTETO.Calc.EFieldRes.List And Not babBase Is Nothing

    End Function

    ''' <summary>
    ''' An equality is a calculation with exactly two operands whose second operand carries the
    ''' Equal operator. The operator on the first operand is not checked.
    ''' </summary>
    Public Function IsEquality(ByVal t As IXTETO.Calc.CTermCalc) As Boolean
        If t.p_iNumOpTerms = 2 AndAlso t.p_OpTerm(2).m_op = IXTETO.Calc.EMathsOp.Equal Then
            Return True
        End If
        Return False
    End Function
	
    ''' <summary>
    ''' Must run before g_imagelistCalc or g_bmlExpBtn is used. Image.FromFile throws when a file is
    ''' missing or unreadable, which stops Init part-way and leaves the image list only partly
    ''' filled.
    ''' </summary>
    Public Sub Init()

        modUICalc.g_iBm_ExpBtn = 0
        modUICalc.g_bmlExpBtn.AddBitmapFromFile(modUICalc.g_iBm_ExpBtn, IXTETO.General.modGeneral.g_sIconPath & "/ExpBtn.ico")


        'imagelist creation from icons
        g_imagelistCalc = New ImageList()

        ' The order of these Add calls fixes each icon's index in g_imagelistCalc. Inserting or
        ' removing a line shifts the index of every icon after it.
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Member.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Member_Soft.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Member_Sublist_Object.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Member_Soft_Sublist_Object.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Member_Reference.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Member_Soft_Reference.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/ParentContainer.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/ObjectListExtender.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/ObjectListMemebers.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Member_SubList_Numbers.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Member_Soft_SubList_Numbers.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Element_Instance.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Member_List_Folder.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/MetaRef.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/ParentList.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Member_none.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Member_Soft_none.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Member.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/Element_Instance_Committed.ico"))
        g_imagelistCalc.Images.Add(Image.FromFile(IXTETO.General.modGeneral.g_sIconPath & "/MetaRef_committed.ico"))
    End Sub

    ''' <summary>
    ''' Stores "Pairs" when ShowTermPairs is Yes and an empty string for any other value. It uses
    ''' VB's SaveSetting under the application name and the general section.
    ''' </summary>
    Public Sub SaveTermPairSetup(ByVal ShowTermPairs As EShowTermPairs)
        Dim sValue As String

        sValue = ""
        If ShowTermPairs = EShowTermPairs.Yes Then
            sValue = "Pairs"
        End If
        Call SaveSetting(IXTETO.GenericUI.[Global].g_sAppName, IXTETO.GenericUI.[Global].g_sRegSecGeneral, k_sRegKey_ShowingPairs, sValue)

    End Sub
    ''' <summary>
    ''' Picks the format string for a term's value. The term's return type is mapped to a format
    ''' type F. A proposed string of type F wins. Otherwise the old string is kept if it has type F,
    ''' or else replaced by F's default. For example, with old string of type F and a proposed
    ''' string of another type, the result is the old string. A null term, an unresolved return
    ''' type, or F equal to None gives "".
    ''' </summary>
    Friend Function SortOutFormatForTerm(ByVal term As IXTETO.Calc.CTerm, ByVal dtcContext As IXTETO.Calc.CDataType, ByVal sTypedFormatOld As String, ByVal sTypedFormatProposed As String) As String
        Dim sError As String = ""
        Dim dtcTerm As IXTETO.Calc.CDataType

        SortOutFormatForTerm = sTypedFormatOld

        If term Is Nothing Then
            SortOutFormatForTerm = ""
        Else
            dtcTerm = term.GetReturnType(dtcContext, sError)
            If Not dtcTerm Is Nothing And sError = "" Then
                Dim dt As IXTETO.Calc.EDataType = dtcTerm.m_dt
                'adjust the format if it's no of the same type as the required term type.
                Dim efmtNew As IXTETO.UI_Format.EFormatType = IXTETO.UI_Format.modFormat.DataTypeToFormatType(dt)
                If Not efmtNew = IXTETO.UI_Format.EFormatType.None Then
                    Dim efmtNewExisting As IXTETO.UI_Format.EFormatType
                    Dim efmtNewProposed As IXTETO.UI_Format.EFormatType
                    Dim bDone As Boolean
                    Dim dummy As String

                    bDone = False
                    If Not sTypedFormatProposed = "" Then
                        dummy = ""
                        ' The extra parentheses pass a copy of the string, so FormatString_ToType
                        ' cannot change it even through a ByRef parameter. The function's second
                        ' output goes into dummy and is ignored.
                        efmtNewProposed = IXTETO.UI_Format.modFormat.FormatString_ToType((sTypedFormatProposed), dummy)
                        If efmtNewProposed = efmtNew Then
                            SortOutFormatForTerm = sTypedFormatProposed
                            bDone = True
                        End If
                    End If
                    If Not bDone Then
                        dummy = ""
                        efmtNewExisting = IXTETO.UI_Format.modFormat.FormatString_ToType((sTypedFormatOld), dummy)
                        If Not efmtNewExisting = efmtNew Then
                            SortOutFormatForTerm = IXTETO.UI_Format.modFormat.Format_GetDefaultTypedFormatString(efmtNew)
                            bDone = True
                        End If
                    End If

                Else
                    SortOutFormatForTerm = ""
                End If
            Else
                SortOutFormatForTerm = ""
            End If
        End If

        ' Normalises a Nothing result, such as a default format lookup that returned Nothing, to
        ' "".
        If SortOutFormatForTerm Is Nothing Then
            SortOutFormatForTerm = ""
        End If

    End Function

    ''' <summary>
    ''' Returns "" when the term is acceptable, otherwise an error message. The checks run in order:
    ''' empty term, IsOkToExecute, return type resolution, then castability to dtcRequired. A null
    ''' term with bEmptyIsError False counts as acceptable.
    ''' </summary>
    Friend Function ReviewTermForError(ByVal env As IXTETO.Calc.IEnv, ByVal term As IXTETO.Calc.CTerm, ByVal dtcRequired As IXTETO.Calc.CDataType, ByVal bEmptyIsError As Boolean, ByVal dtcContext As IXTETO.Calc.CDataType) As String
        Dim sError As String
        Dim dtcTerm As IXTETO.Calc.CDataType

        sError = ""

        If term Is Nothing Then
            If bEmptyIsError And sError = "" Then
                sError = "Value is empty."
            End If
        Else
            ' IsOkToExecute and GetReturnType may write their own message into sError. The generic
            ' texts are used only when a check fails without giving a message.
            If Not term.IsOkToExecute(dtcContext, sError) Then
                If sError = "" Then
                    sError = "Invalid Expression"
                End If
            Else
                dtcTerm = term.GetReturnType(dtcContext, sError)
                If sError = "" Then
                    If dtcTerm.m_dt = IXTETO.Calc.EDataType.Err And sError = "" Then
                        sError = "Syntax error."
                    End If
                Else
                    If sError = "" Then
                        sError = "Syntax error."
                    End If
                End If
                ' A required type of Any skips the type check. Otherwise the term's type must be
                ' castable to one of the required types, and the message lists those types through
                ' MakeDataTypeList.
                If sError = "" And dtcRequired.m_dt <> IXTETO.Calc.EDataType.Any Then
                    If Not dtcTerm.CanBeCastToAnyOf(dtcRequired) Then
                        sError = "Must resolve to type(s) : " & IXTETO.Calc.modCalcNames.MakeDataTypeList(env, dtcRequired)
                    End If
                End If
            End If
        End If

        ReviewTermForError = sError

    End Function

    ''' <summary>
    ''' Parses sExp into a term. Empty input with no syntax error returns Nothing and leaves sError
    ''' untouched. A parse-level syntax error returns Nothing with the parser's message in sError.
    ''' Otherwise MakeTerm builds the term from a parse context made of dtContext, zSymbolTerms,
    ''' SyntaxType, env, dtRequired and uidThis. If MakeTerm returns Nothing, sError gets the
    ''' parser's message, or "Syntax Error." when the parser gave none.
    ''' </summary>
    Friend Function gMakeTermFromString(ByVal env As IXTETO.Calc.IEnv, ByVal sExp As String, ByVal dtContext As IXTETO.Calc.CDataType, ByVal SyntaxType As IXTETO.Parser.ESyntaxType, ByRef sError As String, ByVal zSymbolTerms As Collection, ByVal dtRequired As IXTETO.Calc.CDataType, ByVal uidThis As Long) As IXTETO.Calc.CTerm
        Dim exp As New IXTETO.Parser.SExpression(env, New IXTETO.Parser.SText(sExp), IXTETO.Parser.SExpression.EExpectingExpression.no)
        If Not exp.p_bEmpty Or exp.p_bIsSyntaxError Then
            If Not exp.p_bIsSyntaxError Then
                gMakeTermFromString = exp.MakeTerm(New IXTETO.Parser.CParseContext(dtContext, zSymbolTerms, SyntaxType, env, dtRequired, uidThis))
                If gMakeTermFromString Is Nothing Then
                    If exp.m_sSyntaxError = "" Then
                        sError = "Syntax Error."
                    Else
                        sError = exp.m_sSyntaxError
                    End If
                End If
            Else
                sError = exp.m_sSyntaxError
            End If
        End If
    End Function

	
#End Region
End Module
End Namespace
