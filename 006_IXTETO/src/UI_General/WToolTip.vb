' Compiled only when IsClientCode is 1. A topmost tool window without a control box that shows a
' WLabel in the system info colors. It sizes itself around the label on construction and each time
' p_sText changes, and closing it tears down its control tree.
#Const IsClientCode = 1

Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports IXTETO.general
Namespace UI_General
#If IsClientCode = 1 Then
Friend Class WToolTip : Inherits Form
    Private tb As New WLabel

    Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
        MyBase.OnClosing(e)
        TearDown_ControlTree(Me)
    End Sub

    Public Sub New()
        ControlBox = False
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.Manual
        MinimumSize = New Size(0, 0)
        Me.Text = ""
        tb.Left = DisplayRectangle.Left
        tb.Top = DisplayRectangle.Top
        tb.BackColor = Color.FromKnownColor(KnownColor.Info)
        tb.ForeColor = Color.FromKnownColor(KnownColor.InfoText)
        Controls.Add(tb)
        ' Not selectable, so clicking the tip doesn't make it the selected control.
        SetStyle(ControlStyles.Selectable, False)
        TopMost = True
        BackColor = Color.FromKnownColor(KnownColor.Info)
        ForeColor = Color.FromKnownColor(KnownColor.InfoText)
        FormatToTextBox()
    End Sub

    Private Sub FormatToTextBox()
        tb.Width = 300
        tb.Height = tb.p_iPreferredHeight
        ' A label shorter than two lines is narrowed from 300 to its preferred width. For example,
        ' with a Font.Height of 13 the limit is 25, so a one-line label of height 13 shrinks,
        ' while taller text keeps the 300-pixel wrap width.
        If tb.p_iPreferredHeight < tb.Font.Height * 2 - 1 Then
            tb.Width = tb.p_iPreferedWidth
        End If
        ' Width minus DisplayRectangle.Width is the frame thickness, so the form's outer size is
        ' the label's size plus its border.
        Me.Width = tb.Width + (Me.Width - DisplayRectangle.Width)
        Me.Height = tb.Height + (Me.Height - DisplayRectangle.Width)
        Me.Height = tb.Height + (Me.Height - DisplayRectangle.Height)
    End Sub

    Friend Property p_sText() As String
        Get
            Return tb.Text
        End Get
        Set(ByVal value As String)
            tb.Text = value
            FormatToTextBox()
        End Set
    End Property
End Class
#End If
End Namespace
