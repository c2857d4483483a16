' Supports the data-design screens. It shows the matching help panel for a property error, deletes
' a field or calculation property, and validates and applies changes to a property's marker or
' hint. Every edit follows the same path: a CDataDictionaryImg is built from store.p_dd and
' store.m_dbs, and the element type image is found by the parent's m_uid. The field or calculation
' image is then changed, and ApplyChanges_Att_Vali commits the image back, with the outcome
' reported as an EOpenResult.
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.Calc
Imports TestScript
Imports IXTETO.General
Imports IXTETO.UI_DataDesign
Imports System.ComponentModel

Namespace UI_IntegralDd
Friend Module mod_IntegralDD
    Public Delegate Sub PrepareForFieldSubstitution(ByVal sFieldOldName As String, ByVal sFieldNewName As String)
    ''' <summary>
    ''' Chooses whether DeleteHardProperty_val also sweeps orphaned non-system types after removing
    ''' a CompRefCol field that has a referenced type.
    ''' </summary>
    Public Enum EDeleteCompTargetType
        Yes
        No
    End Enum

''' <summary>
''' These texts double as keys. ShowProprtiesError picks a help panel only when it receives one of
''' them exactly, and any other text falls back to a plain message box.
''' </summary>
Friend Const k_sPropError_SubTable_NoRowType As String = "You have not entered a 'Row Type' name."
Friend Const k_sPropError_Calc_NoTerm As String = "You must enter an expression."
Friend Const k_sPropError_VTable_NoTerm As String = "You must enter an expression to generate the virtual list."
Friend Const k_sPropError_Ref_NoRefType As String = "You must specify the row type that will be referenced by this column."
Friend Const k_sPropError_RTable_NoRefType As String = "You must specify the row type that will be referenced by the table."
Friend Const k_sPropError_Input_NoType As String = "You must specify what kind of data can be entered by the user in the input view item."

''' <summary>
''' Shows the help panel in a fixed-size dialog titled "Property Error." with OK and Cancel buttons.
''' For unmatched text, the result of MyMsgBox is returned directly.
''' </summary>
Friend Function ShowProprtiesError(ByVal sError As String, ByVal store As CStore) As MsgBoxResult
    Dim pnl As Control = Nothing
    Dim dlg As WGenericDlg_WinName

    Select Case sError
        Case k_sPropError_SubTable_NoRowType
            pnl = New WContextHlpPnl_DataDesign_NoRowTypeNameError(store)
        Case k_sPropError_Calc_NoTerm
            pnl = New WContextHlpPnl_DataDesign_Calc_NoTerm(store)
        Case k_sPropError_Input_NoType
            pnl = New WContextHlpPnl_DataDesign_Input_NoType(store)
        Case k_sPropError_Ref_NoRefType
            pnl = New WContextHlpPnl_DataDesign_Ref_NoRefType(store)
        Case k_sPropError_RTable_NoRefType
            pnl = New WContextHlpPnl_DataDesign_RTable_NoRefType(store)
        Case k_sPropError_VTable_NoTerm
            pnl = New WContextHlpPnl_DataDesign_VTable_NoTerm(store)
    End Select

    If Not pnl Is Nothing Then
        dlg = New WGenericDlg_WinName(store, "Error")
        dlg.Text = "Property Error."
        dlg.SetPanel(pnl, UI_General.EAutoPosition.Centre)
        dlg.SetHintVisibility(False)
        dlg.SetDlgSizeAndPosition(500, 400, UI_General.ESizingPolicy.FixedSize, 0, -1)
        dlg.SetButtons(UI_Page.EButtons.OK, UI_Page.EButtons.Cancel, UI_Page.EButtons.Hide)
        dlg.SetButtonEnableState(True, True, False, False)

        ' DiskAccessError and Cancel both map to Cancel. Any other dialog result reaches End
        ' Function and returns the default MsgBoxResult value, numeric zero.
        Select Case dlg.GetResult(Nothing)
            Case UI_General.EGenericDlgResult.DiskAccessError, UI_General.EGenericDlgResult.Cancel
                Return MsgBoxResult.Cancel
            Case UI_General.EGenericDlgResult.OK
                Return MsgBoxResult.Ok
        End Select
    Else
        Return UI_General.modUI_General.MyMsgBox(sError, MsgBoxStyle.OkOnly, "Error whilst creating column.", Nothing)
    End If
End Function

Friend Function DeleteHardProperty_val(ByVal store As CStore, _
                                       ByVal etParent As CElementType, _
                                       ByVal pdTarget As calc.IPropDef, _
                                       ByVal DeleteCompTargetType As EDeleteCompTargetType, _
                                       ByVal WithUserWarning As EWithUserWarning _
                                       ) As general.EOpenResult


    Dim fd As CFieldDef
    Dim eotResult As general.EOpenResult

    eotResult = EOpenResult.OK

    ' Nothing is touched unless the store grants the system update; a refusal code is returned as
    ' it is.
    eotResult = store.RequestSystemUpdate_val()
    If eotResult = EOpenResult.OK Then

        Dim idd As CDataDictionaryImg = New CDataDictionaryImg(store.p_dd, store.m_dbs)


        Dim etImg As UI_DataDesign.CElementTypeImg = idd.p_ElementTypeDefImg(etParent.m_uid)
        If Not etImg Is Nothing Then
            ' These are exact runtime type comparisons. A subclass of either type matches neither
            ' branch, so nothing is removed, yet the image is still committed.
            If pdTarget.GetType() Is GetType(CFieldDef) Then
                Dim sTargetTypeName As String = ""
                fd = CType(pdTarget, CFieldDef)
                ' The referenced type's name is read before the field image is removed. It only
                ' serves as a flag that the orphan sweep should run.
                If fd.p_dt = EDataType.CompRefCol And Not fd.p_etAparantRefType Is Nothing Then sTargetTypeName = fd.p_etAparantRefType.p_sName
                etImg.RemoveFieldDefImg(CType(pdTarget, CFieldDef).p_sName)

                If Not sTargetTypeName = "" And DeleteCompTargetType = mod_IntegralDD.EDeleteCompTargetType.Yes Then
                    idd.RemoveAllNonSysteOrphanTypes()
                End If
            ElseIf pdTarget.GetType() Is GetType(CCalculationPropertyDef) Then
                Dim cpd As CCalculationPropertyDef
                cpd = CType(pdTarget, CCalculationPropertyDef)
                etImg.RemoveFieldDefImg(cpd.m_sName)
            End If
        Else
            ' A missing element type image becomes GeneralFailure and skips the commit.
            eotResult = EOpenResult.GeneralFailure
        End If

        If eotResult = EOpenResult.OK Then eotResult = idd.ApplyChanges_Att_Vali(store, store.p_dd)

    End If

    Return eotResult
End Function

Friend Function IsFieldNameChangeOK(ByVal store As CStore, _
                                   ByVal env As IEnv, _
                                   ByVal etParent As CElementType, _
                                   ByVal pd As IPropDef, _
                                   ByVal sName As String, _
                                   ByVal e As CancelEventArgs) As String

    ' Normalises the proposed name by trimming it and passing it through DeSpaceAndReCaseString
    ' with FirstUpper. sName is ByVal, so the caller's text is unchanged.
    sName = DeSpaceAndReCaseString(sName.Trim, modGeneral.ECaseChange.FirstUpper)

    Dim sError As String = ""


    ' A Nothing pd gets a fixed refusal; otherwise the parent element type decides.
    ' ValidateFieldMarkerChange treats any non-empty text as a rejection.
    If pd Is Nothing Then
        sError = "This can not be renamed."
    Else
        sError = etParent.IsNewFieldNameOK(env, sName, pd)
    End If

    Return sError
End Function

Friend Function ValidateFieldMarkerChange(ByVal store As CStore, _
                                          ByVal env As IEnv, _
                                          ByVal etParent As CElementType, ByVal pd As IPropDef, _
                                          ByVal sMarker As String, _
                                          ByVal e As ComponentModel.CancelEventArgs _
                                          ) As Boolean
    Dim bOk As Boolean = True
    Dim sError As String = ""
    Dim sName As String
    ' A blank marker is rejected without consulting the element type, and this message is what the
    ' user sees.
    If sMarker.Trim = "" Then
        sError = "Field must have a name."
        bOk = False
    End If

    ' The marker is converted to a name first, so IsNewFieldNameOK judges the derived name and not
    ' the marker text.
    sName = modElement.MarkerToName(sMarker)
    If bOk Then sError = IsFieldNameChangeOK(store, env, etParent, pd, sName, e)


    If sError <> "" Then
        ' The user is told here. The caller gets only False, and e is passed on but not changed in
        ' this code.
        UI_General.modUI_General.MyMsgBox(sError, MsgBoxStyle.OkOnly, "Can not change name.", Nothing)
        bOk = False
    End If

    Return bOk
End Function

Friend Function ApplyFieldMarkerChange_val(ByVal store As CStore, _
                                           ByVal env As IEnv, _
                                           ByVal etParent As CElementType, _
                                           ByVal pd As IPropDef, _
                                           ByVal sMarker As String) As general.EOpenResult
    Dim bChangeMade As Boolean
    Dim eotResult As general.EOpenResult = general.EOpenResult.OK

    ' A Nothing pd changes nothing and still reports OK.
    If Not pd Is Nothing Then

        Dim idd As CDataDictionaryImg
        idd = New CDataDictionaryImg(store.p_dd, store.m_dbs)

        Dim etImg As UI_DataDesign.CElementTypeImg = idd.p_ElementTypeDefImg(etParent.m_uid)
        If Not etImg Is Nothing Then
            bChangeMade = False
            ' Looks up the field image through the element type image's default indexer by
            ' pd.p_id. A miss means pd may be a calculation property, which is tried next.
            Dim fdImg As UI_DataDesign.CFieldDefImg = etImg(pd.p_id)
            If Not fdImg Is Nothing Then
                ' It is a field
                If Not fdImg.m_sMarker.Trim = sMarker.Trim Then
                    ' Markers are compared and stored trimmed, so " Code " against "Code" is no
                    ' change and nothing is committed. The old value is read from fdImg.m_sMarker
                    ' but written to fdImg.m_FieldDesc.m_sMarker.
                    fdImg.m_FieldDesc.m_sMarker = sMarker.Trim
                    bChangeMade = True
                End If
            Else
                Dim cpdImg As UI_DataDesign.CCalculationPropdertDef_img = etImg.p_CalcPropDefImg(pd.p_id)
                If Not cpdImg Is Nothing Then
                    ' It is a calcultaion
                    If Not cpdImg.m_sMarker.Trim = sMarker.Trim Then
                        cpdImg.m_sMarker = sMarker.Trim
                        bChangeMade = True
                    End If
                Else
                    ' Neither image matches pd.p_id. gStop is called and no change is recorded.
                    gStop()
                End If
            End If

            ' The commit runs only when something changed, so an unchanged marker causes no
            ' write-back.
            If bChangeMade Then eotResult = idd.ApplyChanges_Att_Vali(store, store.p_dd)

        Else
            gStop()
        End If


    End If
    Return eotResult
End Function

Friend Function ApplyFieldHintChange_val(ByVal store As CStore, _
                                           ByVal env As IEnv, _
                                           ByVal etParent As CElementType, _
                                           ByVal pd As IPropDef, _
                                           ByVal sHint As String) As general.EOpenResult
    Dim bChangeMade As Boolean
    Dim eotResult As general.EOpenResult = general.EOpenResult.OK

    If Not pd Is Nothing Then

        Dim idd As CDataDictionaryImg
        idd = New CDataDictionaryImg(store.p_dd, store.m_dbs)

        Dim etImg As UI_DataDesign.CElementTypeImg = idd.p_ElementTypeDefImg(etParent.m_uid)
        If Not etImg Is Nothing Then
            bChangeMade = False
            Dim fdImg As UI_DataDesign.CFieldDefImg = etImg(pd.p_id)
            If Not fdImg Is Nothing Then
                ' It is a field
                If Not String.Equals(fdImg.p_sHint, sHint, StringComparison.Ordinal) Then
                    ' Hints are compared ordinally and without trimming, so "Total" and "total "
                    ' differ, and the hint is stored exactly as given, spaces included.
                    fdImg.m_FieldDesc.m_sHint = sHint
                    bChangeMade = True
                End If
            Else
                Dim cpdImg As UI_DataDesign.CCalculationPropdertDef_img = etImg.p_CalcPropDefImg(pd.p_id)
                If Not cpdImg Is Nothing Then
                    ' It is a calcultaion
                    If Not String.Equals(cpdImg.m_sHint, sHint, StringComparison.Ordinal) Then
                        cpdImg.m_sHint = sHint
                        bChangeMade = True
                    End If
                Else
                    ' No field or calculation image matches pd.p_id, so gStop is called and
                    ' bChangeMade stays False.
                    gStop()
                End If
            End If

            If bChangeMade Then eotResult = idd.ApplyChanges_Att_Vali(store, store.p_dd)

        Else
            gStop()
        End If


    End If
    Return eotResult
End Function

End Module
End Namespace
