' Shows the rows produced by evaluating a calculation term as an element grid, together with the
' grid's column class and a row-context object definition. The grid takes its term from an
' ITermSuplier: SetTermSuplier builds a CListDef_Term, SetEld passes it to the CListSupplier_Term
' that feeds rows, and UpdateDesign_try reloads whenever the supplier's term or the resulting row
' type changes. In back-adder mode, adding a row first resolves the term to a target field,
' possibly asking the user to choose parents step by step, and then inserts the row there. The
' resolver methods share one retry pattern: try with the current session; on NoReadableSession,
' open a read session, retry if the grid is still valid, then close it. CObjDef_RowContext exposes
' the properties visible from a row by merging the element type's properties, the grid's
' calculated columns and three fixed whole-row properties.
Namespace UI_Table
''' <summary>
''' Grid whose row source is a term list; validity, row-adding ability and the row type all follow
''' the current term supplier.
''' </summary>
Friend Class WElementGrid_R_Calc : Inherits WElementGrid_R
  Public Overrides Function GetBtnHelpDesc() As UI_General.CLinkDesc
    Return IXTETO.UI_Help.modHelp.k_linkdesc_ElementGridBtns_View
  End Function

  ''' <summary>
  ''' Rows are always shown in the order the list supplies them.
  ''' </summary>
  Public Overrides ReadOnly Property p_bNaturalOrder() As Boolean
    Get
      Return True
    End Get
  End Property
#Region "back adder"
  ''' <summary>
  ''' Back-adder mode lives on the term supplier: it reads False without a supplier, and without one
  ''' the setter does nothing.
  ''' </summary>
  Public Overrides Property p_bBackAdder() As Boolean
    Get
      Return (Not m_TermSupplier Is Nothing) AndAlso m_TermSupplier.p_bBackAdder
    End Get
    Set(ByVal Value As Boolean)
      If Not m_TermSupplier Is Nothing Then
        m_TermSupplier.p_bBackAdder() = Value
      End If
    End Set
  End Property
  ''' <summary>
  ''' Rows can be added only in back-adder mode, since adding a row means writing through the term
  ''' to a field.
  ''' </summary>
  Public Overrides ReadOnly Property p_bCanAddRows() As Boolean
    Get
      Return p_bBackAdder
    End Get
  End Property
  ''' <summary>
  ''' After base handling, acts only when the supplier is valid and has a term.
  ''' MakeBackAdderFieldTermList splits the term into a base (baf) and a list of field terms.
  ''' ResolveTargetTerm_val turns the base into the field that receives the new row. The field terms
  ''' are wrapped with the root in CBackFields, so the insert is done in FieldTerms creation mode.
  ''' </summary>
  Protected Overrides Sub Event_AddRowClicked()
    MyBase.Event_AddRowClicked()
    If Not m_TermSupplier Is Nothing Then
      If m_TermSupplier.p_bIsVallid AndAlso Not m_TermSupplier.p_term Is Nothing Then
        Dim term As IXTETO.calc.CTerm = m_TermSupplier.p_term
        Dim ResolveResult As calc.EFieldRes = IXTETO.calc.EFieldRes.Bad
        Dim baf As UI_calc.CBackAddBase
        Dim zbafList As Collections.ObjectModel.Collection(Of UI_calc.CBackAddField)
        If UI_calc.modUICalc.MakeBackAdderFieldTermList(m_env, m_TermSupplier.p_iobjContext, term, _
                                       baf, zbafList) Then
          Dim fTarget As Element.CField = Nothing
          ' The result can be OK with fTarget still Nothing (for example, no matching field), so
          ' both are checked before inserting.
          If ResolveTargetTerm_val(baf, fTarget) = general.EOpenResult.OK AndAlso Not fTarget Is Nothing Then
            Dim bfs As New Store.CBackFields(p_eiidRoot, zbafList)
            Cmd_InsertRowAtSelection_Validator(GenericUI.ECreationMode.FieldTerms, fTarget, _
                                               bfs)
          End If
        End If
      End If
    End If
  End Sub

#Region "support"
  ''' <summary>
  ''' Returns a field only when Obj is an occupied CEIID, taking field pid from its element; every
  ''' other case falls through and returns Nothing.
  ''' </summary>
  Friend Shared Function GetFieldFromObj(ByVal Obj As calc.IObj, ByVal pid As Integer) As Element.CField
    If Not Obj Is Nothing Then
      If general.modGeneral.IsType(Obj, GetType(IXTETO.Element.CEIID)) Then
        Dim Target As IXTETO.Element.CEIID = Obj
        If Target.p_bIsOccupied Then
          Return Target.p_e.p_field(pid)
        End If
      End If
    End If
  End Function
#End Region


#End Region
#Region "resolver"
  ''' <summary>
  ''' Resolves tTarget from the root to an object and the chain of property ids leading to the
  ''' field. The first attempt uses whatever session is open; the read session is opened only when
  ''' the data layer reports none.
  ''' </summary>
  Public Function ResolveTargetTermToField_val(ByVal tTarget As calc.CTerm, _
                                               ByRef objTarget As IXTETO.calc.IObj, ByRef zPids As Microsoft.VisualBasic.Collection) As general.EOpenResult
    Dim torRet As general.ETryOpenResult
    torRet = general.ETryOpenResult.OK
    If Not p_eiidRoot Is Nothing Then
      torRet = UI_calc.modUICalc.GetTargetField_try(p_eiidRoot, m_dbs.MakeAdvancedUpdateArgs(calc.EUpdateFlags.Calculate, _
                                                           general.EWithRecalculation.Yes), tTarget, _
                                                           objTarget, zPids)
      ' On retry, validity is checked again because opening the session happens between the two
      ' attempts.
      If torRet = general.ETryOpenResult.NoReadableSession Then
        Dim idsession As Integer = m_dbs.StartReadSessionNow
        torRet = general.modSession.idSessionToTor(idsession)
        If torRet = general.ETryOpenResult.OK Then
          If p_bIsVallid() Then
            torRet = UI_calc.modUICalc.GetTargetField_try(p_eiidRoot, m_dbs.MakeAdvancedUpdateArgs(calc.EUpdateFlags.Calculate, _
                                                                  general.EWithRecalculation.Yes), tTarget, _
                                                                  objTarget, zPids)
          Else
            torRet = general.ETryOpenResult.Invallid
          End If
          ' A failed session close overrides the result with Disconnected, even when resolution
          ' succeeded.
          If Not m_dbs.EndReadSession_att(idsession) Then
            torRet = general.ETryOpenResult.Disconnected
          End If
        End If
      End If
    Else
      ' Without a root there is nothing to resolve from.
      torRet = general.ETryOpenResult.GeneralFailure
    End If
    ' Converts the try-style result into the EOpenResult that callers compare against.
    Return general.modGeneral.TorToEor(torRet)
  End Function
  ''' <summary>
  ''' Same session pattern as ResolveTargetTermToField_val, but evaluates the whole term and
  ''' requires the value to be a ZObj list.
  ''' </summary>
  Public Function ResolveTargetTermToList_val(ByVal tTarget As IXTETO.calc.CTerm, _
                                            ByRef zobjList As calc.ZObj) As general.EOpenResult
    Dim torRet As general.ETryOpenResult
    Dim objResolveResult As Object
    torRet = general.ETryOpenResult.OK
    If Not p_eiidRoot Is Nothing Then

      ' Cleared before each attempt, so a value left by a failed first attempt is never taken as
      ' the result.
      objResolveResult = Nothing
      torRet = tTarget.Resolve_try(p_eiidRoot, New _
                                              calc.CResAssist(p_eiidRoot), m_dbs.MakeAdvancedUpdateArgs(calc.EUpdateFlags.Calculate, _
                                                           general.EWithRecalculation.Yes), "", _
                                              objResolveResult)


      If torRet = general.ETryOpenResult.NoReadableSession Then
        Dim idsession As Integer = m_dbs.StartReadSessionNow
        torRet = general.modSession.idSessionToTor(idsession)
        If torRet = general.ETryOpenResult.OK Then
          If p_bIsVallid() Then


            objResolveResult = Nothing
            torRet = tTarget.Resolve_try(p_eiidRoot, New IXTETO.calc.CResAssist(p_eiidRoot), m_dbs.MakeAdvancedUpdateArgs(calc.EUpdateFlags.Calculate, _
                                                           general.EWithRecalculation.Yes), "", _
                                                           objResolveResult)
          Else
            torRet = general.ETryOpenResult.Invallid
          End If
          If Not m_dbs.EndReadSession_att(idsession) Then
            torRet = general.ETryOpenResult.Disconnected
          End If
        End If
      End If
    Else
      torRet = general.ETryOpenResult.GeneralFailure
    End If
    ' A successful evaluation that does not yield a ZObj still counts as GeneralFailure.
    If torRet = general.ETryOpenResult.OK Then
      If general.modGeneral.IsType(objResolveResult, GetType(calc.ZObj)) Then
        zobjList = CType(objResolveResult, calc.ZObj)
      Else
        torRet = general.ETryOpenResult.GeneralFailure
      End If
    End If
    Return general.modGeneral.TorToEor(torRet)
  End Function
  ''' <summary>
  ''' Reads property pid of obj under the same session-retry pattern; objRet is always reset to
  ''' Nothing first.
  ''' </summary>
  Public Function GetPropVal_val(ByVal obj As IXTETO.calc.IObj, ByVal pid As Integer, _
                                 ByRef objRet As Object) As general.EOpenResult
    Dim torRet As general.ETryOpenResult
    torRet = general.ETryOpenResult.OK
    objRet = Nothing
    If Not obj Is Nothing Then
      torRet = obj.GetPropertyValue_try(pid, m_dbs.MakeAdvancedUpdateArgs(calc.EUpdateFlags.Calculate, _
                                                           general.EWithRecalculation.Yes), objRet)
      If torRet = general.ETryOpenResult.NoReadableSession Then
        Dim idsession As Integer = m_dbs.StartReadSessionNow
        torRet = general.modSession.idSessionToTor(idsession)
        If torRet = general.ETryOpenResult.OK Then
          If p_bIsVallid() Then
            ' On retry the object itself may have been marked invalid while no session was open,
            ' so it is checked before being read again.
            If Not obj.p_IsFlagSet(IXTETO.calc.EObjFlags.Invallid) Then
              torRet = obj.GetPropertyValue_try(pid, m_dbs.MakeAdvancedUpdateArgs(calc.EUpdateFlags.Calculate, _
                                                              general.EWithRecalculation.Yes), objRet)
            Else
              torRet = general.ETryOpenResult.GeneralFailure
            End If
          Else
            torRet = general.ETryOpenResult.Invallid
          End If
          If Not m_dbs.EndReadSession_att(idsession) Then
            torRet = general.ETryOpenResult.Disconnected
          End If
        End If
      End If
    Else
      torRet = general.ETryOpenResult.GeneralFailure
    End If
    Return general.modGeneral.TorToEor(torRet)
  End Function
  ''' <summary>
  ''' Returns GeneralFailure when the value exists but is not a ZObj; a Nothing value gives OK and
  ''' leaves zobjList untouched.
  ''' </summary>
  Public Function GetSublist_val(ByVal obj As IXTETO.calc.IObj, ByVal pid As Integer, _
                                 ByRef zobjList As calc.ZObj) As general.EOpenResult
    Dim torRet As general.EOpenResult
    Dim val As Object = Nothing
    torRet = general.EOpenResult.OK
    torRet = GetPropVal_val(obj, pid, val)
    If torRet = general.EOpenResult.OK And Not val Is Nothing Then
      If general.modGeneral.IsType(val, GetType(IXTETO.calc.ZObj)) Then
        zobjList = val
      Else
        torRet = general.EOpenResult.GeneralFailure
      End If
    End If
    Return torRet
  End Function
  ''' <summary>
  ''' Like GetSublist_val, but accepts any value implementing IObj; a Nothing value gives OK and
  ''' leaves objRef untouched.
  ''' </summary>
  Public Function GetObjRef_val(ByVal obj As IXTETO.calc.IObj, ByVal pid As Integer, _
                                ByRef objRef As IXTETO.calc.IObj) As general.EOpenResult
    Dim torRet As IXTETO.general.EOpenResult
    Dim val As Object = Nothing
    torRet = general.EOpenResult.OK
    torRet = GetPropVal_val(obj, pid, val)
    If torRet = general.EOpenResult.OK And Not val Is Nothing Then
      If general.modGeneral.IsInterface(val, GetType(IXTETO.calc.IObj)) Then
        objRef = val
      Else
        torRet = general.EOpenResult.GeneralFailure
      End If
    End If
    Return torRet
  End Function
  ''' <summary>
  ''' One navigation step. When property pid holds a list, the user picks an element from it. When
  ''' reading it as a list gives GeneralFailure (not a list, or objHost is Nothing), it is read as a
  ''' single object reference instead. A list property whose value is Nothing ends in
  ''' GeneralFailure.
  ''' </summary>
  Public Function ResolveTargetTermStepWithUser_val(ByVal objHost As IXTETO.calc.IObj, _
                                                     ByVal pid As Integer, _
                                                     ByRef objResult As IXTETO.calc.IObj, _
                                                     ByVal bBackAvailable As Boolean, ByRef bBackOut As Boolean) As general.EOpenResult
    Dim torRet As general.EOpenResult
    Dim zobjList As calc.ZObj = Nothing
    torRet = GetSublist_val(objHost, pid, zobjList)
    If torRet = general.EOpenResult.OK Then
      If Not zobjList Is Nothing Then
        objHost = Nothing
        ' bBackAvailable controls whether the dialog offers a back choice.
        Dim dlg As New WGenericDlg_ChooseEiidFromList(m_store, zobjList, "Select a parent for the new element.", bBackAvailable)
        Select Case dlg.GetResult(Me.FindForm)
          Case IXTETO.UI_General.EGenericDlgResult.OK
            ' bBackOut is written only on OK, so callers must reset it before each call.
            bBackOut = dlg.p_bBackOut
            torRet = general.EOpenResult.OK
          Case IXTETO.UI_General.EGenericDlgResult.Cancel
            ' A cancel is kept distinct so the whole resolution stops without being treated as an
            ' error.
            torRet = general.EOpenResult.CancelledByUser
          Case Else
            torRet = general.EOpenResult.GeneralFailure
        End Select
        If torRet = general.EOpenResult.OK Then
          objResult = dlg.p_objSelected
        End If
      Else
        torRet = general.EOpenResult.GeneralFailure
      End If
    ElseIf torRet = general.EOpenResult.GeneralFailure Then
      Dim objref As IXTETO.calc.IObj = Nothing
      torRet = GetObjRef_val(objHost, pid, objref)
      If torRet = general.EOpenResult.OK Then
        objResult = objref
      End If
    End If
    Return torRet
  End Function
  ''' <summary>
  ''' Finds the field that will hold the new row. With a parent back-add field, a CBackBaseTryer run
  ''' through m_dbs.Val finds the host element, and the target is its first CompRefCol field whose
  ''' reference type equals the list's row element type. Otherwise the list term's property path is
  ''' walked, with the user choosing at each list. When the root is missing or the grid is invalid,
  ''' it returns OK and leaves fTarget untouched.
  ''' </summary>
  Public Function ResolveTargetTerm_val(ByVal babBase As UI_calc.CBackAddBase, _
                                        ByRef fTarget As Element.CField) As general.EOpenResult
    Dim torRet As general.EOpenResult
    torRet = general.EOpenResult.OK
    If Not p_eiidRoot Is Nothing And p_bIsVallid() Then
      If Not babBase.m_bafParent Is Nothing Then
        Dim Dt As IXTETO.calc.CDataType
        Dim sError As String = ""
        ' The list term's return type is computed as if evaluated on the root's object type; its
        ' element type id is what the reference column must match.
        Dt = babBase.m_tList.GetReturnType(New IXTETO.calc.CDataType(calc.EDataType.Obj, p_eiidRoot.p_ObjDef.p_id), sError)
        If Not Dt Is Nothing Then
          If sError = "" Then
            Dim lRowElementIdType As Long
            lRowElementIdType = Dt.p_uidElementType
            Dim tryer As CBackBaseTryer
            tryer = New CBackBaseTryer(p_eiidRoot, babBase)
            torRet = m_dbs.Val(tryer)
            If torRet = general.EOpenResult.OK And Not tryer.m_objResult Is Nothing Then
              If IXTETO.general.modGeneral.IsType(tryer.m_objResult, GetType(IXTETO.Element.CEIID)) Then
                Dim Eiid As IXTETO.Element.CEIID = tryer.m_objResult
                Dim fd As IXTETO.Element.CFieldDef
                ' The first matching field wins; when none matches, fTarget is left unchanged and
                ' the result stays OK.
                For Each fd In Eiid.p_et.p_zFieldDefs
                  If fd.m_edt = calc.EDataType.CompRefCol Then
                    If fd.p_uidRefType = lRowElementIdType Then
                      fTarget = Eiid.p_e.p_field(fd.p_id)
                      Exit For
                    End If
                  End If
                Next
              End If
            End If
          End If
        End If
      Else
        Dim objListCoord As calc.IObj = Nothing
        Dim pid As Integer
        Dim zPids As New Microsoft.VisualBasic.Collection
        pid = 0
        ' zPids holds the property path from objListCoord: all ids but the last are navigation
        ' steps, and the last names the field.
        torRet = ResolveTargetTermToField_val(babBase.m_tList, objListCoord, zPids)
        If torRet = general.EOpenResult.OK And zPids.Count > 0 And Not objListCoord Is Nothing Then
          ' zPids is a 1-based Collection; the array has Count+1 slots, so indices 1 to Count-1
          ' can hold the object seen before each step.
          Dim objHistory(zPids.Count) As calc.IObj
          Dim BO As Boolean = False
          Dim j As Integer = 1
          ' Example with zPids = (p1, p2, p3): j=1 steps through p1, j=2 steps through p2 with
          ' back allowed, and the loop ends at j=3 with pid = p3. If the user backs out at j=2, j
          ' returns to 1 and objListCoord is restored from objHistory(1), so step 1 is shown
          ' again.
          While (torRet = general.EOpenResult.OK And j < zPids.Count)
            BO = False
            objHistory(j) = objListCoord
            torRet = ResolveTargetTermStepWithUser_val(objListCoord, zPids(j), objListCoord, (j > 1), BO)
            If BO And j > 1 Then
              j -= 1
              objListCoord = objHistory(j)
            Else
              j += 1
            End If
          End While
          pid = zPids(zPids.Count)
        End If
        ' With an empty path, pid stays 0 and GetFieldFromObj returns Nothing, which becomes
        ' GeneralFailure.
        If torRet = general.EOpenResult.OK Then
          fTarget = GetFieldFromObj(objListCoord, pid)
          If fTarget Is Nothing Then
            torRet = general.EOpenResult.GeneralFailure
          End If
        End If
      End If
    End If

    Return torRet
  End Function

#End Region

#Region "Expression List Element Grid"
  ''' <summary>
  ''' Created by nullinit in both constructors and registered as the grid's row source.
  ''' </summary>
  Private m_ExpressionList As CListSupplier_Term
  ''' <summary>
  ''' Current list definition as held by the list supplier; Nothing when the supplier or its
  ''' definition is missing.
  ''' </summary>
  Public ReadOnly Property m_eld() As CListDef_Term
    Get
      If Not m_ExpressionList Is Nothing Then
        Return (m_ExpressionList.p_eld)
      End If
    End Get
  End Property
  ''' <summary>
  ''' The list supplier is depopulated after the base grid has released its rows.
  ''' </summary>
  Public Overrides Sub Depopulate()
    MyBase.Depopulate()
    If Not m_ExpressionList Is Nothing Then
      m_ExpressionList.Depopulate()
    End If
  End Sub
  Public ReadOnly Property p_termList() As calc.CTerm
    Get
      If Not m_eld Is Nothing Then
        Return m_eld.p_termList
      End If
    End Get
  End Property
  Public ReadOnly Property p_eld() As CListDef_Term
    Get
      Return m_eld
    End Get
  End Property
  ''' <summary>
  ''' Sorting needs both a list supplier and a row type.
  ''' </summary>
  Public Overrides ReadOnly Property p_bReadyToSort() As Boolean
    Get
      Return Not m_ExpressionList Is Nothing And Not MyBase.p_etSetAsRow Is Nothing
    End Get
  End Property
#End Region
  ''' <summary>
  ''' Invalid without a term supplier or when the supplier is invalid; otherwise the base grid
  ''' decides.
  ''' </summary>
  Public Overrides Function p_bIsVallid() As Boolean
    If Not m_TermSupplier Is Nothing Then
      If Not m_TermSupplier.p_bIsVallid Then Return False
    Else
      Return False
    End If
    Return MyBase.p_bIsVallid
  End Function
  ''' <summary>
  ''' Plain element adding is disabled; new rows come only through the back-adder path in
  ''' Event_AddRowClicked.
  ''' </summary>
  Protected Overrides ReadOnly Property p_bCanAddElement() As Boolean
    Get
      Return False
    End Get
  End Property

  Friend ReadOnly Property p_ExpressionList() As CListSupplier_Term
    Get
      Return m_ExpressionList
    End Get
  End Property
  ''' <summary>
  ''' Steps in order: invalid grid gives Invallid; a changed supplier term reloads the list
  ''' definition; a changed row type forces a reload. Only when nothing changed is the base design
  ''' update run. Whenever the result is OK, the add button text is refreshed, and the display is
  ''' redrawn if button enabling changed.
  ''' </summary>
  Friend Overrides Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As UI_Page.EChanged) As IXTETO.general.ETryOpenResult
    Dim torRet As general.ETryOpenResult
    torRet = general.ETryOpenResult.OK
    If Not p_bIsVallid() Then
      torRet = general.ETryOpenResult.Invallid
      Changed = UI_Page.EChanged.Yes
    End If
    ' Compares the supplier's current term with the one the list was built from; a difference
    ' rebuilds the definition from the supplier's context, term and back-adder flag.
    If Not m_TermSupplier Is Nothing AndAlso Not IXTETO.calc.modCalc.CompareTerms(m_TermSupplier.p_term, p_termList) Then
      ReloadWithNewExpListDef((New CListDef_Term(m_TermSupplier.p_iobjContext, m_TermSupplier.p_term, m_TermSupplier.p_bBackAdder)), _
                              EReset.IfDifferent)
      Changed = UI_Page.EChanged.Yes
    End If
    If torRet = general.ETryOpenResult.OK And Changed = UI_Page.EChanged.No Then
      If Not m_eld Is Nothing Then
        ' Reference comparison: a different element type object counts as a change even if
        ' equivalent.
        If Not m_eld.GetListObjTypeWithCheck(m_env) Is m_etSetAsRowType Then
          ForceReloadOfExistingEld()
          Changed = UI_Page.EChanged.Yes
        End If
      End If
    End If
    If torRet = general.ETryOpenResult.OK And Changed = UI_Page.EChanged.No Then
      torRet = MyBase.UpdateDesign_try(ua, Changed)
    End If
    If torRet = general.ETryOpenResult.OK Then
      EnsureAddNewBtnText()
      If ReviewButtonEnabling() Then
        RefactorDisplay()
      End If
    End If
    Return torRet
  End Function

  Friend ReadOnly Property p_etRoot() As IXTETO.calc.IObjDef
    Get
      If Not m_eld Is Nothing Then
        Return (m_eld.p_odRoot)
      End If
    End Get
  End Property


#Region "IeldTerm, ITermSuplier"
  ''' <summary>
  ''' Allways reloads unconditionally; IfDifferent reloads only when CListDef_Term.IsDifferent
  ''' reports a change.
  ''' </summary>
  Enum EReset
    Allways
    IfDifferent
  End Enum
  ''' <summary>
  ''' Reapplies the same definition with Allways, so rows and row type are rebuilt even though the
  ''' definition is unchanged.
  ''' </summary>
  Friend Sub ForceReloadOfExistingEld()
    ReloadWithNewExpListDef(m_eld, EReset.Allways)
  End Sub
  ''' <summary>
  ''' Besides applying the definition, installs a fresh default view for the new context element
  ''' type whenever that type changes.
  ''' </summary>
  Friend Sub ReloadWithNewExpListDef(ByVal eld As CListDef_Term, Optional ByVal Reset As EReset = EReset.IfDifferent)
    Dim doIt As Boolean = True
    If Not m_eld Is Nothing And Reset = EReset.IfDifferent Then
      doIt = m_eld.IsDifferent(eld)
    End If
    If doIt Then
      ClearRows()
      ' Captured before SetEld, because SetEld sets the row type that p_etContexxt may depend on.
      Dim etOldContext As IXTETO.Element.CElementType = p_etContexxt
      SetEld(eld, Reset)
      If Not etOldContext Is p_etContexxt Then
        Dim ev As New CView_Grid_Element(m_store, p_etContexxt)
        ev.InitializeAsDefault(New GenericUI.CObjDefIdSupplier_Env(m_env))
        SetView(ev, EView_Components.TypeSpecific)
      End If
    End If
  End Sub
  ''' <summary>
  ''' Must run before SetTermSuplier, since SetEld calls into m_ExpressionList.
  ''' </summary>
  Private Sub nullinit(ByVal env As calc.IEnv, ByVal store As IXTETO.Store.CStore)
    m_ExpressionList = New CListSupplier_Term(env, store)
    SetEiidListMaker(m_ExpressionList)
  End Sub
  ''' <summary>
  ''' The base grid's row type comes from the supplier's term return type; the supplier is then
  ''' applied, which builds the list definition.
  ''' </summary>
  Sub New(ByVal store As IXTETO.Store.CStore, ByVal ts As ITermSuplier, ByVal env As calc.IEnv, ByVal objPageContext As calc.IObj, _
           ByVal StandardCmdManagerDisplayPolicy As UI_General.EStandardCmdManagerDisplayPolicy, _
           ByVal DisplayStyle As UI_General.EDisplayStyle, ByVal weight As UI_General.EWeight)
    MyBase.New(store, UI_Table.modUITable.GetReturnTypeFromTermSuplier(ts, env), env, objPageContext, StandardCmdManagerDisplayPolicy, DisplayStyle, weight)
    nullinit(env, store)
    SetTermSuplier(ts)
  End Sub
  Private Sub ClearEld()
    If Not m_ExpressionList Is Nothing Then
      m_ExpressionList.SetEld(Nothing)
    End If
  End Sub
  Public Sub ReloadWithNewTermSupplier(ByVal TermSuplier As ITermSuplier)
    SetTermSuplier(TermSuplier)
  End Sub
  Private m_TermSupplier As ITermSuplier
  ''' <summary>
  ''' Builds a new definition from the supplier (Nothing when the supplier is Nothing) and applies
  ''' it only if it differs from the current one. The supplier is stored first so validity checks
  ''' made while reloading see it. A Nothing supplier gives a Nothing definition, which clears the
  ''' list.
  ''' </summary>
  Public Sub SetTermSuplier(ByVal TermSuplieer As ITermSuplier)
    Dim eldOld As CListDef_Term
    Dim doIt As Boolean
    If Not TermSuplieer Is Nothing Then
      eldOld = New IXTETO.UI_Table.CListDef_Term(TermSuplieer.p_iobjContext, TermSuplieer.p_term, TermSuplieer.p_bBackAdder)
    End If

    ' set the term suplier
    m_TermSupplier = TermSuplieer
    doIt = True
    If Not m_eld Is Nothing Then
      doIt = m_eld.IsDifferent(eldOld)
    End If
    If doIt Then
      SetEld(eldOld, EReset.IfDifferent)
    End If
  End Sub
  ''' <summary>
  ''' Order matters: the supplier takes the new definition first, so GetEtListWithCheck, reading
  ''' m_eld through it, returns the new row type; then rows are cleared and the add button reset.
  ''' </summary>
  Public Sub SetEld(ByVal eld As CListDef_Term, Optional ByVal Reset As EReset = EReset.IfDifferent)
    Dim doIt As Boolean = True
    If Not m_eld Is Nothing And Reset = EReset.IfDifferent Then
      doIt = m_eld.IsDifferent(eld)
    End If
    If doIt Then
      m_ExpressionList.SetEld(eld)
      ClearRows()
      SetRowType(GetEtListWithCheck)
      ClearAddRowButton()
    End If

  End Sub
  ''' <summary>
  ''' Constructor without a term supplier: no row type and an invalid grid until
  ''' ReloadWithNewTermSupplier or SetTermSuplier is called.
  ''' </summary>
  Sub New(ByVal store As IXTETO.Store.CStore, ByVal env As calc.IEnv, ByVal objPageContext As calc.IObj, _
           ByVal StandardCmdManagerDisplayPolicy As UI_General.EStandardCmdManagerDisplayPolicy, _
           ByVal DisplayStyle As UI_General.EDisplayStyle, ByVal weight As UI_General.EWeight)
    MyBase.New(store, Nothing, env, objPageContext, StandardCmdManagerDisplayPolicy, DisplayStyle, weight)
    nullinit(env, store)
  End Sub
  ''' <summary>
  ''' Row element type from the current definition, validated against the environment; Nothing
  ''' without a definition.
  ''' </summary>
  Friend Function GetEtListWithCheck() As IXTETO.Element.CElementType
    If Not m_eld Is Nothing Then
      Return (m_eld.GetListObjTypeWithCheck(m_env))
    End If
  End Function
#End Region
 
  ''' <summary>
  ''' return the type of the list if it exists:  zero basesed type of List property if its a list
  ''' else its the item type.
  ''' </summary>
  Public ReadOnly Property p_etDesignedRow() As IXTETO.Element.CElementType
    Get
      If Not m_eld Is Nothing Then
        Return m_eld.p_etList(m_env)
      End If
    End Get
  End Property
End Class
''' <summary>
''' Grid column bound to a CViewItem_Column_EV; it is valid only while both the base column and the
''' view item are valid.
''' </summary>
Friend Class CColumn_Element : Inherits IXTETO.Datagrid.CColumn
  Friend Overrides Function p_bIsVallid() As Boolean
    If Not MyBase.p_bIsVallid Then Return False
    If p_ViewItem_EV Is Nothing Then Return False
    Return p_ViewItem_EV.p_bIsVallid
  End Function
  ''' <summary>
  ''' The header shows the view item's marker, not the label, and is empty without a view item.
  ''' </summary>
  Public Overrides ReadOnly Property p_sHeader() As String
    Get
      Return p_sPropertyMarker
    End Get
  End Property
  Public ReadOnly Property p_sPropertyName() As String
    Get
      Return m_sLabel
    End Get
  End Property
  Public ReadOnly Property p_sPropertyMarker() As String
    Get
      If p_ViewItem_EV Is Nothing Then
        Return ""
      End If
      Return p_ViewItem_EV.p_sMarker
    End Get
  End Property
#Region "types"
  ''' <summary>
  ''' Exact type test: a property definition whose type is not exactly CFieldDef yields Nothing.
  ''' </summary>
  Public ReadOnly Property p_fdBound() As IXTETO.Element.CFieldDef
    Get
      If Not p_pdBound Is Nothing Then
        If p_pdBound.GetType Is GetType(IXTETO.Element.CFieldDef) Then
          Return p_pdBound
        Else
          Return Nothing
        End If
      End If
    End Get
  End Property
  Public ReadOnly Property p_pdBound() As calc.IPropDef
    Get
      Return p_ViewItem_EV.p_pdHardBound()
    End Get
  End Property
  ''' <summary>
  ''' Copies the view item's typed format into the formatter when they differ and returns True so
  ''' the caller knows to redraw.
  ''' </summary>
  Friend Function Event_FormatMayHaveChanged() As Boolean
    Dim FChanged As Boolean = False
    If Not p_formatter.p_sTypedFormat = p_ViewItem_EV.p_sTypedFormat Then
      p_formatter.p_sTypedFormat = p_ViewItem_EV.p_sTypedFormat
      FChanged = True
    End If
    Return FChanged
  End Function
  ''' <summary>
  ''' Hard when the view item is bound to a property definition or bound to itself.
  ''' </summary>
  Public ReadOnly Property p_bIsHard() As Boolean
    Get
      Return Not p_ViewItem_EV.p_pdHardBound Is Nothing Or p_ViewItem_EV.p_bIsSelfBound
    End Get
  End Property
#End Region
  Friend m_egParent As WElementGrid
  Friend Overrides Function MakeNewItem() As Datagrid.CItem
    Return New CItem_Element
  End Function

  ''' <summary>
  ''' Reports none when the view item has no data type.
  ''' </summary>
  Friend Overrides ReadOnly Property p_dtItemValue() As calc.EDataType
    Get
      Dim DT As calc.CDataType
      DT = p_ViewItem_EV.p_dtItemValue
      If Not DT Is Nothing Then
        Return DT.m_dt
      End If
      Return calc.EDataType.none
    End Get
  End Property
  Public Sub New(ByVal sKey As String, ByVal coldesc As IXTETO.Datagrid.CColDesc, _
                 ByVal idPermanent As Integer, _
                 ByVal egParent As WElementGrid, ByVal ev As CViewItem_Column_EV)
    MyBase.New(sKey, coldesc, idPermanent)
    m_egParent = egParent
    m_ev = ev
  End Sub
#Region "ViewItems_EV"
  Private m_ev As CViewItem_Column_EV
  Friend ReadOnly Property p_ViewItem_EV() As CViewItem_Column_EV
    Get
      Return m_ev
    End Get
  End Property
#End Region
#Region "caching"
  ''' <summary>
  ''' This cycle id matches us with any change that might mean a different expression list or value list
  ''' (ObjectLists, ForeignKeys, RowCount, and row table columns are values, a single prop is obviously a List)
  ''' </summary>
  ''' <remarks></remarks>
  Private m_idcycleListCache As Integer
  Friend ReadOnly Property p_idcycleListCache() As Integer
    Get
      Return m_idcycleListCache
    End Get
  End Property
  Private m_ListCache As Object
  Friend ReadOnly Property p_ListCache() As Object
    Get
      Return m_ListCache
    End Get
  End Property
  ''' <summary>
  ''' Cycle id and cached list are always stored together; a reader reuses p_ListCache only when its
  ''' cycle id still matches.
  ''' </summary>
  Friend Sub SetListCache(ByVal idcycleListCache As Integer, ByVal ListCache As Object)
    m_idcycleListCache = idcycleListCache
    m_ListCache = ListCache
  End Sub
#End Region
  'does a standard check on the original datatype of the view item
  ' used as a marker to see if a backadd is going to change the type (flag to reread forget and so on)
  Friend m_dtAtCreation As New calc.CDataType(calc.EDataType.none)
  ''' <summary>
  ''' Rebuilds the formatter from the view item and re-records the data type, so later type-change
  ''' checks compare against the current type.
  ''' </summary>
  Friend Sub ResetTypeAndFormat()
    Dim ev As CViewItem_Column_EV = p_ViewItem_EV
    If Not ev Is Nothing Then
      SetFormatter(ev.GetFormatter)
      m_dtAtCreation = ev.p_dtItemValue
    End If
  End Sub

  ''' <summary>
  ''' Text is parsed against the bound field definition, which is Nothing for non-field bindings,
  ''' and the column's formatter.
  ''' </summary>
  Friend Shadows Function GetValueFromText(ByVal store As Store.CStore, _
                               ByVal sText As String, ByRef sError As String) As Object
    Return modUITable.GetValueFromText_Fd(store, sText, Me.p_fdBound, Me.p_formatter, sError)
  End Function

End Class
#Region "ObjDef_RowContext"
''' <summary>
''' Object definition for a grid row's context; p_odGhost and p_etHost return the element type the
''' rows come from.
''' </summary>
Friend Class CObjDef_RowContext : Inherits CObjDef
  Friend Overrides ReadOnly Property p_odGhost() As calc.IObjDef
    Get
      Return m_etSubContext
    End Get
  End Property
  Private m_egParent As WElementGrid
  Private m_etSubContext As IXTETO.Element.CElementType
  ''' <summary>
  ''' Creates the three fixed properties: the grid list, RowAbove (a reference back to this
  ''' definition, kept out of object lists) and the row index.
  ''' </summary>
  Private Sub NullInit(ByVal egParent As WElementGrid)

    m_egParent = egParent
    m_WholeProp_GridList = New CWholeProp_GridList(egParent)
    m_WholeProp_RowAbove = New IXTETO.calc.CPropDef_ObjRef(Element.modElement.k_fid_Grid_RowContext_RowAbove, "RowAbove", Me, EColumnGroup.ListProps, _
                                               "This is the row above this one.", calc.EPropDefFlags.NotInObjectList)
    m_WholeProp_RowIndex = New CPropDef_Index
  End Sub
  ''' <summary>
  ''' Starts with id 0; SetObjDefId must later supply a nonzero id.
  ''' </summary>
  Public Sub New(ByVal egParent As WElementGrid)
    MyBase.New(0, "")
    NullInit(egParent)
  End Sub
  Public ReadOnly Property p_etHost() As IXTETO.Element.CElementType
    Get
      Return (m_etSubContext)
    End Get
  End Property
  Friend m_WholeProp_GridList As CWholeProp_GridList
  ' you cant synch this guy automatically....sheesh!
  Friend Overrides Sub SetObjDefId(ByVal id As Long)
    ' Zero ids are rejected. After the id changes, RowAbove is re-pointed at this definition so
    ' its referenced definition carries the new id.
    general.modGeneral.gAssert(Not id = 0, "")
    MyBase.SetObjDefId(id)
    m_WholeProp_RowAbove.SetRefObjDef(Me)
  End Sub
  ''' <summary>
  ''' Takes its name from the sub-context element type when one is given.
  ''' </summary>
  Public Sub New(ByVal egParent As WElementGrid, ByVal etSubContext As IXTETO.Element.CElementType, ByVal idObjDef As Long, _
                 ByVal sObjDef As String, ByVal objPageContainer As calc.IObj, _
                 ByVal IncColSummaries As EIncColSummaries)
    MyBase.New(idObjDef, "")
    general.modGeneral.gAssert(Not idObjDef = 0, "")
    NullInit(egParent)
    If Not etSubContext Is Nothing Then SetName(etSubContext.p_sName)
    m_etSubContext = etSubContext
  End Sub
  Friend m_WholeProp_RowAbove As calc.CPropDef_ObjRef
  Friend m_WholeProp_RowIndex As CPropDef_Index
  ''' <summary>
  ''' Re-binds the grid list property to the parent grid once the grid's object definition id
  ''' changes.
  ''' </summary>
  Friend Sub Event_GridObjdefIdChanged()
    m_WholeProp_GridList.SetRefObjDef(m_egParent)
  End Sub
  ''' <summary>
  ''' Lookup order: grid list, element type, grid column properties, RowAbove, row index; the first
  ''' match wins, so an earlier source sharing an id shadows a later one. Returns Nothing without a
  ''' sub-context.
  ''' </summary>
  Default Public Overrides ReadOnly Property p_Prop(ByVal id As Integer) As IXTETO.calc.IPropDef
    Get
      Dim pd As IXTETO.calc.IPropDef = Nothing
      If Not m_etSubContext Is Nothing Then
        If pd Is Nothing And id = m_WholeProp_GridList.p_id Then
          pd = m_WholeProp_GridList
        End If
        If pd Is Nothing Then
          pd = m_etSubContext.p_Prop(id)
        End If
        If pd Is Nothing Then
          pd = m_egParent.GetColPropDef(id)
        End If
        If pd Is Nothing And id = m_WholeProp_RowAbove.p_id Then
          pd = m_WholeProp_RowAbove
        End If
        If pd Is Nothing And id = m_WholeProp_RowIndex.p_id Then
          pd = m_WholeProp_RowIndex
        End If
      End If
      Return pd
    End Get
  End Property
  ''' <summary>
  ''' Same order as the id lookup. The name is lowercased first, so matching the three fixed
  ''' properties ignores case; the element type and column lookups receive the lowercased name.
  ''' </summary>
  Default Public Overrides ReadOnly Property p_Prop(ByVal sName As String) As IXTETO.calc.IPropDef
    Get
      Dim pd As IXTETO.calc.IPropDef
      If Not m_etSubContext Is Nothing Then
        sName = sName.ToLower
        If pd Is Nothing And sName = m_WholeProp_GridList.p_sName.ToLower Then
          pd = m_WholeProp_GridList
        End If
        If pd Is Nothing Then
          pd = m_etSubContext.p_Prop(sName)
        End If
        If pd Is Nothing Then
          pd = m_egParent.GetColPropDef(sName)
        End If
        If pd Is Nothing And sName = m_WholeProp_RowAbove.p_sName.ToLower Then
          pd = m_WholeProp_RowAbove
        End If
        If pd Is Nothing And sName = m_WholeProp_RowIndex.p_sName.ToLower Then
          pd = m_WholeProp_RowIndex
        End If
      End If
      Return pd
    End Get
  End Property

  ''' <summary>
  ''' Enumerates element type properties except ParentList, then the property definitions of
  ''' calculated columns, then the three fixed properties; without a sub-context the collection is
  ''' empty.
  ''' </summary>
  Public Overrides ReadOnly Property p_zPropDefs() As Microsoft.VisualBasic.Collection
    Get
      Dim pd As IXTETO.calc.IPropDef
      Dim z As New Microsoft.VisualBasic.Collection
      If Not m_etSubContext Is Nothing Then
        For Each pd In m_etSubContext.p_zPropDefs
          ' ParentList is left out of the enumeration only; p_Prop still finds it by id or name.
          If Not pd.p_id = Element.modElement.k_fid_ElementType_ParentList Then
            z.Add(pd)
          End If
        Next
        Dim cele As CColumn_Element
        For Each cele In m_egParent.p_zColumns
          If cele.p_ViewItem_EV.p_ViewItemType = IXTETO.UI_General.EViewItemType.ev_calc Then
            z.Add(cele.p_ViewItem_EV.p_PropDef)
          End If
        Next
        z.Add(m_WholeProp_GridList)
        z.Add(m_WholeProp_RowAbove)
        z.Add(m_WholeProp_RowIndex)
      End If
      Return z
    End Get
  End Property
End Class
#End Region
End Namespace
