Imports IXTETO
Imports IXTETO.Store
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_Table
Imports Xunit

''' <summary>
''' Calculated columns of the root table of TableGridTests, built as the General Expression
''' Editor builds them.
''' </summary>
Partial Public Class TableGridTests

    <Fact>
    Public Sub CalculatedValuesAreComputedFromTheStoredValuesAfterReconnecting()
        Using AnswerDialogs()
            Connect()
            Dim store As CStore = m_w.g_store
            Dim ddi As New CDataDictionaryImg(store.p_dd, store.m_dbs)
            For Each sExp As String In {"Qty * 2", "ToUpper(Name)"}
                Dim sError As String = ""
                ' Using the row type k_uidRow as context is what lets Qty and Name name the row's
                ' own fields. The result must be a Simple value.
                Dim term As calc.CTerm = UI_calc.modUICalc.gMakeTermFromString(store, sExp, New calc.CDataType(calc.EDataType.Obj, k_uidRow), Parser.ESyntaxType.Mathematical, sError, Nothing, New calc.CDataType(calc.EDataType.Simple), k_uidRow)
                Assert.Equal("", sError)
                ' Column names come from the expression's length: "Qty * 2" gives Calc7 and
                ' "ToUpper(Name)" gives Calc13, so the two never clash.
                ddi.p_ElementTypeDefImg(k_uidRow).AddCalcDefImg("Calc" & sExp.Length, "", term, "", Element.FFieldDefFlags.None, 0)
            Next
            Assert.Equal(general.EOpenResult.OK, store.m_dbs.ChangeDataDesign_val(ddi, Element.CDataBase.EWithValidation.Yes, ""))
            Dim eg As WElementGrid = Reconnect()
            ' After reconnecting, the values are computed from what was stored, e.g. Apple's Qty
            ' of 3 gives 6 and its name gives APPLE.
            Assert.Equal("Apple 3 6 APPLE;Banana 5 10 BANANA;Cherry 7 14 CHERRY;", Rows(eg))
            CloseMain()
        End Using
    End Sub
End Class
