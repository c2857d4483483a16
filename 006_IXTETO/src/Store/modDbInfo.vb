Option Strict Off
Option Explicit On
Namespace Store
Module modDbInfo
#Region "DataBaseInfo Fields"
    ''' <summary>
    ''' Same text as k_sField_DataBaseInfo below; one names an element type, the other a field, so
    ''' changing one string does not change the other.
    ''' </summary>
    Friend Const k_sEt_DataBaseInfo = "DataBaseInfo" 'type which contains single master element.
    'PseudoGid is an unsigned that defines 10 values:
    '   bit0:           Um: 1=> Engineering Process; 0=>homemade formulas (docinfo)
    '   bit1:           Unused 
    '   bit2  to bit4:  Document nature; 
    '   bit5  to bit7:  Document level 
    '   bit8  to bit11: Sheet Type (When created using a template.)
    '   bit12 to bit13: Sheet SubType (When created using a template.)
    '   bit14 to bit15: Unused
    '   
    Friend Const k_sField_DbInfo_PseudoGid = "PseudoGid"
    ''' <summary>
    ''' These strings are field names, not display text; changing a value changes which stored field
    ''' is addressed.
    ''' </summary>
    Friend Const k_sField_DbInfo_NextSessionId = "NextSessionId"

    'Backup an Restore;
    Friend Const k_sField_DbInfo_Backup_Enabled = "Backup_Enabled"
    Friend Const k_sField_DbInfo_Backup_Latest_DateTime = "Backup_Latest_DateTime"
    Friend Const k_sField_DbInfo_Backup_Latest_Id = "Backup_Latest_Id"
    Friend Const k_sField_DbInfo_LatestSessionDate = "LatestSessionDate"

    'Container for alternate top level elements; (currently used for UserManager constainer.
    Friend Const k_sField_DataBaseInfo = "DataBaseInfo"

#End Region ' "DataBaseInfo Fields"


End Module
End Namespace
