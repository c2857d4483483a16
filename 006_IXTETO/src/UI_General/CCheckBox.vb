' A check box drawn by the control itself: a child CBtn shows the check mark as a bitmap index,
' and a CTextLayout draws the label in OnPaint. Size, font and alignment changes all go through
' Reformat, which places the button inside the margined area; each text change re-measures the
' label width that OnPaint needs for right alignment. A click on the control or on the inner
' button goes through SwitchCheck, which toggles Checked only when focus can be taken and then
' raises both change events, and Click is raised afterwards. Only MiddleLeft and MiddleRight are
' handled for either alignment; any other value reaches gStop.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms.Form
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports IXTETO.general
Imports IXTETO.Obsolete.TestCmd.CUtility
Imports IXTETO.Obsolete.TestCmd
Imports IXTETO.UI_Page

Namespace UI_General
Friend Class CCheckBox
    Inherits CMargined
#Region " Data "

    ''' <summary>
    ''' Both events are raised together, only from a user toggle in SwitchCheck; assigning Checked
    ''' or p_checked directly raises neither.
    ''' </summary>
    Friend Event CheckStateChanged As EventType_NoArgs
    Friend Event CheckedChanged As EventType_NoArgs

    ''' <summary>
    ''' The inner button's image index is the visible check state; SetBtnBitmabIndex keeps it in
    ''' step with m_bChecked and Enabled.
    ''' </summary>
    Private WithEvents c_btnCheck As New CBtn
    Private WithEvents m_TextLayout As New CTextLayout
    Private m_bChecked As Boolean = False
    Dim m_TextAllign As ContentAlignment = ContentAlignment.MiddleLeft
    Dim m_CheckAllign As ContentAlignment = ContentAlignment.MiddleLeft
    Dim m_RenderInfo As New CRenderInfo(Me)
#End Region

#Region "Common Methods"
#Region "Ui Framework Calls"
    Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
        MyBase.OnFontChanged(e)
        ' RedoHeight runs first, so the box already has the new font's height when the label is
        ' re-measured with that font.
        RedoHeight()
        RedoText()
    End Sub

    Overrides Sub DoTearDown()
        MyBase.DoTearDown()

        TearDownValue(m_RenderInfo)
    End Sub
#End Region

#Region "Events"
    Protected Overridable Sub OnCheckChanged()
        RaiseEvent CheckStateChanged(Me, New System.EventArgs)
        RaiseEvent CheckedChanged(Me, New System.EventArgs)
    End Sub

#End Region

    Public Property TextAlign() As ContentAlignment
        Get
            Return m_TextAllign
        End Get

        Set(ByVal Value As ContentAlignment)
            m_TextAllign = Value
            Reformat()
        End Set
    End Property

    Public Property CheckAlign() As ContentAlignment
        Get
            Return m_CheckAllign
        End Get

        Set(ByVal Value As ContentAlignment)
            m_CheckAllign = Value
            Reformat()
        End Set
    End Property

    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)

        Reformat()
    End Sub

    Public Property p_checked() As Boolean
        Get
            Return Checked
        End Get
        Set(ByVal Value As Boolean)
            Checked = Value
        End Set
    End Property


    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_btnCheck.SetWinName(sWinName + ".btn")
    End Sub
    Friend Overrides Sub Reformat()
        MyBase.Reformat()

        ' Centres the button vertically in the gap: with p_VGap 17 and a 12-pixel button,
        ' (17-12)/2 is 2.5, which CInt rounds to the even value 2, so Top is p_TopEdge + 2.
        c_btnCheck.Top = p_TopEdge + CInt((p_VGap - c_btnCheck.Height) / 2)

        Select Case m_CheckAllign
            Case ContentAlignment.MiddleLeft
                ' The button keeps a one-pixel inset from whichever edge it sits on.
                c_btnCheck.Left = p_LeftEdge + 1
            Case ContentAlignment.MiddleRight
                c_btnCheck.Left = p_RightEdge - c_btnCheck.Width - 1
            Case Else
                gStop()
        End Select


    End Sub

    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_btnCheck.ClearWinName()
    End Sub
#Region "Control Specific Code"


    Private Sub RedoHeight()
        ' The height follows the font: a font height of 13 gives 17; Reformat then re-centres the
        ' button in the new height.
        Height = Font.Height + 4
        Reformat()
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        MyBase.OnEnabledChanged(e)

        If Enabled Then
            c_btnCheck.BackColor = Color.White
            c_btnCheck.p_colorRing = Color.Black
        Else
            c_btnCheck.BackColor = Color.FromKnownColor(KnownColor.Control)
            c_btnCheck.p_colorRing = k_colorUnEnabled
        End If
        ' The render info's enabled style is what makes the label draw enabled or disabled.
        m_RenderInfo.p_bEnabledStyle = Enabled
        SetBtnBitmabIndex()
    End Sub

    Private Sub SetBtnBitmabIndex()
        ' Checked and enabled uses image 0, checked and disabled uses image 1, and unchecked uses
        ' -1 whatever Enabled is.
        If m_bChecked Then
            If Enabled Then
                c_btnCheck.p_ImageIndex = 0
            Else
                c_btnCheck.p_ImageIndex = 1
            End If
        Else
            c_btnCheck.p_ImageIndex = -1
        End If
    End Sub
    Sub New()
        MyBase.New()
        SetAllMargins(0)
        m_TextLayout.m_bExactPreferedWidth = True
        c_btnCheck.Size = New Size(12, 12)
        c_btnCheck.p_BitmapList = g_bmlCheckBox
        c_btnCheck.SetBorder(1, Color.Black)
        c_btnCheck.p_bIsRinged = True
        c_btnCheck.p_colorRing = Color.Black
        c_btnCheck.BackColor = Color.White
        BackColor = Color.Empty

        ' The button is added and sized before RedoHeight, so the Reformat that RedoHeight calls
        ' can place it.
        Controls.Add(c_btnCheck)
        c_btnCheck.SetBitmapRenderSize(6, 6)
        RedoHeight()

        Enabled = True
        ' Goes through the property setter so the button's image index is set from the start.
        Checked = False
    End Sub


    Private Sub RedoText()
        ' The preferred width measured here is what OnPaint uses to right-align the label. A
        ' bitmap's graphics measure it: CreateGraphics makes the box's window before the box has a
        ' parent, and Mono leaves such a window out of a parent made later, so a box first shown
        ' after that (Can be Frozen, under Advanced) never appears.
        Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
            m_TextLayout.SetText(Text, g, Font, Font.Height, 10000)
        End Using
        ' Cached so OnPaint can right-align the label without measuring it again on each paint.
        m_iTextWidth = m_TextLayout.p_iPreferedWidth
    End Sub
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            MyBase.Text = Value
            RedoText()
        End Set
    End Property

    Private m_iTextWidth As Integer = 0
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        Dim iCheckBoxLeft As Integer
        Dim iCheckBoxRight As Integer
        Dim iTextLeftOffset As Integer
        ' Centres one line of text in the gap and lifts it one pixel: with p_VGap 17 and font
        ' height 13, iTop is p_TopEdge + 1.
        Dim iTop As Integer = p_TopEdge + CInt((p_VGap - Font.Height) / 2) - 1

        ' These two values bound the label area beside the button: to its right for a left check,
        ' or from the left edge up to 3 pixels short of it for a right check.
        Select Case m_CheckAllign
            Case ContentAlignment.MiddleLeft
                iCheckBoxLeft = c_btnCheck.Right + 1
                iCheckBoxRight = p_RightEdge
            Case ContentAlignment.MiddleRight
                iCheckBoxLeft = p_LeftEdge + 1
                iCheckBoxRight = c_btnCheck.Left - 3
            Case Else
                gStop()
        End Select

        Select Case m_TextAllign
            Case ContentAlignment.MiddleLeft
                iTextLeftOffset = iCheckBoxLeft
            Case ContentAlignment.MiddleRight
                ' Right-aligned text ends 2 pixels before the area's right bound: with
                ' iCheckBoxRight 100 and a 40-pixel label, the text starts at 58.
                iTextLeftOffset = iCheckBoxRight - (m_iTextWidth + 2)
            Case Else
                gStop()
        End Select

        m_TextLayout.Rennder(e.Graphics, New Point(iTextLeftOffset, iTop), New Size(1000, Font.Height), m_RenderInfo)

    End Sub

    Public Property Checked() As Boolean
        Get
            Return m_bChecked
        End Get
        Set(ByVal Value As Boolean)
            m_bChecked = Value
            SetBtnBitmabIndex()
        End Set
    End Property
    Private Sub SwitchCheck()
        ' When focus cannot be taken the state stays unchanged and no change event fires, but the
        ' callers still raise Click.
        If FocusOn(Me) Then
            Checked = Not Checked
            OnCheckChanged()
        End If
    End Sub
    ''' <summary>
    ''' Reached for clicks on the inner button; these do not record a macro click.
    ''' </summary>
    Private Sub c_btnCheck_Evant_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnCheck.Evant_Clicked
        SwitchCheck()
        ThrowClickEvent(e)
    End Sub

    ''' <summary>
    ''' Only this path records a macro click; clicks on the inner button go through
    ''' c_btnCheck_Evant_Clicked, which does not record one.
    ''' </summary>
    ''' <summary>
    ''' Raises Click for the listeners.
    ''' </summary>
    Private Sub ThrowClickEvent(ByVal e As EventArgs)
        ' Calls the base class directly, so Click is raised without running this class's OnClick
        ' override and toggling a second time.
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        ' The macro click is recorded before the toggle, so it is recorded even if focus then
        ' fails and nothing changes.
        RecordMacroClick()
        SwitchCheck()
        ThrowClickEvent(e)
    End Sub
#End Region
#End Region

End Class
End Namespace
