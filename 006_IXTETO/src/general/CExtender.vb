' These are the small helper windows used beside menu items. CToolTipWindow is a top-most tool
' window that lays out an optional bold title above a measured text label, and it hides whenever
' its watched control hides. CExtender is a narrow form that draws a right-pointing arrow and
' highlights while the mouse is over it. CExtender gets its tooltip text from the popup item
' passed to Setup, or falls back to a fixed hint. Its CToolTip is reference-counted: the first
' read of p_ToolTip takes a reference and DoTearDown releases it.
Imports IXTETO.UI_Page
Namespace general
Public Class CToolTipDesc
    Public Sub New(ByVal sTitle As String, ByVal sToolTip As String)
        m_sTitle = sTitle
        m_sToolTip = sToolTip
    End Sub
    Friend m_sTitle As String = ""
    Friend m_sToolTip As String = ""

End Class

''' <summary>
''' Handles the part that allows to extend a menu item
''' It can either be click or mouse over.
''' </summary>
Friend Class CToolTipWindow
    Inherits Windows.Forms.Form

    ''' <summary>
    ''' This is the watched control; when it becomes invisible, the tooltip window hides itself.
    ''' </summary>
    Dim WithEvents c_parent As Control
    Dim c_lblTitle As Label
    Dim c_lblToolTip As Label

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        Debug.WriteLine("tarring down tool tip window")
        MyBase.OnClosing(e)
        TearDown_ControlTree(Me)
    End Sub

    ''' <summary>
    ''' Sizes the window to its content before showing it at the given point. Width is the larger of
    ''' the title width and the text label width; height is the text label's bottom plus 2. Example:
    ''' a title 80 wide ending at y 15, with text measuring 120 by 30, gives a text label 122 by 32
    ''' at y 15. The window is then 124 wide and 49 high.
    ''' </summary>
    Overloads Sub Show(ByVal sTitle As String, ByVal sToolTip As String, ByVal at As Drawing.Point)

        Dim w As Integer = 0
        Dim h As Integer = 0        'height needed for this tooltip window

        ' With no title, the title label is hidden and the text starts at the top, because h stays
        ' 0.
        If sTitle <> "" Then
            c_lblTitle.Text = sTitle
            c_lblTitle.Location = New Drawing.Point(0, 0)

            w = c_lblTitle.Width
            h = c_lblTitle.Bottom
            c_lblTitle.Visible = True
        Else
            c_lblTitle.Visible = False
        End If

        c_lblToolTip.Location = New Drawing.Point(0, h)
        c_lblToolTip.Text = sToolTip

        'perform a text measure so we can know how large 
        'the text is                                    
        Dim g As Graphics = Me.CreateGraphics
        Dim sizeText As SizeF
        ' The 600 by 1000 layout box makes long text wrap at 600 pixels wide.
        sizeText = g.MeasureString(sToolTip, c_lblToolTip.Font, New SizeF(600, 1000))
        g.Dispose()

        'set the outbut
        c_lblToolTip.Width = CInt(sizeText.Width) + 2
        ' The rounded measurement plus 2 becomes the label's fixed size, since AutoSize is off for
        ' this label.
        c_lblToolTip.Height = CInt(sizeText.Height) + 2

        If w < c_lblToolTip.Width Then
            w = c_lblToolTip.Width
        End If

        Me.Height = c_lblToolTip.Bottom + 2
        Me.Width = w + 2

        Me.Location = at

        MyBase.Show(CType(Me.Parent, IWin32Window))
    End Sub


    ''' <summary>
    ''' Builds a fixed tool window with no control box, taskbar entry or size grip; manual placement
    ''' lets Show set Location directly.
    ''' </summary>
    Sub New(ByVal parent As Control)


        MyBase.New()


        c_parent = parent


        Me.StartPosition = FormStartPosition.Manual
        Me.ControlBox = False
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.SizeGripStyle = Windows.Forms.SizeGripStyle.Hide
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.ShowInTaskbar = False
        Me.BackColor = Drawing.Color.FromKnownColor(Drawing.KnownColor.Ivory)

        c_lblTitle = New Label
        c_lblTitle.AutoSize = True
        c_lblTitle.Font = New Drawing.Font(c_lblTitle.Font, Drawing.FontStyle.Bold)

        Me.Controls.Add(c_lblTitle)

        c_lblToolTip = New Label
        c_lblToolTip.AutoSize = False       'we want the width and height to be defined always 


        c_lblTitle.BackColor = Drawing.Color.Empty
        c_lblToolTip.BackColor = Drawing.Color.Empty

        Me.Controls.Add(c_lblToolTip)

        Me.TopMost = True
        Me.SetStyle(ControlStyles.Selectable, False)
    End Sub


    Private Sub c_parent_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_parent.VisibleChanged
        If c_parent.Visible = False Then
            Me.Hide()
        End If

    End Sub
End Class
Partial Friend Class CExtender
    Inherits Form
    Implements ITearDown
    Friend m_sizeSmall As Size
    Friend m_popupuParent As IPopupItem
    Friend m_ToolTip As CToolTip

    ''' <summary>
    ''' True between MouseEnter and MouseLeave; OnPaint uses it to choose the hover fill.
    ''' </summary>
    Private m_bMouseOver As Boolean = False

    Friend m_index As Integer = 0


    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        Debug.WriteLine("CExtender - onClosing")
        MyBase.OnClosing(e)
        TearDown_ControlTree(Me)


    End Sub



    ''' <summary>
    ''' Creates the CToolTip on first access and takes one reference with IncRef. DoTearDown gives
    ''' that reference back with DeRef, and does nothing if the tooltip was never created.
    ''' </summary>
    ReadOnly Property p_ToolTip() As ToolTip
        Get
            If m_ToolTip Is Nothing Then
                m_ToolTip = New CToolTip
                m_ToolTip.IncRef()
            End If

            Return m_ToolTip
        End Get
    End Property

    Public Sub DoTearDown() Implements ITearDown.DoTearDown
        If m_ToolTip IsNot Nothing Then
            CToolTip.DeRef(m_ToolTip)
        End If
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
        MyBase.OnMouseEnter(e)
        m_bMouseOver = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        MyBase.OnMouseLeave(e)
        m_bMouseOver = False
        Invalidate()
    End Sub
    ''' <summary>
    ''' Binds the extender to its popup item and index. The tooltip comes from the item's
    ''' p_ExtenderToolTip, or from the default hint with an empty title when the item provides none.
    ''' </summary>
    Sub Setup(ByVal popup As IPopupItem, ByVal index As Integer)
        m_popupuParent = popup
        m_index = index
        Dim tooltipDesc As New CToolTipDesc("", "Click here to see sub menu items.")
        If popup.p_ExtenderToolTip IsNot Nothing Then
            tooltipDesc = popup.p_ExtenderToolTip
        End If

        p_ToolTip.ToolTipTitle = tooltipDesc.m_sTitle
        p_ToolTip.SetToolTip(Me, tooltipDesc.m_sToolTip)
    End Sub

    Private m_listboxParent As CListBox

    Sub New(ByVal listboxParent As CListBox)
        m_listboxParent = listboxParent

        Me.StartPosition = FormStartPosition.Manual
        Me.ControlBox = False
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.ShowInTaskbar = False

        MyBase.BackColor = Color.White  'force, same as the containing box--
    End Sub

    ''' <summary>
    ''' Paints a hover or white background, then a black 10 by 10 triangle pointing right, centred
    ''' and nudged 1 pixel left and 2 up. Example: a 20 by 24 form puts the box at X 4, Y 5, so the
    ''' points are (4,5), (14,10) and (4,15).
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        If m_bMouseOver Then
            ' The hover colour is ActiveCaption passed through Lighten with 0.3; the brush is
            ' disposed after the fill.
            Using brHover As New SolidBrush(Lighten(SystemColors.ActiveCaption, 0.3))
                e.Graphics.FillRectangle(brHover, ClientRectangle)
            End Using
        Else
            e.Graphics.FillRectangle(Brushes.White, ClientRectangle)
        End If


        Dim rect As Rectangle
        rect.Width = 10
        rect.Height = 10
        rect.Y = CInt((Me.Height - rect.Height) / 2) - 2
        rect.X = CInt((Me.Width - rect.Width) / 2) - 1
        Dim p(2) As System.Drawing.Point
        p(0).X = rect.Left
        p(0).Y = rect.Top
        p(1).X = rect.Right
        p(1).Y = (rect.Top + rect.Bottom) / 2
        p(2).X = rect.Left
        p(2).Y = rect.Bottom
        e.Graphics.FillPolygon(Brushes.Black, p)

    End Sub

    ''' <summary>
    ''' Every resize overwrites m_sizeSmall, so it holds the latest size, not the first one.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)

        'remember the size so we can adjust back when we disable it
        m_sizeSmall = Me.Size
    End Sub
End Class
End Namespace
