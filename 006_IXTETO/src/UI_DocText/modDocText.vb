' Sets up rich text editing for the TextPage element type. It registers three command managers:
' RTF1 for paragraph and font formatting, RTF2 for inserts and RTF3 for clear and help. It
' attaches them, with "Edit", to the shared rich text context menu strip. It also defines the type
' and its single Text system field, creates new doc text elements filled with a body string, and
' reads a doc text's stored RTF bytes back. InitContextMenu refers to the managers by the names
' RegisterDocTextCmdManagers gives them, so those names must stay in step.
Imports System.Windows.Forms
Imports RTF
Imports Ai = IXTETO.UI_Commands.ActionItem
Namespace UI_DocText
    Friend Module modDocText
        Friend Const k_sUpdateTag_DocTextDelayedUpdate_Entry As String = "DocTextDelayedUpdate_Entry"
        ''' <summary>
        ''' MakeDocTextTypes registers the type under this uid. It must equal
        ''' CBespokeTypeManager_DocText.p_uid and the value asserted in DocText_MarkNonGarbage.
        ''' </summary>
        Friend Const k_uidDocText As Long = 2200438839020
        ''' <summary>
        ''' This is the name of the type's only field, which holds the RTF content. The garbage
        ''' marker looks up the same literal "Text".
        ''' </summary>
        Friend Const k_sField_DocText_Text As String = "Text"
        Friend Const k_sEt_DocText As String = "TextPage"

        ''' <summary>
        ''' Each manager is built from an image list, its name, a title and the enum type of its
        ''' command ids. Each command then gets a caption, an id from that enum, an image index, a
        ''' type and a group name ("Paragraph", "Font" or ""). A manager is registered only after
        ''' all of its commands have been added.
        ''' </summary>
        Friend Sub RegisterDocTextCmdManagers(ByVal store As Store.CStore, ByVal cmr As UI_Commands.CCmdManager_Repository)


            Dim cmRTF1 As UI_Commands.CCmdManager = New UI_Commands.CCmdManager(UI_General.modUI_General.g_imglistRTF, "RTF1", k_sField_DocText_Text, GetType(UI_General.ECmdsRTF1))
            With cmRTF1
                ' The justification commands and bold, italic and underline use ECmdType.Toggle.
                ' Indent, hang, font and properties use Click.
                .aAddCommand("Left Justify Paragraph", UI_General.ECmdsRTF1.PARA_LEFT_JUSTIFY, UI_General.modUI_General.g_imgPARA_LEFT_JUSTIFY, UI_Commands.ECmdType.Toggle, 0, "Paragraph")
                .aAddCommand("Centre Justify Paragraph", UI_General.ECmdsRTF1.PARA_CENTER, UI_General.modUI_General.g_imgPARA_CENTER, UI_Commands.ECmdType.Toggle, 0, "Paragraph")
                .aAddCommand("Right Justify Paragraph", UI_General.ECmdsRTF1.PARA_RIGHT_JUSTIFY, UI_General.modUI_General.g_imgPARA_RIGHT_JUSTIFY, UI_Commands.ECmdType.Toggle, 0, "Paragraph")

                .AddSeparator("Paragraph")
                .AddSeparator("Paragraph")

                .aAddCommand("Increase Paragraph Indent", UI_General.ECmdsRTF1.PARA_LEFT_INDENT, UI_General.modUI_General.g_imgPARA_LEFT_INDENT, UI_Commands.ECmdType.Click, 0, "Paragraph")
                .aAddCommand("Decrease Paragraph Indent", UI_General.ECmdsRTF1.PARA_LEFT_INDENT_DEC, UI_General.modUI_General.g_imgPARA_LEFT_INDENT_DEC, UI_Commands.ECmdType.Click, 0, "Paragraph")
                .aAddCommand("Increase Paragraph Hang", UI_General.ECmdsRTF1.ID_HANGING_INDENT, UI_General.modUI_General.g_imgPARA_LEFT_HANG, UI_Commands.ECmdType.Click, 0, "Paragraph")
                .aAddCommand("Decrease Paragraph Hang", UI_General.ECmdsRTF1.ID_HANGING_INDENT_DEC, UI_General.modUI_General.g_imgPARA_LEFT_HANG_DEC, UI_Commands.ECmdType.Click, 0, "Paragraph")
                .aAddCommand("Font", UI_General.ECmdsRTF1.CHAR_FONTS, UI_General.modUI_General.g_imgCHAR_FONTS, UI_Commands.ECmdType.Click, 0, "Font")
                .aAddCommand("Bold", UI_General.ECmdsRTF1.CHAR_BOLD_ON, UI_General.modUI_General.g_imgCHAR_BOLD_ON, UI_Commands.ECmdType.Toggle, 0, "Font")
                .aAddCommand("Italic", UI_General.ECmdsRTF1.CHAR_ITALIC_ON, UI_General.modUI_General.g_imgCHAR_ITALIC_ON, UI_Commands.ECmdType.Toggle, 0, "Font")
                .aAddCommand("Underline", UI_General.ECmdsRTF1.CHAR_ULINE_ON, UI_General.modUI_General.g_imgCHAR_ULINE_ON, UI_Commands.ECmdType.Toggle, 0, "Font")

                ' Properties passes -1 as its image and an empty group, unlike the formatting
                ' commands above.
                .aAddCommand("Properties", UI_General.ECmdsRTF1.ContentPropertiesDlg, -1, UI_Commands.ECmdType.Click, 0, "")
                cmr.RegisterCmdManager(cmRTF1, "focus")
            End With

            ' RTF2's title is "Inserts" rather than a field name. It is registered under "focus1",
            ' not "focus".
            Dim cmRTF2 As UI_Commands.CCmdManager = New UI_Commands.CCmdManager(UI_General.modUI_General.g_imglistRTF, "RTF2", "Inserts", GetType(UI_General.ECmdsRTF2))
            With cmRTF2
                .aAddCommand("Insert Picture", UI_General.ECmdsRTF2.EMBED_PICT, UI_General.modUI_General.g_imgEMBED_PICT, UI_Commands.ECmdType.Click, 0, "")
                .AddSeparator("")
                .AddSeparator("Cells")
                .aAddCommand("Insert Hyperlink", UI_General.ECmdsRTF2.INSERT_HLINK, UI_General.modUI_General.g_imgINSERT_HLINK, UI_Commands.ECmdType.Click, 0, "")
                cmr.RegisterCmdManager(cmRTF2, "focus1")
            End With

            ' RTF3 has no image list, so its command passes -1 for the image.
            Dim cmRTF3 As UI_Commands.CCmdManager = New UI_Commands.CCmdManager(Nothing, "RTF3", "Miscellanious Text", GetType(UI_General.ECmdsRTF3))
            With cmRTF3
                .aAddCommand("Clear", UI_General.ECmdsRTF3.Clear, -1, UI_Commands.ECmdType.Click, 0, "")
                ' This help item points at the doc text introduction link and uses the GlobalHelp
                ' enable type.
                .AddHelpMenuItem(store, UI_Help.modHelp.k_linkDescHelpLink_DocText_Intro, 0, "", UI_Commands.EEnableType.GlobalHelp)
                .AddSeparator("")
                cmr.RegisterCmdManager(cmRTF3, "")
            End With
        End Sub

        Friend Sub InitContextMenu(ByVal store As Store.CStore, ByVal cmr As UI_Commands.CCmdManager_Repository)
            With cmr
                ' All four managers go into the same context menu strip, in this order.
                .InitToolStrip(store, "Edit", UI_General.modContextMenus.g_contextmenustripRichText)
                .InitToolStrip(store, "RTF1", UI_General.modContextMenus.g_contextmenustripRichText)
                .InitToolStrip(store, "RTF2", UI_General.modContextMenus.g_contextmenustripRichText)
                .InitToolStrip(store, "RTF3", UI_General.modContextMenus.g_contextmenustripRichText)
            End With
        End Sub

        ''' <summary>
        ''' A new doc text child is created on the parent of fTarget, in the field with fTarget's
        ''' fid. The body is then written into the new element's Text field, and the result of that
        ''' write is returned.
        ''' </summary>
        Friend Function AddDocTextElementToField_AR_Att(ByVal store As Store.CStore, ByVal fTarget As Element.CField, ByVal sBody As String) As general.EOpenResult
            Dim eleNew As Element.CElement
            eleNew = fTarget.p_eParent.CreateNewChildElement_AW(store.p_etDocText, fTarget.m_pd.m_fid, -999)
            Return store.WriteStringToBlobListField_AR_Att(sBody, eleNew.p_field(k_sField_DocText_Text))
        End Function

        Friend Sub MakeDocTextTypes(ByVal store As Store.CStore, ByVal ddi As UI_DataDesign.CDataDictionaryImg)
            With store.m_dbs
                Dim etiDT As UI_DataDesign.CElementTypeImg
                ' The type is added to the dictionary image under k_sEt_DocText and k_uidDocText,
                ' so the bespoke manager's uid and this registration agree.
                etiDT = ddi.AddNewElementType(k_sEt_DocText, k_uidDocText)

                etiDT.AddNullTag("Tag_UseFriendly")
                etiDT.AddNullTag("Tag_System")
                etiDT.AddNullTag("Tag_NonListable")
                etiDT.AddNullTag("Tag_NonAgrRef")
                ' Text is a system field at position 1, with data type CompRefCol. It is tagged
                ' below as not user editable.
                Dim fiDocText As UI_DataDesign.CFieldDefImg = store.AddSystemField(etiDT, 1, k_sField_DocText_Text, calc.EDataType.CompRefCol)
                fiDocText.AddNullTag("Tag_NonUserEditable")
            End With
        End Sub

        ''' <summary>
        ''' eRet starts as OK and is replaced by the store's result when the eiid is set. A Nothing
        ''' or empty eiid calls gStop and returns GeneralFailure without touching bufferRet.
        ''' </summary>
        Friend Function TryGetMyRtfBuffer(ByVal store As Store.CStore, ByVal eiidDocText As Element.CEIID, ByRef bufferRet() As Byte) As general.ETryOpenResult
            Dim eRet As general.ETryOpenResult = general.ETryOpenResult.OK
            If Not Element.bIsNothingOrEmpty(eiidDocText) Then
                eRet = store.GetBufferFromStreamField_Try(eiidDocText, k_sField_DocText_Text, bufferRet)
            Else
                general.gStop()
                eRet = general.ETryOpenResult.GeneralFailure
            End If
            Return eRet
        End Function

    End Module
End Namespace
