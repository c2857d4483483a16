Namespace UI_Tabbed
    ''' <summary>
    ''' One page of a tab strip: its control, title, key and the header rectangle the strip lays out.
    ''' </summary>
    Friend Class WTab
        Private m_tabsParent As UI_General.WTabControl
        Private m_control As Control
        Private m_sTitle As String
        Private m_sKey As String
        Private m_rect As Rectangle
        Friend tag As Object
        Private m_bFade As Boolean = False
        Private m_colorFadeTop As Color
        Private m_colorFadeBottom As Color

        Sub New(ByVal tabsParent As UI_General.WTabControl, ByVal c As Control, ByVal sTitle As String, ByVal sKey As String)
            m_tabsParent = tabsParent
            m_control = c
            m_sTitle = sTitle
            m_sKey = sKey
        End Sub

        Friend ReadOnly Property p_control() As Control
            Get
                Return m_control
            End Get
        End Property

        Friend ReadOnly Property p_sTitle() As String
            Get
                Return m_sTitle
            End Get
        End Property

        Friend ReadOnly Property p_sKey() As String
            Get
                Return m_sKey
            End Get
        End Property

        Friend Property p_width() As Integer
            Get
                Return m_rect.Width
            End Get
            Set(ByVal value As Integer)
                m_rect.Width = value
            End Set
        End Property

        Friend ReadOnly Property p_rect() As Rectangle
            Get
                Return m_rect
            End Get
        End Property

        Friend Sub SetLeftTopHeight(ByVal iLeft As Integer, ByVal iTop As Integer, ByVal iHeight As Integer)
            m_rect = New Rectangle(iLeft, iTop, m_rect.Width, iHeight)
        End Sub

        ''' <summary>
        ''' A changed title is redrawn at the parent's next layout, and in a WTabs the page is named
        ''' again after it. An empty one (a table's tab not yet shown has no name) leaves the title
        ''' the tab was made with.
        ''' </summary>
        Friend Sub EnsureTitle(ByVal sTitle As String)
            If sTitle <> "" AndAlso m_sTitle <> sTitle Then
                m_sTitle = sTitle
                If TypeOf m_tabsParent Is WTabs Then DirectCast(m_tabsParent, WTabs).RenameTabWin(Me)
                If m_tabsParent IsNot Nothing Then
                    m_tabsParent.Reformat()
                    m_tabsParent.Invalidate()
                End If
            End If
        End Sub

        ''' <summary>
        ''' The header is filled with a fade from the top colour to the bottom one.
        ''' </summary>
        Friend Sub SetColorMode(ByVal colorTop As Color, ByVal colorBottom As Color)
            m_bFade = True
            m_colorFadeTop = colorTop
            m_colorFadeBottom = colorBottom
        End Sub

        ''' <summary>
        ''' Draws the header: a raised frame open at the bottom, then the title 6 pixels in.
        ''' </summary>
        Friend Sub Render(ByVal g As Graphics, ByVal f As Font)
            Dim r As Rectangle = m_rect
            If m_bFade AndAlso r.Width > 0 AndAlso r.Height > 0 Then
                Using br As New Drawing2D.LinearGradientBrush(r, m_colorFadeTop, m_colorFadeBottom, Drawing2D.LinearGradientMode.Vertical)
                    g.FillRectangle(br, r)
                End Using
            End If
            g.DrawLine(SystemPens.ButtonHighlight, r.Left, r.Bottom, r.Left, r.Top)
            g.DrawLine(SystemPens.ButtonHighlight, r.Left, r.Top, r.Right - 1, r.Top)
            g.DrawLine(SystemPens.ButtonShadow, r.Right - 1, r.Top, r.Right - 1, r.Bottom)
            g.DrawString(m_sTitle, f, SystemBrushes.ControlText, r.Left + 6, r.Top + 2)
        End Sub
    End Class
End Namespace
