' Draws text through a CTextLayout and presents itself as an editable control via IMyControl and
' IEditable, many of whose members here return fixed values or do nothing. Text has its line feeds
' removed, is measured on a 1×1 bitmap's graphics, and its layout height becomes the preferred
' height, with Event_PreferredHeightChanged raised only when that number changes. Font, size and
' text changes all feed the layout and the preferred height. Painting clips to the label and draws
' with a brush that follows ForeColor and Enabled, and Tab, Enter and Escape key presses are
' raised as navigation events.
Imports System.Windows.Forms
Imports System.Drawing
Imports IXTETO.UI_Page
Namespace general
Friend Class WLabel
    Inherits CMargined
    Implements UI_General.IMyControl

    Friend Sub New()
        SetAllMargins(0)
        ' Brush for enabled text; OnForeColorChanged and OnEnabledChanged replace it later.
        m_brush = New SolidBrush(ForeColor)
        ' The control paints itself, double buffered, skips the separate background erase and
        ' redraws fully on every resize.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or _
                    ControlStyles.OptimizedDoubleBuffer Or _
                    ControlStyles.ResizeRedraw _
        Or ControlStyles.UserPaint, True)
        ' Assigning the WithEvents field again moves the Event_Link handler to this new layout.
        m_ft = New CTextLayout()

        ' The text is measured on a bitmap's graphics here and below: CreateGraphics makes the
        ' label's window before the label has a parent, and Mono leaves such a window out of a
        ' parent made later, so a label first shown after that never appears.
        m_ft.EnsureWorkingWidth(Graphics.FromImage(New Bitmap(1, 1)), Font, m_iFontHeight, Width)
        ' Starts one font line tall; OnFontSet then resets the preferred height to the font height
        ' before measuring.
        Height = Font.Height
        m_RenderInfo.ClearFlags()
        OnFontSet()
    End Sub

    Public Property p_bTexdAntiAliased() As Boolean
        Get
            Return m_ft.p_bTexdAntiAliased
        End Get
        Set(ByVal Value As Boolean)
            m_ft.p_bTexdAntiAliased = Value
        End Set
    End Property
    ''' <summary>
    ''' Alignment changes repaint at once; the anti-alias and single-line setters do not call
    ''' Invalidate.
    ''' </summary>
    Public Property p_TextAllign() As ETextAllign
        Get
            Return m_ft.p_TextAllign
        End Get
        Set(ByVal Value As ETextAllign)
            m_ft.p_TextAllign = Value
            Invalidate()
        End Set
    End Property
    Public Sub ClearHost() Implements UI_General.IEditable.ClearHost
    End Sub
    Public Property p_bSingleLine() As Boolean
        Get
            Return m_ft.p_bSingleLine
        End Get
        Set(ByVal Value As Boolean)
            m_ft.p_bSingleLine = Value
        End Set
    End Property
    Public Overrides Property Text() As String
        Get
            Return m_ft.p_sText
        End Get
        Set(ByVal Value As String)
            ' Nothing becomes an empty string before the scan, so the loop below always has a
            ' string to read.
            If Value Is Nothing Then
                Value = ""
            End If
            Invalidate()
            Dim i As Integer
            ' Line feeds are removed while scanning: "a", line feed, "b" removes the character at
            ' i = 1 and yields "ab". Carriage returns are not touched.
            While i < Value.Length
                If Value.Chars(i) = ChrW(10) Then
                    If i > Value.Length - 1 Then
                        Value = Value.Substring(0, Value.Length - 1)
                    ElseIf i = 0 Then
                        Value = Value.Substring(1, Value.Length - 1)
                    Else
                        Value = Value.Substring(0, i) + Value.Substring(i + 1, Value.Length - (i + 1))
                    End If
                End If
                i += 1
            End While
            ' The cleaned text is laid out at the current width, and its layout height then
            ' becomes the preferred height, which can raise Event_PreferredHeightChanged.
            m_ft.SetText(Value, Graphics.FromImage(New Bitmap(1, 1)), Font, m_iFontHeight, Width)
            SetPreferedHeight(m_ft.p_iPreferredHeight)
        End Set
    End Property
    ''' <summary>
    ''' Raises the event only on a real change: going from 15 to 30 fires it, setting 15 twice does
    ''' not. OnFontSet writes the field directly, so after a font change the event fires only if the
    ''' measured height differs from the font height.
    ''' </summary>
    Private Sub SetPreferedHeight(ByVal iPreferredHeight As Integer)
        Dim i As Integer = m_iPreferedHeight
        m_iPreferedHeight = iPreferredHeight
        If m_iPreferedHeight <> i Then
            OnPrefferedHeightChanged(New System.EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Holds the text, its measured sizes and the anti-alias, alignment and single-line settings
    ''' read by the properties above.
    ''' </summary>
    Private WithEvents m_ft As New CTextLayout
    Private m_RenderInfo As New CRenderInfo
    ''' <summary>
    ''' Own painting passes EOffset.None, so Rennder applies no translation.
    ''' </summary>
    Private Sub WLabel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Rennder(e.Graphics, EOffset.None)
    End Sub

    ''' <summary>
    ''' Keeps the layout's working width equal to the control width; OnSizeChanged separately
    ''' recomputes the preferred height.
    ''' </summary>
    Private Sub WLabel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        m_ft.EnsureWorkingWidth(Graphics.FromImage(New Bitmap(1, 1)), Font, m_iFontHeight, Width)
    End Sub
    Protected Overrides Sub OnForeColorChanged(ByVal e As EventArgs)
        m_brush = New SolidBrush(ForeColor)
        Invalidate()
    End Sub
    ''' <summary>
    ''' A disabled label draws in dark gray; enabling it again rebuilds the brush from ForeColor.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        If Enabled = True Then
            m_brush = New SolidBrush(ForeColor)
        Else
            m_brush = New SolidBrush(Drawing.Color.DarkGray)
        End If
        Invalidate()

    End Sub

    Public ReadOnly Property p_control() As System.Windows.Forms.Control Implements UI_General.IMyControl.p_control
        Get
            Return Me
        End Get
    End Property
#Region "IEditable"
    Public Event Event_Link As EventType_Link

    Public Property p_EditContext() As Object Implements UI_General.IEditable.p_EditContext
        Get
            Return m_context
        End Get
        Set(ByVal value As Object)
            m_context = value
        End Set
    End Property

    Public Event Event_PreferredHeightChanged As EventType_NoArgs Implements UI_General.IEditable.Event_PreferredHeightChanged

    Public Event Event_EditValueChanged As EventType_NoArgs Implements UI_General.IEditable.Event_EditValueChanged
    Public Event EditFinsihed As IXTETO.UI_General.EventType_EditFinished Implements UI_General.IEditable.EditFinsihed
    Public Event EditStarted As EventType_NoArgs Implements UI_General.IEditable.EditStarted

    Public Event Event_QueryText As IXTETO.UI_General.EventType_QueryText Implements IXTETO.UI_General.IEditable.Event_QueryText
    Public Event Event_Navigate As IXTETO.UI_General.EventType_Navigate Implements IXTETO.UI_General.IEditable.Event_Navigate

    ''' <summary>
    ''' The value is converted to String implicitly and goes through the Text setter, so line feeds
    ''' are dropped and Nothing ends up as an empty string.
    ''' </summary>
    Public Sub SetValue(ByVal value As Object) Implements UI_General.IValued.SetValue
        Text = value
    End Sub
    Public ReadOnly Property p_Value() As Object Implements UI_General.IMyControl.p_Value
        Get
            Return Text
        End Get
    End Property

    Public ReadOnly Property p_iPreferredHeight() As Integer Implements UI_General.IEditable.p_iPreferredHeight
        Get
            Return m_iPreferedHeight
        End Get
    End Property
    Protected Overridable Sub OnPrefferedHeightChanged(ByVal e As EventArgs)
        RaiseEvent Event_PreferredHeightChanged(Me, e)
    End Sub

    Public ReadOnly Property p_bIsResizeAvailable() As Boolean Implements UI_General.IEditable.p_bIsResizeAvailable
        Get
            Return False
        End Get
    End Property

    Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
        DoAct = ""
        Select Case idAct
            Case Else
                DoAct = MyBase.DoAct(idAct, arg, bufferAck)
        End Select
    End Function

    Private Sub m_ft_Event_Link(ByVal sender As Object, ByVal e As CEventArgs_Link) Handles m_ft.Event_Link
        OnLink(e)
    End Sub
    Public Overridable Function Update_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult Implements UI_General.IEditable.Update_try
        Return ETryOpenResult.OK
    End Function
    Private m_FieldSize As EFormatterSize = EFormatterSize.SingleLine
    ''' <summary>
    ''' m_FieldSize is only set by its initializer, so this is always SingleLine.
    ''' </summary>
    Public ReadOnly Property p_FieldSize() As EFormatterSize Implements UI_General.IEditable.p_FieldSize

        Get
            Return m_FieldSize
        End Get
    End Property


    ''' <summary>
    ''' Measures the layout's preferred height at the current width and stores it through
    ''' SetPreferedHeight, so the event fires only if the height moved.
    ''' </summary>
    Private Sub UpdatePreferedHeight()
        m_ft.CalculatePreferedHeight(Graphics.FromImage(New Bitmap(1, 1)), Font, m_iFontHeight, Width)
        SetPreferedHeight(m_ft.p_iPreferredHeight)
    End Sub

    Public ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control Implements UI_General.IEditable.p_controlFocusTarget
        Get
            Return Me
        End Get
    End Property
#End Region
#Region "Border"
    Public Shadows Property p_BorderStyle() As System.Windows.Forms.BorderStyle Implements UI_General.IEditable.p_BorderStyle
        Get
            Return MyBase.p_BorderStyle
        End Get
        Set(ByVal value As System.Windows.Forms.BorderStyle)
            MyBase.p_BorderStyle = value
        End Set
    End Property
#End Region

#Region "IEventTerm"

    ''' <summary>
    ''' Brush Rennder uses for the text; replaced on ForeColor and Enabled changes.
    ''' </summary>
    Dim m_brush As Brush
    ''' <summary>
    ''' Font.Height cached by OnFontSet; Rennder asserts it is positive before laying out text.
    ''' </summary>
    Dim m_iFontHeight As Integer
    Public Shadows Property p_font() As System.Drawing.Font Implements UI_General.IMyControl.p_font
        Get
            Return Font
        End Get
        Set(ByVal newValue As System.Drawing.Font)
            Font = newValue
            OnFontSet()
        End Set
    End Property
    ''' <summary>
    ''' Updates the render info's font and flags, recalculates heights through OnFontSet, then
    ''' repaints.
    ''' </summary>
    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
        m_RenderInfo.m_font = Font
        m_RenderInfo.ClearFlags()
        OnFontSet()
        Invalidate()
    End Sub
    ''' <summary>
    ''' The font height is stored first because InitializePreferendHeight and UpdatePreferedHeight
    ''' both take it; the preferred height is reset to one line without raising the event, so only
    ''' the later measurement can fire it.
    ''' </summary>
    Sub OnFontSet()
        m_iFontHeight = Font.Height
        m_iPreferedHeight = m_iFontHeight
        m_ft.InitializePreferendHeight(m_iFontHeight)

        m_RenderInfo.m_font = Font
        UpdatePreferedHeight()
    End Sub

#End Region

    ''' <summary>
    ''' Unlike CRencon, navigation here is raised directly and not logged with the macro manager.
    ''' </summary>
    Protected Overridable Sub OnNavigate(ByVal NavType As UI_General.ENavType)
        RaiseEvent Event_Navigate(Me, New UI_General.CEventArgs_Navigate(NavType))
    End Sub
    ''' <summary>
    ''' After the base handling, the Tab, Enter and Escape characters become Tab, Ret and Esc
    ''' navigations; other characters raise nothing.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        Select Case e.KeyChar
            Case ChrW(Keys.Tab)
                OnNavigate(IXTETO.UI_General.ENavType.Tab)
            Case ChrW(Keys.Enter)
                OnNavigate(IXTETO.UI_General.ENavType.Ret)
            Case ChrW(Keys.Escape)
                OnNavigate(IXTETO.UI_General.ENavType.Esc)
        End Select
    End Sub

    Sub Test_Validate(ByVal ua As calc.CUpdateArgs) Implements UI_General.IEditable.Test_Validate
    End Sub

    ''' <summary>
    ''' Setting ORs the bits in; clearing ANDs with the given flags XORed against Integer.MaxValue:
    ''' with m_MyControlFlags at 6 and MyControlFlags at 4, clearing leaves 2.
    ''' </summary>
    Friend Shadows Overridable Sub SetFlags(ByVal MyControlFlags As UI_General.EMyControlFlags, ByVal bState As Boolean) Implements UI_General.IEditable.SetFlags
        If bState = True Then
            m_MyControlFlags = m_MyControlFlags Or MyControlFlags
        Else
            m_MyControlFlags = m_MyControlFlags And (MyControlFlags Xor Integer.MaxValue)
        End If
    End Sub

    Protected Overridable Sub OnLink(ByVal e As CEventArgs_Link)
        RaiseEvent Event_Link(Me, e)
    End Sub
    Protected Sub OnEditFinished(ByVal e As IXTETO.UI_General.CEventArgs_EditFinished)
        RaiseEvent EditFinsihed(Me, e)
    End Sub

    Friend ReadOnly Property p_iPreferedWidth() As Integer
        Get
            Return m_ft.p_iPreferedWidth
        End Get
    End Property

#Region "Layout"
    Private m_MyControlFlags As Integer = 0
    ''' <summary>
    ''' -1 only until the constructor's OnFontSet sets it to the font height.
    ''' </summary>
    Private m_iPreferedHeight As Integer = -1

    ''' <summary>
    ''' Base handling runs first, then the preferred height is measured at the new size, which can
    ''' raise Event_PreferredHeightChanged.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)
        UpdatePreferedHeight()
    End Sub
#End Region
    Private m_context As Object
    Friend Event Event_CalculationInvalidated As UI_General.EventType_CalculationInvalidated Implements UI_General.IMyControl.Event_CalculationInvalidated

    Private m_CmdManagerRepository As UI_Commands.CCmdManager_Repository
    ''' <summary>
    ''' Stores the repository, then calls the overridable hook so derived labels can react; the hook
    ''' is empty here.
    ''' </summary>
    Public Sub SetCmdManamgerReposotory(ByVal cmr As UI_Commands.CCmdManager_Repository) Implements UI_General.IMyControl.SetCmdManamgerReposotory
        m_CmdManagerRepository = cmr
        Event_CmdManamgerReposotoryChanged()
    End Sub
    Public Overridable Sub Event_CmdManamgerReposotoryChanged()
    End Sub
    Public Overridable ReadOnly Property p_bIsOkToUpdate() As Boolean Implements UI_General.IMyControl.p_bIsOkToUpdate
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Check-state text is the plain Text, while p_sStraightText asks the layout for a single-line
    ''' version.
    ''' </summary>
    Public ReadOnly Property p_sCheckStateText() As String Implements UI_General.IMyControl.p_sCheckStateText
        Get
            Return Text
        End Get
    End Property
    Public ReadOnly Property p_sStraightText() As String
        Get
            Return m_ft.GetSingleLineStraightTextVersion
        End Get
    End Property
    ''' <summary>
    ''' Tears down the render info after the base teardown.
    ''' </summary>
    Public Overrides Sub DoTearDown()
        MyBase.DoTearDown()
        TearDownValue(m_RenderInfo)
    End Sub
    Public Sub ProtectCurrentValue() Implements UI_General.IMyControl.ProtectCurrentValue
    End Sub

    Public Sub ReinstateProtectedValue() Implements UI_General.IMyControl.ReinstateProtectedValue
    End Sub

    Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As EOffset)
        MyBase.Rennder(g, offset)
        ' As in CRencon.Rennder, the origin moves to the label's location for EOffset.Location and
        ' is moved back at the end.
        If offset = EOffset.Location Then
            g.TranslateTransform(Location.X, Location.Y, System.Drawing.Drawing2D.MatrixOrder.Prepend)
        End If


        Dim r As New Rectangle(0, 0, Width, Height)

        ' The caller's clip is saved and restored after layout, so the text is clipped to the
        ' label's bounds without changing the clip for the caller's later drawing.
        Dim region As Region = g.Clip
        g.SetClip(r)

        gAssert(m_iFontHeight > 0, "")
        ' Lays out and draws the text with the current brush across the full control width.
        m_ft.LayoutText(g, True, Font, m_iFontHeight, m_brush, 0, 0, Width, 0, 0)
        g.Clip = region

        If offset = EOffset.Location Then
            g.TranslateTransform(-Location.X, -Location.Y, System.Drawing.Drawing2D.MatrixOrder.Prepend)
        End If
    End Sub

    Public Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As UI_Page.EChanged) As ETryOpenResult Implements UI_General.IMyControl.UpdateDesign_try
        Return ETryOpenResult.OK
    End Function


    ''' <summary>
    ''' Reads always return an empty string and writes are discarded.
    ''' </summary>
    Public Property p_sTypedFormat() As String Implements UI_General.IMyControl.p_sTypedFormat
        Get
            Return ""
        End Get
        Set(ByVal Value As String)
        End Set
    End Property


End Class
End Namespace
