' Wraps an IRenderer in a margined control: painting, data setting and preferred-height
' calculation are handed to the renderer, together with one CRenderInfo kept in step with the
' control's font and colors. Mouse wheel turns and command keys become Navigation values; each
' navigation is logged with the macro manager and then raised as Event_Navigate, and a logged
' "Navigate" act replays through DoAct. Preferred-height changes reported by the renderer are
' raised again as this control's own event.
Namespace general
Friend Class CRencon
    Inherits UI_Page.CMargined

    Public Event Event_PreferredHeightChanged As EventType_NoArgs

    ''' <summary>
    ''' Built with this control as its argument and passed to every renderer call; SetUpRenderInfo
    ''' keeps its font and colors current.
    ''' </summary>
    Private m_RenderInfo As New CRenderInfo(Me)
    Private m_bClickFocus As Boolean = True

    ''' <summary>
    ''' Base teardown runs first, then the render info and the renderer are torn down and their
    ''' fields cleared.
    ''' </summary>
    Public Overrides Sub DoTearDown()
        MyBase.DoTearDown()
        TearDownValue(m_RenderInfo)
        m_RenderInfo = Nothing
        TearDownValue(m_renderer)
        m_renderer = Nothing
    End Sub
    Protected WithEvents m_renderer As IRenderer

    Public ReadOnly Property p_sCheckStateText() As String
        Get
            Return m_renderer.GetSingleLineStraightTextVersion
        End Get
    End Property


    Public Event Event_Navigate As UI_General.EventType_Navigate
    ''' <summary>
    ''' The act is logged under p_sWinName before the event is raised, so a macro can replay the
    ''' same navigation through DoAct.
    ''' </summary>
    Protected Sub OnNavigate(ByVal Nav As UI_general.Navigation)
        Dim e As New UI_General.CEventArgs_Navigate(Nav)
        IXTETO.Macro.Macro.g_MacroManager.AddActorAct(p_sWinName, "Navigate", New IXTETO.Macro.CActArg_Navigate(e))
        RaiseEvent Event_Navigate(Me, e)
    End Sub
    ''' <summary>
    ''' A "Navigate" act must carry a CActArg_Navigate, or CType throws InvalidCastException; that
    ''' act returns "" after raising the navigation, and every other id goes to the base class.
    ''' </summary>
    Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
        DoAct = ""
        Select Case idAct
            Case "Navigate"
                With CType(arg, IXTETO.Macro.CActArg_Navigate)
                    OnNavigate(.m_Nav)
                End With
            Case Else
                DoAct = MyBase.DoAct(idAct, arg, bufferAck)
        End Select
    End Function
    ''' <summary>
    ''' For EOffset.Location the origin is moved to the control's location so the renderer can still
    ''' draw from (0,0), and the opposite translation afterwards returns g to the caller unchanged.
    ''' Unlike OnPaint, the full Width and Height are passed rather than the display rectangle.
    ''' </summary>
    Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As EOffset)
        MyBase.Rennder(g, offset)

        If offset = EOffset.Location Then
            g.TranslateTransform(Location.X, Location.Y, Drawing2D.MatrixOrder.Prepend) 'set origin to current location
        End If

        m_renderer.Rennder(g, New Point(0, 0), New Size(Width, Height), m_RenderInfo)

        If offset = EOffset.Location Then
            g.TranslateTransform(-Location.X, -Location.Y, Drawing2D.MatrixOrder.Prepend)
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' A delta that maps to ENavType.None raises nothing; the base still receives the wheel
        ' event either way.
        Dim Nav As UI_General.Navigation = IXTETO.UI_General.Navigation.FromMouseWheelDelta(e.Delta)
        If Nav.m_NavType <> IXTETO.UI_General.ENavType.None Then
            OnNavigate(Nav)
        End If
        MyBase.OnMouseWheel(e)
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Keys the base already handled never become navigation; any other key that maps to a
        ' navigation is consumed by returning True.
        If MyBase.ProcessCmdKey(msg, keyData) = True Then Return True
        Dim navigation As UI_General.Navigation = IXTETO.UI_General.Navigation.Make(keyData)
        If navigation.m_NavType <> IXTETO.UI_General.ENavType.None Then
            OnNavigate(navigation)
            Return True
        End If
        Return False
    End Function

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        MyBase.OnGotFocus(e)
    End Sub
    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        MyBase.OnLostFocus(e)
    End Sub

    Public Property p_bIsClickFocus() As Boolean
        Get
            Return m_bClickFocus
        End Get
        Set(ByVal Value As Boolean)
            m_bClickFocus = Value
        End Set
    End Property

    Protected Overridable Sub OnPreferredHeightChanged(ByVal e As System.EventArgs)
        RaiseEvent Event_PreferredHeightChanged(Me, e)
    End Sub

    Sub New(ByVal Renderer As IRenderer)
        ' m_RenderInfo already exists here because field initializers run before the constructor
        ' body.
        m_renderer = Renderer
        SetUpRenderInfo()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The renderer is given the display rectangle's location and size rather than the full
        ' control bounds, so the margin area is left out.
        m_renderer.Rennder(e.Graphics, DisplayRectangle.Location, DisplayRectangle.Size, m_RenderInfo)
        MyBase.OnPaint(e)
    End Sub
    Private Sub SetUpRenderInfo()
        ' Called from the constructor and from every font or color change, so the shared render
        ' info follows the control's current font and colors.
        m_RenderInfo.m_font = Font
        m_RenderInfo.p_BackColor = BackColor
        m_RenderInfo.p_ForeColor = ForeColor
    End Sub
    Protected Overloads Overrides Sub OnFontChanged(ByVal e As EventArgs)
        SetUpRenderInfo()
        ' A new font changes the measured content, so the preferred height is recalculated at the
        ' current display width.
        Using gFont As Graphics = CreateGraphics()
            m_renderer.CalculatePreferedHeight(gFont, DisplayRectangle.Width, m_RenderInfo)
        End Using
        MyBase.OnFontChanged(e)
    End Sub
    Protected Overrides Sub OnBackColorChanged(ByVal e As System.EventArgs)
        SetUpRenderInfo()
        MyBase.OnBackColorChanged(e)
    End Sub
    Protected Overrides Sub OnForeColorChanged(ByVal e As EventArgs)
        SetUpRenderInfo()
        MyBase.OnForeColorChanged(e)
    End Sub
    Friend Sub SetData(ByVal value As Object)
        ' CreateGraphics can fail, as over a remote desktop connection; in that case the value is
        ' not passed to the renderer at all.
        Dim g As Graphics = Nothing
        Try
            g = CreateGraphics()
        Catch ex As Exception
            'remote desktop connection will cause access denied.
        End Try
        If Not g Is Nothing Then
            Try
                m_renderer.SetData(value, g, DisplayRectangle.Width, m_RenderInfo)
            Finally
                g.Dispose()
            End Try
        End If
    End Sub
    Friend ReadOnly Property p_iPreferredHeight() As Integer
        Get
            ' Adds the space outside the display rectangle to the renderer's content height:
            ' Height 30 with a display height of 26 and a renderer height of 40 gives 44.
            Return Height - DisplayRectangle.Height + m_renderer.p_iPreferredHeight
        End Get
    End Property

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        ' The new display width goes into the renderer's height calculation before the base resize
        ' handling runs.
        Using gResize As Graphics = CreateGraphics()
            m_renderer.CalculatePreferedHeight(gResize, DisplayRectangle.Width, m_RenderInfo)
        End Using
        MyBase.OnResize(e)
    End Sub
    Private Sub m_renderer_Event_PreferredHeightChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_renderer.Event_PreferredHeightChanged
        OnPreferredHeightChanged(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' MyBase.OnMouseDown is not called, so the MouseDown event isn't raised; the only effect
        ' is taking focus when p_bIsClickFocus is True.
        If m_bClickFocus = True Then
            FocusOn(Me)
        End If

    End Sub
    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Reporting Tab as an input key keeps it from being used for focus movement, so Tab
        ' reaches this control's own key handling.
        If keyData = Keys.Tab Then Return True
        Return MyBase.IsInputKey(keyData)
    End Function
End Class
End Namespace
