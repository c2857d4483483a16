Imports IXTETO.UI_General
Namespace UI_Help
    ''' <summary>
    ''' Help links of the program and the user's choices about menu helps and first-time hints. The
    ''' help topic ids are not known here, so every link is left without a topic.
    ''' </summary>
    Friend Module modHelp
        ''' <summary>
        ''' Each field is created once, when the module is first used, and the same instance goes to
        ''' every caller, so any change to one shows everywhere it is used. The first argument is
        ''' the link's text; declaration order has no effect on where links appear.
        ''' </summary>
        Friend k_ldht_AddAndEditASpinTable As New CLinkDesc("Add And Edit A Spin Table", "")
        ''' <summary>
        ''' Each k_ldht_ text is a how-to title made of the field name's words spaced out, e.g.
        ''' AddaNewColumnToaTable gives Add a New Column To a Table.
        ''' </summary>
        Friend k_ldht_AddaNewColumnToaTable As New CLinkDesc("Add a New Column To a Table", "")
        Friend k_ldht_AddaNewSubTableToaTable As New CLinkDesc("Add a New Sub Table To a Table", "")
        Friend k_ldht_AddaVirtualTable As New CLinkDesc("Add a Virtual Table", "")
        Friend k_ldht_BackupYourDatabase As New CLinkDesc("Backup Your Database", "")
        Friend k_ldht_ChangeUserAccessRights As New CLinkDesc("Change User Access Rights", "")
        Friend k_ldht_ConnectToAnExistingDatabase As New CLinkDesc("Connect To An Existing Database", "")
        Friend k_ldht_CreateaDatabaseFromaTemplate As New CLinkDesc("Create a Database From a Template", "")
        Friend k_ldht_CreateaNewBlankDatabase As New CLinkDesc("Create a New Blank Database", "")
        Friend k_ldht_CreateaTemplate As New CLinkDesc("Create a Template", "")
        Friend k_ldht_DesignADatabase As New CLinkDesc("Design A Database", "")
        Friend k_ldht_FilteraTable As New CLinkDesc("Filter a Table", "")
        Friend k_ldht_FormatData As New CLinkDesc("Format Data", "")
        Friend k_ldht_GetStarted As New CLinkDesc("Get Started", "")
        Friend k_ldht_InsertFiles As New CLinkDesc("Insert Files", "")
        Friend k_ldht_InsertPicturesAndLinks As New CLinkDesc("Insert Pictures And Links", "")
        Friend k_ldht_LockRowsAndFreezeCalculations As New CLinkDesc("Lock Rows And Freeze Calculations", "")
        Friend k_ldht_ManageUsers As New CLinkDesc("Manage Users", "")
        Friend k_ldht_SearchaTable As New CLinkDesc("Search a Table", "")
        Friend k_ldht_SortaTable As New CLinkDesc("Sort a Table", "")
        Friend k_ldht_SpeedUpTheDatabase As New CLinkDesc("Speed Up The Database", "")
        Friend k_ldht_UndoRedoAnEdit As New CLinkDesc("Undo Redo An Edit", "")
        Friend k_ldht_UseTheServer As New CLinkDesc("Use The Server", "")
        ''' <summary>
        ''' The k_ldwi_ texts each name one thing, such as Column or Row, where the k_ldht_ texts
        ''' above read as tasks.
        ''' </summary>
        Friend k_ldwi_CalculationColumn As New CLinkDesc("Calculation Column", "")
        Friend k_ldwi_Column As New CLinkDesc("Column", "")
        Friend k_ldwi_DataType As New CLinkDesc("Data Type", "")
        Friend k_ldwi_Database As New CLinkDesc("Database", "")
        Friend k_ldwi_Paragraph As New CLinkDesc("Paragraph", "")
        Friend k_ldwi_Row As New CLinkDesc("Row", "")
        Friend k_ldwi_RowTitle As New CLinkDesc("Row Title", "")
        Friend k_ldwi_SubTable As New CLinkDesc("Sub Table", "")
        Friend k_ldwi_Table As New CLinkDesc("Table", "")
        Friend k_ldwi_VirtualTable As New CLinkDesc("Virtual Table", "")
        ''' <summary>
        ''' From here on, the texts are mostly the field names with their leading prefix dropped and
        ''' the words spaced, with the spelling kept as it is; e.g. k_linkdescHelpLink_Views_Itro
        ''' gives Views Itro.
        ''' </summary>
        Friend k_linkDescHelpLink_DocText_Intro As New CLinkDesc("Doc Text Intro", "")
        Friend k_linkDescHelpLink_Enumeration_Intro As New CLinkDesc("Enumeration Intro", "")
        Friend k_linkDescHelpLink_File_Intro As New CLinkDesc("File Intro", "")
        Friend k_linkDescHelpLink_Logon_Intro As New CLinkDesc("Logon Intro", "")
        Friend k_linkdescDualExpEditor_Exp As New CLinkDesc("Dual Exp Editor Exp", "")
        Friend k_linkdescDualExpEditor_List As New CLinkDesc("Dual Exp Editor List", "")
        Friend k_linkdescHelpLink_AgrRef_Intro As New CLinkDesc("Agr Ref Intro", "")
        Friend k_linkdescHelpLink_Backup_Intro As New CLinkDesc("Backup Intro", "")
        Friend k_linkdescHelpLink_Calculation_ViewItem As New CLinkDesc("Calculation View Item", "")
        Friend k_linkdescHelpLink_Connections_Connect As New CLinkDesc("Connections Connect", "")
        Friend k_linkdescHelpLink_Connections_Create As New CLinkDesc("Connections Create", "")
        Friend k_linkdescHelpLink_DataDesing_CalcProp_Intro As New CLinkDesc("Data Desing Calc Prop Intro", "")
        Friend k_linkdescHelpLink_DataDesing_Enumerations_Intro As New CLinkDesc("Data Desing Enumerations Intro", "")
        Friend k_linkdescHelpLink_General_TermEdditing As New CLinkDesc("General Term Edditing", "")
        Friend k_linkdescHelpLink_RefList As New CLinkDesc("Ref List", "")
        Friend k_linkdescHelpLink_SpinTables As New CLinkDesc("Spin Tables", "")
        Friend k_linkdescHelpLink_TableColumn As New CLinkDesc("Table Column", "")
        Friend k_linkdescHelpLink_Table_Intro As New CLinkDesc("Table Intro", "")
        Friend k_linkdescHelpLink_Template_Intro As New CLinkDesc("Template Intro", "")
        Friend k_linkdescHelpLink_UserRights As New CLinkDesc("User Rights", "")
        Friend k_linkdescHelpLink_Views_Itro As New CLinkDesc("Views Itro", "")
        ''' <summary>
        ''' The ListWizard fields keep the words List Wizard in their text, unlike the PropProp
        ''' fields further down.
        ''' </summary>
        Friend k_linkdescListWizard_Base_Expression As New CLinkDesc("List Wizard Base Expression", "")
        Friend k_linkdescListWizard_Base_Preset As New CLinkDesc("List Wizard Base Preset", "")
        Friend k_linkdescListWizard_Base_title As New CLinkDesc("List Wizard Base title", "")
        Friend k_linkdescListWizard_Filter_All As New CLinkDesc("List Wizard Filter All", "")
        Friend k_linkdescListWizard_Filter_Compare As New CLinkDesc("List Wizard Filter Compare", "")
        Friend k_linkdescListWizard_Filter_Expression As New CLinkDesc("List Wizard Filter Expression", "")
        Friend k_linkdescListWizard_Filter_Preset As New CLinkDesc("List Wizard Filter Preset", "")
        Friend k_linkdescListWizard_Filter_title As New CLinkDesc("List Wizard Filter title", "")
        Friend k_linkdescListWizard_RowType_Only As New CLinkDesc("List Wizard Row Type Only", "")
        Friend k_linkdescListWizard_Summary_Count As New CLinkDesc("List Wizard Summary Count", "")
        Friend k_linkdescListWizard_Summary_Function As New CLinkDesc("List Wizard Summary Function", "")
        Friend k_linkdescListWizard_Summary_None As New CLinkDesc("List Wizard Summary None", "")
        Friend k_linkdescListWizard_Summary_Title As New CLinkDesc("List Wizard Summary Title", "")
        Friend k_linkdescMainButtons_ContextTag As New CLinkDesc("Main Buttons Context Tag", "")
        Friend k_linkdescMainButtons_Root As New CLinkDesc("Main Buttons Root", "")
        ''' <summary>
        ''' The PropProp texts keep only what follows k_linkdescPropProp_, e.g. Type_SubTable gives
        ''' Type Sub Table.
        ''' </summary>
        Friend k_linkdescPropProp_InputTypes As New CLinkDesc("Input Types", "")
        Friend k_linkdescPropProp_ManagedGrid As New CLinkDesc("Managed Grid", "")
        Friend k_linkdescPropProp_ManagedGrid_Cell As New CLinkDesc("Managed Grid Cell", "")
        Friend k_linkdescPropProp_RefRowTypeSelector As New CLinkDesc("Ref Row Type Selector", "")
        Friend k_linkdescPropProp_Type_CalcGrid As New CLinkDesc("Type Calc Grid", "")
        Friend k_linkdescPropProp_Type_File As New CLinkDesc("Type File", "")
        Friend k_linkdescPropProp_Type_Input As New CLinkDesc("Type Input", "")
        Friend k_linkdescPropProp_Type_Reference As New CLinkDesc("Type Reference", "")
        Friend k_linkdescPropProp_Type_RichText As New CLinkDesc("Type Rich Text", "")
        Friend k_linkdescPropProp_Type_SoftCalc As New CLinkDesc("Type Soft Calc", "")
        Friend k_linkdescPropProp_Type_SpinTable As New CLinkDesc("Type Spin Table", "")
        Friend k_linkdescPropProp_Type_SubTable As New CLinkDesc("Type Sub Table", "")
        Friend k_linkdescPropProp_Type_Title As New CLinkDesc("Type Title", "")
        Friend k_linkdescPropProp_Type_VirutalTable As New CLinkDesc("Type Virutal Table", "")
        Friend k_linkdescSpinTableButtons As New CLinkDesc("Spin Table Buttons", "")
        Friend k_linkdescTableButtons As New CLinkDesc("Table Buttons", "")
        Friend k_linkdescViewButtons As New CLinkDesc("View Buttons", "")
        Friend k_linkdescViewItemButtons As New CLinkDesc("View Item Buttons", "")
        ''' <summary>
        ''' Of the k_linkdesc_ fields, the propprop and proprop ones drop that word from their text
        ''' while the others keep their group words, e.g. ElementGridBtns_View gives Element Grid
        ''' Btns View.
        ''' </summary>
        Friend k_linkdesc_ElementGridBtns_Storage As New CLinkDesc("Element Grid Btns Storage", "")
        Friend k_linkdesc_ElementGridBtns_View As New CLinkDesc("Element Grid Btns View", "")
        Friend k_linkdesc_Ref_Format_DropDown As New CLinkDesc("Ref Format Drop Down", "")
        Friend k_linkdesc_Ref_Format_Generic As New CLinkDesc("Ref Format Generic", "")
        Friend k_linkdesc_ViewDlg_Autorecalc As New CLinkDesc("View Dlg Autorecalc", "")
        Friend k_linkdesc_ViewDlg_Global As New CLinkDesc("View Dlg Global", "")
        ''' <summary>
        ''' Fields spelled propprop and proprop are distinct names; a caller must use each exactly
        ''' as declared.
        ''' </summary>
        Friend k_linkdesc_propprop_BackAdder As New CLinkDesc("Back Adder", "")
        Friend k_linkdesc_propprop_Freezablility As New CLinkDesc("Freezablility", "")
        Friend k_linkdesc_propprop_RefListType As New CLinkDesc("Ref List Type", "")
        Friend k_linkdesc_propprop_RefTblPopTerm As New CLinkDesc("Ref Tbl Pop Term", "")
        Friend k_linkdesc_propprop_SortedBy As New CLinkDesc("Sorted By", "")
        Friend k_linkdesc_propprop_TableTypes As New CLinkDesc("Table Types", "")
        Friend k_linkdesc_propprop_Visibility As New CLinkDesc("Visibility", "")
        Friend k_linkdesc_propprop_man_Ref As New CLinkDesc("man Ref", "")
        Friend k_linkdesc_propprop_man_Sparse As New CLinkDesc("man Sparse", "")
        Friend k_linkdesc_propprop_man_Table As New CLinkDesc("man Table", "")
        Friend k_linkdesc_proprop_RowType As New CLinkDesc("Row Type", "")
        Friend k_linkdesc_proprop_RowType_Commitable As New CLinkDesc("Row Type Commitable", "")
        Friend k_linkdesc_proprop_RowType_RestrictedEdit As New CLinkDesc("Row Type Restricted Edit", "")

        ''' <summary>
        ''' Hint choices go in a section of their own, while the menu-helps flag sits in the shared
        ''' options section, so clearing the hints leaves that flag alone.
        ''' </summary>
        Private Const k_sRegSecHints As String = "Hints"
        Private Const k_sRegKeyMenuHelps As String = "MenuHelps"

        Friend Function AreMenuHelpsWantedByUser() As Boolean
            ' A missing value counts as wanted; any stored value other than the exact text True
            ' counts as not wanted.
            Return GetSetting(GenericUI.[Global].g_sAppName, GenericUI.[Global].g_sRegSecOptions, k_sRegKeyMenuHelps, "True") = "True"
        End Function

        ''' <summary>
        ''' Saved under g_sAppName in the options section, the same place AreMenuHelpsWantedByUser
        ''' reads.
        ''' </summary>
        Friend Sub MenuHelpsWantedByUser(ByVal bWanted As Boolean)
            ' Boolean.ToString writes True or False, the text that the reader compares with.
            SaveSetting(GenericUI.[Global].g_sAppName, GenericUI.[Global].g_sRegSecOptions, k_sRegKeyMenuHelps, bWanted.ToString)
        End Sub

        ''' <summary>
        ''' Any hint id not yet saved counts as wanted; WHelp passes its help file name as the id.
        ''' </summary>
        Friend Function IsHintDialogWantedByUser(ByVal sHintId As String) As Boolean
            Return GetSetting(GenericUI.[Global].g_sAppName, k_sRegSecHints, sHintId, "True") = "True"
        End Function

        Friend Sub HintIsUnwantedMyUser(ByVal sHintId As String)
            ' Stores False under the id. Nothing in this module sets a hint back to wanted except
            ' MakeAllHintsWanted, which deletes them all.
            SaveSetting(GenericUI.[Global].g_sAppName, k_sRegSecHints, sHintId, "False")
        End Sub

        ''' <summary>
        ''' Shows the hint named by sHintId, its words spaced out. With WithDontShow the user may
        ''' turn the hint off, and a hint turned off is not shown.
        ''' </summary>
        Friend Sub ShowHintDialog(ByVal store As Store.CStore, ByVal sHintId As String, ByVal owner As IWin32Window, ByVal WithDontShow As EWithDontShow)
            ' A space goes between each lowercase letter and the capital after it: AddNewColumn
            ' becomes Add New Column, while IDCard stays as it is, since no lowercase letter comes
            ' before a capital.
            Dim sHint As String = System.Text.RegularExpressions.Regex.Replace(sHintId, "(?<=[a-z])(?=[A-Z])", " ")
            If WithDontShow = EWithDontShow.Yes Then
                ' A hint that was turned off returns before any dialog, so the user is not asked
                ' again.
                If Not IsHintDialogWantedByUser(sHintId) Then Return
                ' Answering No saves the hint as unwanted; Yes leaves the saved setting untouched.
                If MessageBox.Show(owner, sHint & vbNewLine & vbNewLine & "Show this hint again?", "Hint", MessageBoxButtons.YesNo) = DialogResult.No Then
                    HintIsUnwantedMyUser(sHintId)
                End If
            Else
                ' Without the don't-show option the hint always shows, and the saved choice is
                ' neither read nor written.
                MessageBox.Show(owner, sHint, "Hint")
            End If
        End Sub

        ''' <summary>
        ''' Every hint the user turned off shows again.
        ''' </summary>
        Friend Sub MakeAllHintsWanted()
            ' GetAllSettings gives Nothing when the Hints section does not exist, so DeleteSetting
            ' runs only on a section that is there.
            If GetAllSettings(GenericUI.[Global].g_sAppName, k_sRegSecHints) IsNot Nothing Then
                ' Deleting the whole section turns every hint back on at once, including WHelp
                ' pages hidden by their check box.
                DeleteSetting(GenericUI.[Global].g_sAppName, k_sRegSecHints)
            End If
        End Sub

        ''' <summary>
        ''' The button sits at the right of the docked control's container, beside the control.
        ''' </summary>
        Friend Sub InsertHlpBtnNextToDock(ByVal store As Store.CStore, ByVal control As Control, ByVal ld As CLinkDesc)
            ' Added last, the button is docked before the container's earlier docked controls, so
            ' it takes the right edge and they share what remains.
            Dim btn As New CHelpBtn(store, ld)
            ' Docked right, the button spans the full height of the container's right edge.
            btn.Dock = DockStyle.Right
            ' The control must already have a parent; with none, Parent is Nothing and the call
            ' fails.
            control.Parent.Controls.Add(btn)
        End Sub

        ''' <summary>
        ''' The button sits just after the right-hand end of the control.
        ''' </summary>
        Friend Sub InsertHlpBtnAtEndOf(ByVal store As Store.CStore, ByVal control As Control, ByVal ld As CLinkDesc)
            ' Placed 2 pixels to the right of the control and centred on the control's height at
            ' this moment; the button does not follow if the control later moves or resizes.
            control.Parent.Controls.Add(New CHelpBtn(store, ld, control, 2))
        End Sub
    End Module
End Namespace
