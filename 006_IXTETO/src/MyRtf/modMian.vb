Namespace MyRtf  'probably nota way of compartmentalizing but it seems only right


  Module modMian
    Friend Const k_sMenuId_File As String = "File"
    Friend Const k_sMenuId_Edit As String = "Edit"
    Friend Const k_sMenuId_View As String = "View"
    Friend Const k_sMenuId_Selection As String = "Selection"
    Friend Const k_sMenuId_Insert As String = "Insert"
    Friend Const k_sMenuId_Help As String = "Help"
    ''' <summary>
    ''' The id string differs from the constant name. Menus are matched by the string.
    ''' </summary>
    Friend Const k_sMenuId_Sponsor As String = "Significant"
    Friend Const k_sMenuId_Debug As String = "Debug"          'should fall off when BADs and DELs are proved

    ''' <summary>
    ''' These command manager ids share strings with the menu ids but are separate constants.
    ''' Changing one set does not change the other.
    ''' </summary>
    Friend Const k_sCmdMngrId_View As String = "View"
    Friend Const k_sCmdMngrId_Records As String = "Records"
    Friend Const k_sCmdMngrId_Selection As String = "Selection"
    Friend Const k_sCmdMngrId_Insert As String = "Insert"
    Friend Const k_sCmdMngrId_Debug As String = "Debug"          'should fall off when BADs and DELs are proved

    Public Const k_sversionWaspPad As String = "1.0.0" 'when wasnt set to "." separator, used to work. For some reason no longer canonical 
    Public Const k_idproductWaspPad As Integer = 2
    Public Const k_idnewschannelWaspPad As Integer = 1
    ''' <summary>
    ''' Names used for stored settings. Renaming any of them orphans values already saved under the
    ''' old name.
    ''' </summary>
    Public Const k_sRegAppname As String = "Promopad"
    Public Const g_sRegSec_General As String = "General"
    Public Const k_sRegSec_Files As String = "Files"
    Public Const k_sRegSec_Help As String = "Help"
    Public Const k_sRegKey_Help_HelpInMenus As String = "WantedInMenus"
    Public Const k_sRegkey_PreviousConnections As String = "PreviousConnections"
    Public Const k_sRegKey_Print_Margin_Top As String = "Print_Margin_Top"
    Public Const k_sRegKey_Print_Margin_Left As String = "Print_Margin_Left"
    Public Const k_sRegKey_Print_Margin_Bottom As String = "Print_Margin_Bottom"
    Public Const k_sRegKey_Print_Margin_Right As String = "Print_Margin_Right"
    Public Const k_sRegKey_Print_PaperKind As String = "Print_PaperKind"
    Public Const k_sRegKey_Print_PaperSource As String = "Print_PaperSource"
    Public Const k_sRegKey_Print_Landscape As String = "Print_Landscape"


  End Module

  End Namespace
