' Implements a hand-drawn bitmap push button on a WBox. It paints one picture from a CBitmapList,
' centred and at 60% opacity when disabled, inside an optional one-pixel ring and a raised or
' sunken edge chosen by p_GraphicState. The mouse handlers follow a left press through
' m_bMouseDown and capture: Sunk while the pressed pointer is over the button, Proud when hovering
' or dragged off, and Flat after the pointer leaves. A release that ends such a press records an
' "Event_Click" act with g_MacroManager and then raises Evant_Clicked; DoAct replays the act by
' raising the event alone. Autosizing goes through SetSize and is recomputed by EnsureAutoSize
' when the margin, ring, style, list or autosize flag changes.
Option Strict On
Option Explicit On 
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports IXTETO.UI_Page
Imports IXTETO.Macro


Namespace general

    Friend Class WBtn
        Inherits WBox

        ''' <summary>
        ''' Raised by OnClicked for both live releases and replayed acts.
        ''' </summary>
        Friend Event Evant_Clicked As EventType_NoArgs


        Overloads Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
        End Sub
        Overloads Overrides Sub ClearWinName()
            MyBase.ClearWinName()
        End Sub


        Protected Sub OnClicked()
            RaiseEvent Evant_Clicked(Me, New EventArgs)
        End Sub

        ''' <summary>
        ''' SizeToBitmap adds the whole margin to each dimension: the default 4 around a 20 by 20
        ''' picture gives 24 by 24.
        ''' </summary>
        Friend Property p_iMargin() As Integer
            Get
                Return m_iMargin
            End Get
            Set(ByVal Value As Integer)
                m_iMargin = Value
                EnsureAutoSize()
                Invalidate()
            End Set

        End Property
        ''' <summary>
        ''' Shared by the setters so the size follows layout changes, but only while autosizing is
        ''' on.
        ''' </summary>
        Private Sub EnsureAutoSize()
            If m_bAutoSize Then SizeToBitmap()
        End Sub

        ''' <summary>
        ''' A zero value falls back to the bitmap list's size when rendering. A nonzero width makes
        ''' SizeToBitmap use both fixed values.
        ''' </summary>
        Friend Sub SetBitmapRenderSize(ByVal iWidth As Integer, ByVal iHeight As Integer)
            m_iFixedRenderWidth = iWidth
            m_iFixedRenderHight = iHeight
            If p_bIsAutoSized Then SizeToBitmap()
        End Sub

        ''' <summary>
        ''' The zero case reads m_BitMapList; OnPaint calls this only inside its null check.
        ''' </summary>
        Friend ReadOnly Property p_iBitmapRenderWidth() As Integer
            Get
                If m_iFixedRenderWidth = 0 Then
                    Return m_BitMapList.p_iWidth
                Else
                    Return m_iFixedRenderWidth
                End If
            End Get
        End Property

        Friend ReadOnly Property p_iBitmapRenderHeight() As Integer
            Get
                If m_iFixedRenderHight = 0 Then
                    Return m_BitMapList.p_iHeight
                Else
                    Return m_iFixedRenderHight
                End If
            End Get

        End Property

        ''' <summary>
        ''' Setting True resizes immediately; False keeps the current size.
        ''' </summary>
        Friend Property p_bIsAutoSized() As Boolean
            Get
                Return m_bAutoSize
            End Get
            Set(ByVal Value As Boolean)
                m_bAutoSize = Value
                EnsureAutoSize()
            End Set
        End Property

        ''' <summary>
        ''' Uses the fixed size first, then the list's size. With neither, the -1 height makes the
        ''' method leave the size unchanged.
        ''' </summary>
        Friend Sub SizeToBitmap()
            'resize the control to exactly enclose the Bitmap
            Dim mySize As Size
            If m_iFixedRenderWidth <> 0 Then
                mySize.Height = m_iFixedRenderHight + m_iMargin
                mySize.Width = m_iFixedRenderWidth + m_iMargin
            ElseIf (Not (m_BitMapList Is Nothing)) Then
                mySize.Height = m_BitMapList.p_iHeight + m_iMargin
                mySize.Width = m_BitMapList.p_iWidth + m_iMargin
            Else
                mySize.Height = -1
            End If
            ' A ring adds one pixel per dimension: a 16 by 16 list with margin 4, ringed, gives 21
            ' by 21.
            If mySize.Height > 0 Then
                If p_bIsRinged Then
                    mySize.Width += 1
                    mySize.Height += 1
                End If
                Me.SetSize(mySize)
            End If
        End Sub

        ''' <summary>
        ''' Changes the existing pen's colour, then repaints.
        ''' </summary>
        Friend Property p_colorRing() As Color
            Get
                Return m_penRing.Color
            End Get
            Set(ByVal Value As Color)
                m_penRing.Color = Value
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Recomputes the autosized size because the ring adds a pixel, then repaints.
        ''' </summary>
        Friend Property p_bIsRinged() As Boolean
            Get
                Return m_bIsRinged
            End Get
            Set(ByVal Value As Boolean)
                m_bIsRinged = Value
                EnsureAutoSize()
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Each assignment repaints, so the mouse handlers only need to set the state.
        ''' </summary>
        Friend Property p_GraphicState() As EButtonState
            Get
                Return m_ButtonState
            End Get
            Set(ByVal Value As EButtonState)
                m_ButtonState = Value
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' The handlers act only on Popup and Flat; any other value reaches their Case Else
        ''' branches.
        ''' </summary>
        Friend Property p_style() As FlatStyle
            Get
                Return m_style
            End Get
            Set(ByVal Value As FlatStyle)
                m_style = Value
                EnsureAutoSize()
                Me.Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Selects the picture OnPaint draws. If the item is Nothing, only the background and edges
        ''' are painted.
        ''' </summary>
        Private m_iBmpIndex As Integer = 0
        Private m_BitMapList As CBitmapList

        ''' <summary>
        ''' Assigning a list autosizes but does not repaint by itself.
        ''' </summary>
        Friend Property p_BitmapList() As CBitmapList
            Get
                Return m_BitMapList
            End Get
            Set(ByVal Value As CBitmapList)
                m_BitMapList = Value
                EnsureAutoSize()
            End Set
        End Property

        Friend Property p_ImageIndex() As Integer
            Get
                Return m_iBmpIndex
            End Get
            Set(ByVal Value As Integer)
                m_iBmpIndex = Value
                Invalidate()
            End Set
        End Property


        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Keeps ForeColor equal to BackColor after each back colour change.
        ''' </summary>
        Public Overrides Sub OnBackColorChanged()
            MyBase.OnBackColorChanged()
            ForeColor = BackColor
        End Sub

        Dim m_ButtonState As EButtonState = EButtonState.Flat
        ''' <summary>
        ''' Nothing gives the enum's zero value until a mouse event sets it.
        ''' </summary>
        Dim m_mps As EMousePressState = Nothing
        Dim m_penLight As New Pen(Color.White, 1)
        Dim m_penDark As New Pen(Color.Black, 1)
        Dim m_penRing As New Pen(Color.Black, 1)
        Dim m_style As FlatStyle = FlatStyle.Popup
        Dim m_bIsTransparent As Boolean = False
        Dim m_bAutoSize As Boolean = False
        Dim m_bIsRinged As Boolean = False
        Dim m_iFixedRenderWidth As Integer = 0
        Dim m_iFixedRenderHight As Integer = 0
        Dim m_iMargin As Integer = 4

        ''' <summary>
        ''' Paints in order: background, picture, ring, then bevel, so the edges lie over the
        ''' picture.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)

            Dim brush As New System.Drawing.SolidBrush(BackColor)
            e.Graphics.FillRectangle(brush, DisplayRectangle)
            brush.Dispose()

            e.Graphics.CompositingQuality = CompositingQuality.HighQuality
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

            Dim xRight, xLeft, yTop, yBottom As Integer

            If Not m_BitMapList Is Nothing Then
                Dim iW As Integer = p_iBitmapRenderWidth
                Dim iH As Integer = p_iBitmapRenderHeight

                'determine which subpicture is active
                Dim bmp As Bitmap = m_BitMapList.Item(m_iBmpIndex)
                If Not bmp Is Nothing Then
                    ' The alpha row of the matrix scales opacity to 1 when enabled and 0.6 when
                    ' disabled, leaving red, green and blue unchanged.
                    Dim fEnabledModulator As Single = 0
                    If Enabled Then
                        fEnabledModulator = 1
                    Else
                        fEnabledModulator = 0.6F
                    End If

                    Dim values As Single()()
                    values = New Single()() _
                    {New Single() {1, 0, 0, 0, 0}, _
                    New Single() {0, 1, 0, 0, 0}, _
                    New Single() {0, 0, 1, 0, 0}, _
                    New Single() {0, 0, 0, fEnabledModulator, 0}, _
                    New Single() {0, 0, 0, 0, 1}}

                    Dim cm As New ColorMatrix(values)

                    Dim iaAttributes As New ImageAttributes()
                    iaAttributes.SetColorMatrix(cm, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)

                    e.Graphics.CompositingMode = CompositingMode.SourceOver


                    ' Centres the scaled picture using CInt, which rounds halves to even: a
                    ' 21-wide face with a 16-wide picture gives (21-16)/2 = 2.5, drawn at x = 2.
                    e.Graphics.DrawImage(bmp, New Rectangle(CInt((DisplayRectangle.Width - iW) / 2), CInt((DisplayRectangle.Height - iH) / 2), iW, iH), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, iaAttributes)
                    iaAttributes.Dispose()

                End If
            End If


            ' Right and Bottom lie one past the last pixel, so subtracting 1 keeps the lines on
            ' the control.
            yBottom = DisplayRectangle.Bottom - 1
            yTop = DisplayRectangle.Top
            xLeft = DisplayRectangle.Left
            xRight = DisplayRectangle.Right - 1

            ' The ring takes the outermost pixel on each side; the bevel is then drawn one pixel
            ' further in.
            If Me.p_bIsRinged Then
                e.Graphics.DrawLine(m_penRing, xLeft, yBottom, xLeft, yTop)
                e.Graphics.DrawLine(m_penRing, xLeft, yTop, xRight, yTop)

                e.Graphics.DrawLine(m_penRing, xRight, yTop, xRight, yBottom)
                e.Graphics.DrawLine(m_penRing, xRight, yBottom, xLeft, yBottom)

                ' adjust corners for emboss inside Ring
                xLeft += 1
                xRight -= 1
                yTop += 1
                yBottom -= 1
            End If

            ' Proud draws light top and left edges with dark bottom and right edges; Sunk reverses
            ' them; Flat draws no edge.
            Select Case m_ButtonState
                Case EButtonState.Proud
                    e.Graphics.DrawLine(m_penLight, xLeft, yBottom, xLeft, yTop)
                    e.Graphics.DrawLine(m_penLight, xLeft, yTop, xRight, yTop)

                    e.Graphics.DrawLine(m_penDark, xRight, yTop, xRight, yBottom)
                    e.Graphics.DrawLine(m_penDark, xRight, yBottom, xLeft, yBottom)
                Case EButtonState.Sunk
                    e.Graphics.DrawLine(m_penDark, xLeft, yBottom, xLeft, yTop)
                    e.Graphics.DrawLine(m_penDark, xLeft, yTop, xRight, yTop)

                    e.Graphics.DrawLine(m_penLight, xRight, yTop, xRight, yBottom)
                    e.Graphics.DrawLine(m_penLight, xRight, yBottom, xLeft, yBottom)

            End Select

        End Sub

        ''' <summary>
        ''' Left button only: DownOn inside the bounds, DownOff outside them; any other button gives
        ''' None.
        ''' </summary>
        Private Sub UpdateMousePressState(ByVal e As System.Windows.Forms.MouseEventArgs)
            If e.Button = MouseButtons.Left Then
                If IsLocalPointControl(e.X, e.Y) Then
                    m_mps = EMousePressState.DownOn
                Else
                    m_mps = EMousePressState.DownOff
                End If
            Else
                m_mps = EMousePressState.None
            End If
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)

            UpdateMousePressState(e)

            ' Capture is taken on each move so that moves still arrive once the pointer is
            ' outside; the hover branch below releases it there.
            If Not (Me.Capture) Then Me.Capture = True

            ' During a press that began here, dragging off shows Proud and coming back shows Sunk.
            If e.Button = MouseButtons.Left And m_bMouseDown Then
                Select Case m_style
                    Case FlatStyle.Popup, FlatStyle.Flat
                        Select Case m_mps
                            Case EMousePressState.DownOff
                                p_GraphicState = EButtonState.Proud
                            Case EMousePressState.DownOn
                                p_GraphicState = EButtonState.Sunk
                            Case EMousePressState.None
                                gStop()
                        End Select
                    Case Else
                        gStop()
                End Select
            Else
                ' Without a press, leaving the bounds releases capture and returns the face to
                ' Flat.
                Select Case m_style
                    Case FlatStyle.Flat, FlatStyle.Popup
                        If IsLocalPointControl(e.X, e.Y) Then
                            p_GraphicState = EButtonState.Proud
                        Else
                            Capture = False
                            p_GraphicState = EButtonState.Flat
                        End If
                    Case Else
                        System.Diagnostics.Debugger.Break()
                End Select

            End If


        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)

            UpdateMousePressState(e)

            ' Capture ends on any release.
            If Me.Capture Then Me.Capture = False

            Select Case m_style
                Case FlatStyle.Flat, FlatStyle.Popup
                    If IsLocalPointControl(e.X, e.Y) Then
                        p_GraphicState = EButtonState.Proud
                    Else
                        p_GraphicState = EButtonState.Flat
                    End If
                Case Else
                    gStop()
            End Select

            ' Fires for every release that ends a press begun here, inside or outside the bounds.
            ' The act is recorded before the event is raised, and the flag is cleared so a release
            ' with no press does nothing.
            If m_bMouseDown Then
                g_MacroManager.AddActorAct(p_sWinName, "Event_Click", False, Nothing)
                OnClicked()
                m_bMouseDown = False
            End If

        End Sub

        ''' <summary>
        ''' Event_Click raises the event without recording it or changing the drawn state, and
        ''' returns an empty string. Other ids go to the base.
        ''' </summary>
        Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
            Dim retStr As String = ""
            Select Case idAct

                Case "Event_Click"
                    OnClicked()

                Case Else
                    retStr = MyBase.DoAct(idAct, arg, bufferAck)

            End Select
            Return retStr
        End Function

        ''' <summary>
        ''' The bounds are inclusive: x equal to Width counts as inside.
        ''' </summary>
        Friend Function IsLocalPointControl(ByVal x As Integer, ByVal y As Integer) As Boolean
            If x < 0 Or x > Width Then Return False
            If y < 0 Or y > Height Then Return False
            Return True
        End Function

        ''' <summary>
        ''' The body is empty, so the base OnClick is not called from here; clicks are reported
        ''' through Evant_Clicked on release.
        ''' </summary>
        Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        End Sub

        ''' <summary>
        ''' Set by a left press and cleared when the release raises the click.
        ''' </summary>
        Dim m_bMouseDown As Boolean = False

        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            UpdateMousePressState(e)
            ' There is no focus step: bOK stays True, so every left press captures, sinks the face
            ' and arms the click.
            Dim bOK As Boolean = True
            If bOK AndAlso e.Button = MouseButtons.Left Then
                Capture = True
                Select Case m_style
                    Case FlatStyle.Popup
                        p_GraphicState = EButtonState.Sunk
                    Case FlatStyle.Flat
                        p_GraphicState = EButtonState.Sunk
                    Case Else
                        gStop()
                End Select
                m_bMouseDown = True
            End If
        End Sub

    End Class


End Namespace
