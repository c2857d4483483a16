' Event-argument classes that the grid raises carry row content heights, edit and link requests,
' drag-resize steps, external scroll ticks, item hits and tool-tip requests; CSortLevel is a sort
' record that can be written to and read back from a binary stream. The two drag-resize data
' objects record where a drag began and the original size. They turn each Start, Move and Finish
' step into a resize event on their parent, so a drag reaches the parent as Start, any number of
' Moves, then Finish. The header row treats its rider control as a CBtn, and clicking that button
' asks the owning grid to close the rider at the row's index.
Option Explicit On
Option Strict On


Imports IXTETO.general.modGeneral
Imports IXTETO.UI_Page.modUI_Page
Imports IXTETO.UI_General.modUI_General
Imports IXTETO.general


Namespace Datagrid
#Region "EventArgs"
Class CEventArgs_Selectable
    Inherits EventArgs

    Sub New()
    End Sub

End Class

Class CDataGrid_Sng

End Class



''' <summary>
''' Carries both the row object and its index, together with the new height of its contents.
''' </summary>
Friend Class CEventArgs_RowContentsHeightChanged
    Inherits EventArgs

    Friend m_row As CRow
    Friend m_irow As Integer
    Friend m_iContentsHeight As Integer


End Class
Friend Class CEventArgs_EditRequested
    Friend m_iRow As Integer
    Friend m_sKey As String

    ''' <summary>
    ''' The constructor never sets this, so it stays Nothing until a receiver of the request stores
    ''' an edit control here.
    ''' </summary>
    Friend m_MyEditControl As IXTETO.UI_General.IEditable

    Sub New(ByVal iRow As Integer, ByVal sKey As String)
        m_iRow = iRow
        m_sKey = sKey

    End Sub
End Class
Partial Friend Class CEventArgs_LinkRequested
    Inherits EventArgs

    Friend m_sLink As String
    Friend m_row As CRow
    ''' <summary>
    ''' The column goes into m_col alongside the link text and row.
    ''' </summary>
    Sub New(ByVal sLink As String, ByVal col As CColumn, ByVal row As CRow)
        m_sLink = sLink
        m_row = row
        m_col = col
    End Sub
End Class
Friend Class CEventArgs_ColumnWidthResize
    Inherits EventArgs
    ''' <summary>
    ''' The defaults are always overwritten, because the only constructor assigns all three fields.
    ''' </summary>
    Friend m_iAtX As Integer = 0
    Friend m_iCol As Integer = -1
    Friend m_ColumnWidthResizePhase As EDragResizePhase = EDragResizePhase.Start

    Sub New(ByVal ColumnWidthResizePhase As EDragResizePhase, ByVal iCol As Integer, ByVal iAtX As Integer)
        m_iCol = iCol
        m_iAtX = iAtX
        m_ColumnWidthResizePhase = ColumnWidthResizePhase
    End Sub

End Class

Friend Class CEventArgs_RowHeightResize
    Inherits EventArgs
    Friend m_iAtY As Integer = 0
    Friend m_iRow As Integer = -1
    Friend m_DragResizePhase As EDragResizePhase = EDragResizePhase.Start

    Sub New(ByVal DragResizePhase As EDragResizePhase, ByVal iRow As Integer, ByVal iAtY As Integer)
        m_iRow = iRow
        m_iAtY = iAtY
        m_DragResizePhase = DragResizePhase
    End Sub

End Class

Friend Class CEventArgs_ExternalScrollTick
    Inherits EventArgs
    Friend m_iX As Integer = 0
    Friend m_iY As Integer = 0
    Sub New(ByVal iX As Integer, ByVal iY As Integer)
        m_iX = iX
        m_iY = iY
    End Sub
End Class
#End Region 'EventArgs
#Region "Sorting"
''' <summary>
''' One level of a multi-level sort, naming its column by a permanent id string rather than by a
''' position index.
''' </summary>
Friend Class CSortLevel
    Public m_spermanentidCol As String
    Public m_SortDirection As ESortDirection
    Sub New(ByVal spermanentidCol As String, ByVal SortDirection As ESortDirection)
        m_spermanentidCol = spermanentidCol
        m_SortDirection = SortDirection
    End Sub
    ''' <summary>
    ''' Both fields are immutable values, so the copy shares no mutable state with this level.
    ''' </summary>
    Function MakeCopy() As CSortLevel
        Return New CSortLevel(m_spermanentidCol, m_SortDirection)
    End Function

    ''' <summary>
    ''' Reads a string and then an Int32, the same order in which WriteToBw writes them; the two
    ''' methods must change together or saved sort levels will misread.
    ''' </summary>
    Sub New(ByVal br As System.IO.BinaryReader)
        m_spermanentidCol = br.ReadString
        m_SortDirection = CType(br.ReadInt32, ESortDirection)
    End Sub
    Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
        bw.Write(m_spermanentidCol)
        bw.Write(CInt(m_SortDirection))
    End Sub
End Class
#End Region 'Sorting

''' <summary>
''' Identifies the hit cell by column and row (-1 when not set) and whether the hit landed on a
''' row-height resize handle.
''' </summary>
Public Class CEventArgs_Item
    Friend m_iCol As Integer = -1
    Friend m_iRow As Integer = -1
    Friend m_bHeightRessizeHandle As Boolean = False

    Sub New(ByVal iCol As Integer, ByVal iRow As Integer, ByVal bHeightRessizeHandle As Boolean)
        m_iCol = iCol
        m_iRow = iRow
        m_bHeightRessizeHandle = bHeightRessizeHandle
    End Sub
End Class

Friend Class CRow_Header
    Inherits CRow
    Private WithEvents c_btnCloser As CBtn


    Sub New(ByVal iRowHeight As Integer, ByVal gridParent As WGrid)
        MyBase.New(iRowHeight, gridParent)

    End Sub
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Runs the base first, then unregisters the button's macro name and sets the WithEvents field
    ''' to Nothing, which detaches its Click handler.
    ''' </summary>
    Friend Overrides Sub Event_RiderCleared()
        MyBase.Event_RiderCleared()

        c_btnCloser.ClearWinName()
        c_btnCloser = Nothing
    End Sub
    ''' <summary>
    ''' CType throws InvalidCastException if the rider is not a CBtn.
    ''' </summary>
    Friend Overrides Sub Event_RiderSet()
        MyBase.Event_RiderSet()
        c_btnCloser = CType(p_controlRider, CBtn)
        c_btnCloser.p_bTalesFocus = True
    End Sub

    ''' <summary>
    ''' Passes this row's own index, so the grid knows which rider to close.
    ''' </summary>
    Private Sub c_btnCloser_Evant_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnCloser.Evant_Clicked
        p_DataGridParent.Event_RiderClosureRequest(MyBase.m_index)
    End Sub

End Class

Friend Class CEventArgs_ToolTipRequest
    Inherits EventArgs
    ''' <summary>
    ''' Starts as Nothing; whoever handles the request is expected to fill it in.
    ''' </summary>
    Friend m_ToolTip As CToolTipDesc = Nothing
    Friend m_iCol As Integer = -1
    Friend m_iRow As Integer = -1

    Sub New(ByVal iCol As Integer, ByVal iRow As Integer)
        m_iCol = iCol
        m_iRow = iRow
    End Sub

End Class


Partial Friend Class CColDragResizeDataObject
    'Carries the information thats needed to do the drag resizing 
    Friend m_bCaptured As Boolean = False
    Public m_xDown As Integer
    Public m_iOriginalWidth As Integer ' When resizing a column by dragging, this holds
    'what width the column was originally.

    Sub Start()
        ' The column index comes from m_col.m_ind, and the start position is the recorded m_xDown.
        m_mpParent.OnColumnWidthResize(New CEventArgs_ColumnWidthResize(EDragResizePhase.Start, m_col.m_ind, m_xDown))
    End Sub
    Sub Move(ByVal iAtX As Integer)
        ' Reports the pointer's current x, not a distance from m_xDown.
        m_mpParent.OnColumnWidthResize(New CEventArgs_ColumnWidthResize(EDragResizePhase.Move, m_col.m_ind, iAtX))
    End Sub
    Sub Finish(ByVal iAtX As Integer)
        m_mpParent.OnColumnWidthResize(New CEventArgs_ColumnWidthResize(EDragResizePhase.Finish, m_col.m_ind, iAtX))
    End Sub

End Class
Partial Friend Class CRowDragResizeDataObject
    'Carries the information thats needed to do the drag resizing 
    Friend m_bCaptured As Boolean = False
    Public m_row As CRow
    Public m_yDown As Integer
    Public m_iOriginalHeight As Integer ' When resizing a row by dragging, this holds
    'what height the row was originally.

    Sub Start()
        ' The row index is read from the row's p_index when each event is built, not stored at
        ' drag start.
        m_mpParent.OnRowHeightResize(New CEventArgs_RowHeightResize(EDragResizePhase.Start, m_row.p_index, m_yDown))
    End Sub
    Sub Move(ByVal iAtY As Integer)
        m_mpParent.OnRowHeightResize(New CEventArgs_RowHeightResize(EDragResizePhase.Move, m_row.p_index, iAtY))
    End Sub
    Sub Finish(ByVal iAtY As Integer)
        m_mpParent.OnRowHeightResize(New CEventArgs_RowHeightResize(EDragResizePhase.Finish, m_row.p_index, iAtY))
    End Sub

End Class
End Namespace
