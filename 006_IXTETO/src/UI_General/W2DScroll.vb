' Hosts a single subject control inside a clipping panel with vertical and horizontal scrollbars,
' scrolling by moving the subject to negative offsets within the panel. SetSubject must run before
' any layout, because Reformat reads the subject's size. Reformat recomputes which bars are
' needed, sizes and places the panel and bars, and sets scroll ranges. It runs on every resize,
' every scroll value change and every change in the subject's size.
Option Explicit On

Imports System
Imports System.Windows.Forms
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.general

Namespace UI_General
Friend Class W2DScroll
    Inherits CMargined

    Public Sub New()
        ' The panel takes focus so keyboard input reaches the scrolled area.
        c_Panel.p_bTakesFocus = True
    End Sub
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_Panel.SetWinName(sWinName & ".panel")
        c_scrlV.SetWinName(sWinName & ".VScroll")
        c_scrlH.SetWinName(sWinName & ".HScroll")
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_Panel.ClearWinName()
        c_scrlV.ClearWinName()
        c_scrlH.ClearWinName()
    End Sub
    Friend Sub SetSubject(ByVal subject As Control)
        ' Margins are cleared so the panel and bars fill the whole control.
        SetAllMargins(0)
        MyBase.Controls.Add(c_Panel)
        MyBase.Controls.Add(c_scrlV)
        MyBase.Controls.Add(c_scrlH)
        c_Subject = subject
        c_Panel.Controls.Add(subject)
    End Sub
    Friend Overrides Sub Reformat()
        MyBase.Reformat()
        Dim bVertScrollNeeded As Boolean = False
        Dim bHorzScrollNeeded As Boolean = False
        Dim iWorkingWidth As Integer = p_HGap '' Working area is positioned between vertical and horizontal scrollbars.
        Dim iWorkingHeight As Integer = p_VGap
        ' The vertical test is repeated after the horizontal one, because a horizontal bar takes
        ' height and can make a vertical bar necessary; with a 100x100 area, 17-pixel bars and a
        ' 110x90 subject, the first test fails, the horizontal bar leaves 83 rows, and the second
        ' test adds the vertical bar.
        If c_Subject.Height > iWorkingHeight Then
            bVertScrollNeeded = True
            iWorkingWidth -= c_scrlV.Width
        End If
        If c_Subject.Width > iWorkingWidth Then
            bHorzScrollNeeded = True
            iWorkingHeight -= c_scrlH.Height
        End If
        If c_Subject.Height > iWorkingHeight Then
            bVertScrollNeeded = True
            iWorkingWidth -= c_scrlV.Width
        End If
        If bHorzScrollNeeded Then
            ' A negative offset moves the subject up or left, so the panel shows the part starting
            ' at the scroll value.
            c_Subject.Left = (-c_scrlH.Value)
        Else
            c_Subject.Left = (0)
        End If
        If bVertScrollNeeded Then
            c_Subject.Top = (-c_scrlV.Value)
        Else
            c_Subject.Top = (0)
        End If
        c_Panel.Left = (p_LeftEdge)
        c_Panel.Top = (p_TopEdge)
        c_scrlV.Top = (p_TopEdge)
        c_scrlV.Left = (p_RightEdge - c_scrlV.Width)
        c_scrlH.Left = (p_LeftEdge)
        c_scrlH.Top = p_VGap - c_scrlH.Height

        ' When a bar is shown, the panel and the other bar shrink by its thickness so they do not
        ' overlap.
        If bHorzScrollNeeded Then
            c_scrlV.Height = p_VGap - c_scrlH.Height
            c_Panel.Height = p_VGap - c_scrlH.Height
            c_scrlH.Visible = True
        Else
            c_scrlV.Height = p_VGap
            c_Panel.Height = p_VGap
            c_scrlH.Visible = False
        End If
        If bVertScrollNeeded Then
            c_scrlH.Width = p_HGap - c_scrlV.Width
            c_Panel.Width = p_HGap - c_scrlV.Width
            c_scrlV.Visible = True
        Else
            c_scrlH.Width = p_HGap
            c_Panel.Width = p_HGap
            c_scrlV.Visible = False
        End If

        ''''''''''''''''''''''''''''' Note: the window may not be sized yet when we are creating it.
        ''''''''''''''''''''''''''''' We don't want to set up the scrollbars to a bad position.
        If bHorzScrollNeeded AndAlso c_Panel.Width > 0 Then
            c_scrlH.Minimum = 0
            c_scrlH.LargeChange = c_Panel.Width
            ' With LargeChange set to the panel width and Maximum to the subject width, the thumb
            ' spans the visible fraction.
            c_scrlH.Maximum = c_Subject.Width
            ' Assigning the quotient to the Integer property rounds it, so a 500-pixel subject
            ' steps by 100.
            c_scrlH.SmallChange = c_Subject.Width / 5
            '''''''''''''''''''''''''''''' If we are resizing, the horizontal scroll might temporarily block the power of the vertical bar.
            If c_scrlH.Value > c_scrlH.Maximum - c_scrlH.LargeChange Then
                ' Clamping keeps the subject's far edge on screen after the panel grows; a
                ' 500-wide subject in a 300-wide panel with value 250 is pulled back to 200.
                c_scrlH.Value = c_scrlH.Maximum - c_scrlH.LargeChange
            End If
        End If
        ' This test uses the final panel height, after any horizontal bar has been subtracted.
        If c_Subject.Height > c_Panel.Height AndAlso c_Panel.Height > 0 Then
            c_scrlV.Minimum = 0
            c_scrlV.Maximum = c_Subject.Height
            c_scrlV.LargeChange = c_Panel.Height
            c_scrlV.SmallChange = c_Subject.Height / 50
            ' Changing Value here raises ValueChanged and re-enters Reformat, which then finds the
            ' value already in range and stops.
            If c_scrlV.Value > c_scrlV.Maximum - c_scrlV.LargeChange Then
                c_scrlV.Value = c_scrlV.Maximum - c_scrlV.LargeChange
            End If
        End If
    End Sub
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        Reformat()
    End Sub
    Private Sub c_scrlV_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles c_scrlV.ValueChanged
        Reformat()
    End Sub
    Private Sub c_scrlH_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles c_scrlH.ValueChanged
        Reformat()
    End Sub
    Private Sub c_Subject_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles c_Subject.SizeChanged
        Reformat()
    End Sub
    ''' <summary>
    ''' Declared WithEvents so changes to the subject's size trigger relayout.
    ''' </summary>
    Private WithEvents c_Subject As Control
    Private c_Panel As New CPanel
    Private WithEvents c_scrlV As New CVScrollBar
    Private WithEvents c_scrlH As New CHScrollBar
End Class
End Namespace
