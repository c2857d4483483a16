' A row-header grid whose rows can each carry a small close button as a rider, placed at the
' grid's right edge. Rider window names are derived from this grid's window name, so renaming the
' grid renames every existing closer. Rows are created as header rows, which the default indexer
' casts back.
Option Explicit On
Imports IXTETO.general
Imports IXTETO.UI_General
Namespace Datagrid
Friend Class WGrid_RowHeader
    Inherits WGrid

    Public Overrides ReadOnly Property p_bAllowColumnResize() As Boolean
        Get
            ' With no parent the getter falls through and returns the Boolean default, False.
            If p_parent IsNot Nothing Then
                Return Not p_parent.m_bRowHeaderFixed
            End If
        End Get
    End Property
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        Dim o As CRow_Header
        For Each o In p_zCarrierRows
            ' Each closer is renamed via MakeCloserWinName, keeping it consistent with the grid's
            ' new name.
            CType(o.p_rider, IWinName).SetWinName(MakeCloserWinName(o.p_index))
        Next
    End Sub
    Public Sub New(ByVal datagridparent As CDataGrid, ByVal i32Flags As EGridFlags, ByVal SessionManager As ISessionManager)
        MyBase.new(datagridparent, i32Flags, SessionManager)
    End Sub
    Public Overrides Function MakeNewRow() As CRow
        Return New CRow_Header
    End Function
    Public Overrides Function GetRiderRect(ByVal rowCarrier As IXTETO.Datagrid.CRow, ByVal rider As System.Windows.Forms.Control) As System.Drawing.Rectangle
        Dim rectResult As Drawing.Rectangle = New Drawing.Rectangle
        ' The rider is right-aligned 5 pixels inside the edge and dropped one font line plus 4
        ' below the row top; with a right edge of 200, rider width 16, top 40 and font height 13,
        ' it lands at X=179, Y=57.
        rectResult.X = p_RightEdge - (rider.Width + 5)
        rectResult.Y = rowCarrier.p_iTop + (Font.Height + 4)
        rectResult.Width = rider.Width
        rectResult.Height = rider.Height
        Return rectResult
    End Function
    Public Sub AddClosureRider(ByVal irow As Integer)
        Dim ro As CRow_Header = p_RowHeader(irow)
        ' Adding is skipped for a missing row or one that already has a rider, so repeated calls
        ' are harmless.
        If ro IsNot Nothing AndAlso ro.p_rider Is Nothing Then
            Dim btnX As New UI_General.CBtn_SmallClose
            If p_sWinName IsNot Nothing Then CType(btnX, CBtn).SetWinName(MakeCloserWinName(ro.p_index))
            AddRider(irow, btnX, p_col(0), ESetHeight.IfBigger)
        End If
    End Sub
    Private Function MakeCloserWinName(ByVal iRow As Integer) As String
        Dim ro As CRow = p_parent.p_Row(iRow)
        ' The name combines the grid name with the parent's next permanent column id; if the row
        ' is absent from the parent, an empty string is returned.
        If ro IsNot Nothing Then Return p_sWinName & ".closer" & p_parent.GetNextPermanentColumnId().ToString


        Return ""
    End Function
    Default Public ReadOnly Property p_RowHeader(ByVal iRow As Integer) As CRow_Header
        Get
            Return MyBase.p_Row(iRow)
        End Get
    End Property

End Class
End Namespace
