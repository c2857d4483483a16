' Implements an image-only button that shows a picture from a CBitmapList chosen by two things:
' whether it is pressed and whether the pointer is over it. Each mouse handler updates m_bPressed
' and capture, recomputes m_ButtonPressOverState, repaints, and then calls the base handler so
' that its mouse events still fire. Subclasses can change which picture each state uses by
' overriding ButtonOverState_to_ImageIndex.
Option Strict On
Option Explicit On 
Imports IXTETO.UI_Page
Imports System.Windows.Forms

Namespace general

    Friend Class CPureGraphicBtn
        Inherits CMargined

        ''' <summary>
        ''' FocusPolicy decides whether a press calls FocusOn.
        ''' </summary>
        Friend Sub New(ByVal FocusPolicy As EFocusPolicy)
            MyBase.New()
            m_FocusPolicy = FocusPolicy
            ResizeRedraw = True
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
            Cursor = Cursors.Default

        End Sub

        ''' <summary>
        ''' By default the enum value is used directly as the image index, so picture n is shown for
        ''' the state whose value is n.
        ''' </summary>
        Protected Friend Overridable Function ButtonOverState_to_ImageIndex(ByVal ButtonPressOverState As EButtonPressOverState) As Integer
            Return CInt(ButtonPressOverState)
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim iImage As Integer
            Dim r As Size = c_ImageList.p_Size

            iImage = ButtonOverState_to_ImageIndex(m_ButtonPressOverState)

            e.Graphics.CompositingQuality = Drawing.Drawing2D.CompositingQuality.HighQuality
            e.Graphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.None
            e.Graphics.CompositingMode = Drawing.Drawing2D.CompositingMode.SourceOver

            ' Draws at the origin at the list's width and height, without scaling to the control.
            ' p_ImageList is read without a check, so it has to be set before the first paint.
            e.Graphics.DrawImage(c_ImageList.Item(iImage), 0, 0, c_ImageList.p_iWidth, c_ImageList.p_iHeight)
            Return
        End Sub

        Private c_ImageList As CBitmapList
        Friend Property p_ImageList() As CBitmapList
            Get
                Return c_ImageList
            End Get
            Set(ByVal NewList As CBitmapList)
                c_ImageList = NewList
                Invalidate()
            End Set
        End Property


        ''' <summary>
        ''' Any mouse button counts as a press, because OnMouseDown sets m_bPressed without checking
        ''' which button was pressed.
        ''' </summary>
        Private Sub UpdateMousePressState(ByVal e As System.Windows.Forms.MouseEventArgs)
            If m_bPressed Then
                If IsLocalPointControl(e.X, e.Y) Then
                    m_ButtonPressOverState = EButtonPressOverState.PressedOver
                Else
                    m_ButtonPressOverState = EButtonPressOverState.PressedOff
                End If
            Else
                If IsLocalPointControl(e.X, e.Y) Then
                    m_ButtonPressOverState = EButtonPressOverState.UnpressedOver
                Else
                    m_ButtonPressOverState = EButtonPressOverState.UnpressedOff
                End If
            End If
        End Sub


        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            UpdateMousePressState(e)
            ' Capture is taken when the pointer is over the button, so the move that leaves it
            ' still arrives and repaints the Off state. Outside, capture is released unless a
            ' press is held.
            If IsLocalPointControl(e.X, e.Y) Then
                If Not Me.Capture Then Me.Capture = True
            Else
                If Not m_bPressed Then Me.Capture = False
            End If
            Invalidate()
            MyBase.OnMouseMove(e)
        End Sub


        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            ' Cleared before the update so the state ends as UnpressedOver or UnpressedOff.
            m_bPressed = False
            UpdateMousePressState(e)
            If Me.Capture Then Me.Capture = False

            Invalidate()
            MyBase.OnMouseUp(e)
        End Sub

        Friend Function IsLocalPointControl(ByVal x As Integer, ByVal y As Integer) As Boolean
            If x < 0 Or x > Width Then Return False
            If y < 0 Or y > Height Then Return False
            Return True
        End Function

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            ' Set before the update so the state becomes PressedOver.
            m_bPressed = True
            UpdateMousePressState(e)
            Me.Capture = True
            If m_FocusPolicy = EFocusPolicy.TakesFocus Then FocusOn(Me)
            Invalidate()
            MyBase.OnMouseDown(e)
        End Sub


        Dim m_zIcons As New Collection()
        Dim m_ButtonPressOverState As EButtonPressOverState = EButtonPressOverState.UnpressedOff
        Dim m_bPressed As Boolean = False
        Dim m_FocusPolicy As EFocusPolicy = EFocusPolicy.TakesFocus

    End Class

End Namespace
