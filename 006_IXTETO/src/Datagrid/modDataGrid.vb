' Holds shared grid constants and state. There are three sort-button icon sets and an image list
' holding a filter icon. There are also single module-wide slots for the current drag-select,
' column-resize and row-resize operations. The module constructor loads every icon from
' g_sIconPath once, before the first use of any module member. The two small classes describe a
' column's edit options and formatter, and a row print result.
Namespace Datagrid
Friend Module modDataGrid
#Region "Constants"
    Friend Const k_idPermanent_RowGeader As Int32 = -100

    Friend Const k_iDefaultColWidth As Int32 = 65
    Friend Const k_sComparisonTermFilterMenuItem As String = "Expression..."

#End Region ' Constants
#Region "Variabes"
    ''' <summary>
    ''' These indexes place the blank, down and up icons both when loading and when picking an
    ''' image.
    ''' </summary>
    Friend g_iSortButtonImg_Blank As Int32 = 0
    Friend g_iSortButtonImg_Down As Int32 = 1
    Friend g_iSortButtonImg_Up As Int32 = 2
    ''' <summary>
    ''' Three icon sets; they share the blank icon but each has its own down and up icons.
    ''' </summary>
    Friend g_bmlGrid_0 As New IXTETO.general.CBitmapList(3)
    Friend g_bmlGrid_1 As New IXTETO.general.CBitmapList(3)
    Friend g_bmlGrid_2 As New IXTETO.general.CBitmapList(3)
    ''' <summary>
    ''' Module fields, so every grid shares a single drag-select, column-resize and row-resize
    ''' state.
    ''' </summary>
    Friend g_DragSelect As CDragSelectData
    Friend g_ColResize As CColDragResizeDataObject
    Friend g_RowResize As CRowDragResizeDataObject
#End Region ' Variabes
    Public g_flagDragSelectRows As Int32 = 1
    Public g_flagDragSelecCols As Int32 = 1
    ''' <summary>
    ''' Image.FromFile throws when the filter icon file cannot be read, which makes module
    ''' initialisation fail.
    ''' </summary>
    Sub New()
        g_bmlGrid_0.AddBitmapFromFile(g_iSortButtonImg_Blank, general.modGeneral.g_sIconPath & "/SortBlank.ico")
        g_bmlGrid_0.AddBitmapFromFile(g_iSortButtonImg_Down, general.modGeneral.g_sIconPath & "/SortDown.ico")
        g_bmlGrid_0.AddBitmapFromFile(g_iSortButtonImg_Up, general.modGeneral.g_sIconPath & "/SortUp.ico")

        g_bmlGrid_1.AddBitmapFromFile(g_iSortButtonImg_Blank, general.modGeneral.g_sIconPath & "/SortBlank.ico")
        g_bmlGrid_1.AddBitmapFromFile(g_iSortButtonImg_Down, general.modGeneral.g_sIconPath & "/SortDown2.ico")
        g_bmlGrid_1.AddBitmapFromFile(g_iSortButtonImg_Up, general.modGeneral.g_sIconPath & "/SortUp2.ico")

        g_bmlGrid_2.AddBitmapFromFile(g_iSortButtonImg_Blank, general.modGeneral.g_sIconPath & "/SortBlank.ico")
        g_bmlGrid_2.AddBitmapFromFile(g_iSortButtonImg_Down, general.modGeneral.g_sIconPath & "/SortDown3.ico")
        g_bmlGrid_2.AddBitmapFromFile(g_iSortButtonImg_Up, general.modGeneral.g_sIconPath & "/SortUp3.ico")

        g_imagelist_elementgrid = New ImageList()
        ' Index 0 matches the single image added on the next line.
        g_imgind_elementgrid_filter = 0
        g_imagelist_elementgrid.Images.Add(Image.FromFile(general.modGeneral.g_sIconPath & "/Filter_Active.ico"))
    End Sub

    Friend g_imagelist_elementgrid As ImageList
    Friend g_imgind_elementgrid_filter As Integer

#Region "Constants"

    Friend Const k_iRiderPrintGutter As Int32 = 2

#End Region ' Constants

    Friend g_iNumberOfRowsBuilt As Integer = 0
End Module
''' <summary>
''' A column description: edit options default to OnlyRead, the flags to zero and the sort button to
''' off.
''' </summary>
Friend Class CColDesc

    Public m_eEditOptions As EEditOptions = EEditOptions.OnlyRead
    Friend m_formatter As IXTETO.general.CFormatter
    Friend m_flags As EColDescFlags
    Friend m_bSortButton As Boolean = False
    Friend Sub New(ByVal eEditOptions As EEditOptions, ByVal formatter As IXTETO.general.CFormatter)
        m_eEditOptions = eEditOptions
        m_formatter = formatter
    End Sub

    ''' <summary>
    ''' Chains to the two-argument constructor, then sets the flags.
    ''' </summary>
    Friend Sub New(ByVal EditOptions As EEditOptions, ByVal formatter As IXTETO.general.CFormatter, ByVal flags As EColDescFlags)
        Me.New(EditOptions, formatter)
        m_flags = flags
    End Sub
End Class
Friend Structure CPrintRes
    Friend m_RowPrintRes As ERowPrintRes
    Friend m_PrintComponentInclusion As EPrintComponentInclusion
    Public Sub New(ByVal RowPrintRes As ERowPrintRes, ByVal PrintComponentInclusion As EPrintComponentInclusion)
        ' Me.New() zero-initialises the structure before both fields are assigned.
        Me.New()
        m_RowPrintRes = RowPrintRes
        m_PrintComponentInclusion = PrintComponentInclusion
    End Sub
End Structure
End Namespace
