Imports IXTETO.general

Namespace UI_DataDesign
Partial Friend Class CBluePrint
    Partial Public Class CElementView

#Region "        ========================================================================================================> Create Views as Components per Project"
        ''' <summary>
        ''' Adds each stored view to the store's display management for m_uidEt, stopping at the
        ''' first failure. If the type is gone nothing is applied and OK is returned, unless sError
        ''' was already set.
        ''' </summary>
        Friend Function Apply_AW(ByVal store As IXTETO.Store.CStore, ByRef sError As String) As General.EOpenResult
            Dim eor As EOpenResult = EOpenResult.OK

            Dim et As IXTETO.Element.CElementType = store.p_dd.GetElementType(m_uidEt)

            gAssert(et IsNot Nothing, "") ' we only remember Im's for types that are in the system

            If et IsNot Nothing Then
                For Each vi As CViewImg In m_zViewImgs
                    '--- vitualize the Image
                    Dim vc As Reports.CViewCarrier = vi.MakeViewCarrier(store, et)
                    gAssert(vc IsNot Nothing, "")
                    If vc IsNot Nothing Then
                        ' An unnamed view is the sheet view and goes to the registry instead of
                        ' display management.
                        If vc.m_sName <> "" Then
                            '--- Add to Management object.
                            '    We are adding the default view to the default report (the sheet object in most case)
                            '    All other report views will be added via INI file.
                            eor = store.AddNewViewToDisplayManagement_AW(vc, et, vi.m_Globality, sError)
                            '--- parsing error for which the display management opject has dissed about, so declare a FAIL
                            If eor <> EOpenResult.OK Then Exit For
                        Else
                            'also put the view image in the registry (so it is sit-down ready)
                            '--- Set the report for sheet objects
                            IXTETO.Store.CStore.PutViewToRegistry(store, vc, et, IXTETO.Store.CStore.EViewRegistryType.Sheet_Instance, "")
                        End If
                    End If
                Next '  for each view that is part of this element Type
            End If

            '--- ok
            If eor <> EOpenResult.OK And sError = "" Then
                ' A failure always carries a message and a message always forces GeneralFailure.
                sError = "Disk Error"
            ElseIf eor = EOpenResult.OK And sError <> "" Then
                eor = EOpenResult.GeneralFailure
            End If


            '--- ok
            Return eor
        End Function
#End Region

    End Class
End Class
End Namespace
