' Panel that hosts one element grid and lets the user drag its bottom edge to ask for a new
' height. Mouse down records the screen point and the current height and captures the mouse; each
' move while captured computes a new height and passes it to the IResizeRequestor; mouse up
' releases the capture. Printing, check-state capture, window names and rendering are forwarded to
' the hosted grid when there is one.
Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D
Imports IXTETO.UI_General
Imports IXTETO.Datagrid

Namespace UI_Table
Friend Class CVerticalResizer
    Inherits CPanel
    Implements TestScript.ICheckstateSuppler
    Implements IXTETO.general.IRender
    Implements IXTETO.Datagrid.IRedoForPrint

    ''' <summary>
    ''' Initial value only; the constructor always replaces it with its argument.
    ''' </summary>
    Private m_iMinimumHeight As Integer = 50

    Private WithEvents c_panel As IXTETO.UI_Table.WElementGrid
    Private m_ResizeRequestor As IXTETO.general.IResizeRequestor

    Private m_ptMouseDown As Point
    Private m_iInitialHeight As Integer

    ''' <summary>
    ''' With no grid, reports a desired height of 0 and a NeverFoundStart result with no inclusion.
    ''' </summary>
    Public Function RedoToPrintability(ByVal PageTop As IXTETO.general.EPageTop, ByVal pra As IXTETO.Datagrid.CPrintRedoArgs, ByVal iHeightRemaining As Integer, ByVal SubTable As IXTETO.Datagrid.CDataGrid.ESubTable, ByRef iDesiredHeight As Integer) As IXTETO.Datagrid.CPrintRes Implements IXTETO.Datagrid.IRedoForPrint.RedoToPrintability
        If Not c_panel Is Nothing Then
            Return c_panel.RedoToPrintability(PageTop, pra, iHeightRemaining, SubTable, iDesiredHeight)
        Else
            iDesiredHeight = 0
            Dim p As IXTETO.Datagrid.CPrintRes
            p = New IXTETO.Datagrid.CPrintRes(IXTETO.Datagrid.ERowPrintRes.NeverFoundStart, IXTETO.Datagrid.EPrintComponentInclusion.No)
            Return p
        End If
    End Function


    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub

    ''' <summary>
    ''' With no grid, the function ends without a Return and so gives Nothing.
    ''' </summary>
    Public Overloads Function GetCheckState() As TestScript.CCheckState Implements TestScript.ICheckstateSuppler.GetCheckState
        If Not c_panel Is Nothing Then
            Return c_panel.MakeCheckState
        End If
    End Function

    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName) 'This is the outer panel
        If Not c_panel Is Nothing Then c_panel.SetWinName(sWinName & ".Table") 'I am not sure there is a point in changing the inner table winname
    End Sub

    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        If Not c_panel Is Nothing Then c_panel.ClearWinName() 'This is the ElementGrid
    End Sub


    ReadOnly Property p_cPanel() As System.Windows.Forms.Control
        Get
            p_cPanel = c_panel
        End Get
    End Property

    ''' <summary>
    ''' The width starts at 100 and is replaced later through layout; SetPanel reads Width and
    ''' Height, so they are set before it is called.
    ''' </summary>
    Public Sub New(ByVal iHeight As Integer, ByVal iMinimumHeight As Integer, ByVal ResizeRequestor As IXTETO.general.IResizeRequestor, Optional ByVal panel As IXTETO.UI_Table.WElementGrid = Nothing)
        MyBase.New()
        m_iMinimumHeight = iMinimumHeight
        Me.BorderStyle = Windows.Forms.BorderStyle.None
        Me.Height = iHeight
        Me.Width = 100
        SetPanel(panel)

        m_ResizeRequestor = ResizeRequestor
    End Sub

    ''' <summary>
    ''' In print style the grid fills the panel. Otherwise it is sized 4 pixels shorter than the
    ''' panel and anchored on all sides, so a 4-pixel strip stays uncovered at the bottom as the
    ''' panel grows or shrinks; the panel itself only gets mouse events where no child covers it.
    ''' </summary>
    Public Sub SetPanel(ByVal panel As IXTETO.UI_Table.WElementGrid)
        c_panel = panel
        If Not panel Is Nothing Then
            If panel.p_DisplayStyle = IXTETO.UI_General.EDisplayStyle.Print Then
                panel.Dock = Windows.Forms.DockStyle.Fill
            Else
                panel.Size = New System.Drawing.Size(Me.Width, Me.Height - 4)
                panel.Top = 0
                panel.Left = 0
                panel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
            End If

            Me.Controls.Add(panel)
        End If
    End Sub

    Private Sub c_panel_BackColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_panel.BackColorChanged

    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Mouse events after disposal are ignored, so no drag starts.
        If m_bDisposed Then Exit Sub

        ' Screen coordinates keep the drag distance correct even if the panel moves or changes
        ' size during the drag.
        m_ptMouseDown = PointToScreen(New Point(e.X, e.Y))
        m_iInitialHeight = Me.Height
        Me.Capture = True
    End Sub

	Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
		MyBase.OnMouseMove(e)
        If Me.Capture Then
            Dim ptNow As Point
            ptNow = PointToScreen(New Point(e.X, e.Y))

            Dim iNewHeight As Integer
            ' For example, an initial height of 200, a press at screen y 500 and a pointer at y
            ' 530 give 230. The panel's height is not changed here; only the requestor is told.
            iNewHeight = m_iInitialHeight + (ptNow.Y - m_ptMouseDown.Y)
            ' The check is strictly greater, so a height equal to the minimum is never requested;
            ' with a minimum of 50, 51 is sent and 50 is not.
            If iNewHeight > m_iMinimumHeight Then
                If Not m_ResizeRequestor Is Nothing Then
                    m_ResizeRequestor.Event_ReiszeRequested(iNewHeight)
                End If
            End If
        End If

        ' Set on every move, captured or not, so the panel always shows the vertical-resize
        ' cursor.
        Me.Cursor = Cursors.SizeNS
	End Sub


	Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
		MyBase.OnMouseUp(e)
        Me.Capture = False
	End Sub

    ''' <summary>
    ''' With Location offset, the graphics are shifted to the panel's position before the grid
    ''' draws, then shifted back, leaving the caller's transform unchanged.
    ''' </summary>
    Public Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As IXTETO.general.EOffset) Implements IXTETO.general.IRender.Rennder
        If offset = IXTETO.general.EOffset.Location Then g.TranslateTransform(Me.Location.X, Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
        If Not c_panel Is Nothing Then c_panel.Rennder(g, offset)
        If offset = IXTETO.general.EOffset.Location Then g.TranslateTransform(-Me.Location.X, -Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
    End Sub

End Class
End Namespace
