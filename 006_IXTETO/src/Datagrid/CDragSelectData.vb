' Tracks a mouse drag-selection on the grid, starting from the button-down position given to the
' constructor. Each DoDragSelect call resets the selection to the down cell. It then asks the
' parent grid for the cell under the pointer and widens the selection into an ordered row range
' and column range between the two cells. It also rebuilds the collection of permanent column ids
' that the range covers. bUpOnDown and p_bSingleCell read that state afterwards to decide whether
' the drag stayed on one cell.
Namespace Datagrid
Partial Friend Class CDragSelectData
#Region "Variables"
    Friend m_bCaptured As Boolean

    Public m_xDown As Int32
    Public m_yDown As Int32
    Public m_xAt As Int32
    Public m_yAt As Int32

    Public m_bRowSelect As Boolean = False
    Public m_bColSelect As Boolean = False

    Public m_colDown As Int32
    Public m_ColAt As Int32

    Public m_rowDown As Int32
    Public m_rowAt As Int32

    Public m_irowSelectedTop As Int32
    Public m_irowSelectedBottom As Int32
    Public m_icolSelectedLeft As Integer = -1
    Public m_icolSelectedRight As Integer = -1
    ''' <summary>
    ''' Holds the p_sidPermanent values of the selected columns, not column indices or objects.
    ''' DoDragSelect replaces it on every call.
    ''' </summary>
    Public m_zColsSelected As New Collection
#End Region ' Variables
#Region "Construction"

    Public Sub New(ByVal e As Windows.Forms.MouseEventArgs)
        m_xDown = e.X
        m_yDown = e.Y
        m_xAt = e.X
        m_yAt = e.Y
    End Sub

#End Region ' Construction
    ''' <summary>
    ''' True only when the selection spans one row, exactly one column id was collected, and both
    ''' down indices are non-negative. Unlike p_bSingleCell, it counts the collected ids rather than
    ''' comparing left and right.
    ''' </summary>
    Public Function bUpOnDown() As Boolean
        Return m_irowSelectedTop = m_irowSelectedBottom And m_zColsSelected.Count = 1 And m_colDown >= 0 And m_rowDown >= 0
    End Function
    Friend ReadOnly Property p_bSingleCell() As Boolean
        Get
            Return m_colDown >= 0 And m_rowDown >= 0 And m_irowSelectedTop = m_irowSelectedBottom And m_icolSelectedLeft = m_icolSelectedRight
        End Get
    End Property
    ''' <summary>
    ''' Starts from a one-cell selection at the down cell, so a point outside any cell leaves just
    ''' that cell selected.
    ''' </summary>
    Public Sub DoDragSelect(ByVal x As Integer, ByVal y As Integer)
        Dim iColDown As Int32 = m_colDown
        m_xAt = x
        m_yAt = y
        m_irowSelectedTop = m_rowDown
        m_irowSelectedBottom = m_rowDown
        m_icolSelectedLeft = iColDown
        m_icolSelectedRight = iColDown
        Dim cell As CCellAddress = m_mpParent.DataCellFromLocalPoint(x, y)
        If Not cell Is Nothing Then
            Dim colNow As Int32 = cell.m_iCol
            m_rowAt = cell.m_iRow

            Dim rowNow As Integer = cell.m_iRow
            Dim rowDown As Integer = m_rowDown
            ' Skips the remapping only when both row indices are equal and negative. Otherwise -1
            ' maps to the last row and -2 to row 0. Example: down row 3, pointer on -1, 10 rows
            ' gives rowNow 9, so the range is top 3 and bottom 9.
            If rowNow >= 0 Or rowDown >= 0 Or rowNow <> rowDown Then
                If rowDown = -1 Then
                    rowDown = m_mpParent.p_iNumRows - 1
                ElseIf rowDown = -2 Then
                    rowDown = 0
                End If
                If rowNow = -1 Then
                    rowNow = m_mpParent.p_iNumRows - 1
                ElseIf rowNow = -2 Then
                    rowNow = 0
                End If

            End If
            ' Orders the range so the top is never below the bottom, whichever direction the drag
            ' went.
            If rowDown > rowNow Then
                m_irowSelectedTop = rowNow
                m_irowSelectedBottom = rowDown
            Else
                m_irowSelectedTop = rowDown
                m_irowSelectedBottom = rowNow
            End If


            m_ColAt = cell.m_iCol
            ' Columns use the same remapping as rows, against p_iNumColumns.
            If colNow >= 0 Or iColDown >= 0 Or colNow <> iColDown Then
                If iColDown = -1 Then
                    iColDown = m_mpParent.p_iNumColumns - 1
                ElseIf iColDown = -2 Then
                    iColDown = 0
                End If
                If colNow = -1 Then
                    colNow = m_mpParent.p_iNumColumns - 1
                ElseIf colNow = -2 Then
                    colNow = 0
                End If
            End If
            If iColDown > colNow Then
                m_icolSelectedLeft = colNow
                m_icolSelectedRight = iColDown
            Else
                m_icolSelectedLeft = iColDown
                m_icolSelectedRight = colNow
            End If
        End If


        ' Collects ids only when the left column is non-negative. Any index for which p_col
        ' returns Nothing is skipped, so the count can be smaller than right minus left plus one.
        m_zColsSelected = New Collection
        If Me.m_icolSelectedLeft >= 0 Then
            For icol As Integer = Me.m_icolSelectedLeft To m_icolSelectedRight
                Dim col As CColumn = m_mpParent.p_col(icol)
                If Not col Is Nothing Then
                    m_zColsSelected.Add(col.p_sidPermanent)
                End If
            Next
        End If

    End Sub
End Class
End Namespace
