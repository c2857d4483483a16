' Text renderers that implement IRenderer: an abstract base with do-nothing defaults, a wrapping
' text layout that handles inline links, a variant of it that stores its own position and size,
' and a plain single-line renderer. For CTextLayout, text is set either with an immediate layout
' or without one. After that, every measure, draw, hover or click runs a full layout through a new
' CTextRender, which writes the working width and preferred size back into the instance. Links are
' written inline as |target|text|, and any bar in the text flags it as holding links. The
' unformatted setters mark the height -1, and the height getter asserts it is non-negative, so a
' layout must run between them.
Namespace general

#Region "CTextFormattingRendereable"
    ''' <summary>
    ''' Subclasses must supply Rennder, IsRenderableValueTheSame and
    ''' GetSingleLineStraightTextVersion. Every other member defaults to doing nothing: no data is
    ''' stored, no height is computed, the mouse handlers return False or Nothing, and p_bIsEmpty is
    ''' False.
    ''' </summary>
    Friend MustInherit Class CRenderer
        Implements IRenderer

        'events
        Public Event Event_Link As EventType_Link Implements IRenderer.Event_Link
        Public Event Event_PreferredHeightChanged As EventType_NoArgs Implements IRenderer.Event_PreferredHeightChanged

        Protected Overridable Sub OnPreferredHeightChanged(ByVal e As EventArgs)
            RaiseEvent Event_PreferredHeightChanged(Me, e)
        End Sub

        'members
        Protected m_iPrefferedHeight As Integer = 0

        'properties
        Public Overridable ReadOnly Property p_bIsEmpty() As Boolean Implements IRenderer.p_bIsEmpty
            Get
                ' Any subclass that does not override this is reported as having content.
                Return False
            End Get
        End Property


        Public Overridable ReadOnly Property p_iPreferredHeight() As Integer Implements IRenderer.p_iPreferredHeight
            Get
                Return m_iPrefferedHeight
            End Get
        End Property

        Public Overridable Sub SetData(ByVal value As Object, g As Graphics, iWidth As Integer, RenderInfo As CRenderInfo) Implements IRenderer.SetData
        End Sub

        Public Overridable Sub CalculatePreferedHeight(ByVal g As Graphics, ByVal w As Integer, RenderInfo As CRenderInfo) Implements IRenderer.CalculatePreferedHeight
        End Sub

        Public MustOverride Sub Rennder(ByVal g As Graphics, location As Point, size As Size, RenderInfo As CRenderInfo) Implements IRenderer.Rennder

        Friend Overridable Sub OnLink(ByVal e As CEventArgs_Link)
            RaiseEvent Event_Link(Me, e)
        End Sub

        ''' <summary>
        ''' With no Return statement the function yields False, which reports the click as not
        ''' handled.
        ''' </summary>
        Friend Overridable Function OnMouseDown(e As MouseEventArgs, ByVal g As Graphics, location As Point, size As Size, RenderInfo As CRenderInfo) As Boolean Implements IRenderer.OnMouseDown
        End Function

        Friend Overridable Function OnMouseMove(e As CMouseState, g As Graphics, location As Point, size As Size, RenderInfo As CRenderInfo) As Cursor Implements IRenderer.OnMouseMove
            Return Nothing
        End Function

        Friend Overridable Function OnMouseUp(e As MouseEventArgs, ByVal g As Graphics, location As Point, size As Size, RenderInfo As CRenderInfo) As Cursor Implements IRenderer.OnMouseUp
            Return Nothing
        End Function

        Public MustOverride Function IsRenderableValueTheSame(ByVal value As Object) As Boolean Implements IRenderer.IsRenderableValueTheSame

        Public MustOverride Function GetSingleLineStraightTextVersion() As String Implements IRenderer.GetSingleLineStraightTextVersion

    End Class

#End Region


#Region "CTextLayout_rect"


    ''' <summary>
    ''' A CTextLayout that carries its own position, size and render info, so it can draw itself
    ''' given only a Graphics.
    ''' </summary>
    Friend Class CTextLayout_rect
        Inherits CTextLayout

        Private m_location As Point
        Private m_size As Size
        Private m_bVisible As Boolean = True

        ''' <summary>
        ''' Each instance starts with its own CRenderInfo. The p_RenderInfo setter replaces the
        ''' reference, so later font changes go to whatever object was assigned.
        ''' </summary>
        Private m_RenderInfo As New CRenderInfo

        Public Property Text() As String
            Get
                Return p_sText

            End Get
            Set(ByVal Value As String)
                ' Goes through SetTextUnformatted, so the height becomes -1. Reading
                ' p_iPreferredHeight fails its assert until a layout runs, for example through
                ' Render or CalculatePreferedHeight.
                SetTextUnformatted(Value)
            End Set
        End Property

        Public Property font() As Font
            Get
                Return m_RenderInfo.m_font
            End Get
            Set(ByVal Value As Font)
                m_RenderInfo.m_font = Value
            End Set
        End Property


        Public Property p_RenderInfo() As CRenderInfo
            Get
                Return m_RenderInfo
            End Get
            Set(ByVal Value As CRenderInfo)
                m_RenderInfo = Value
            End Set
        End Property


        Public Sub Render(ByVal g As Graphics)
            ' Only m_size.Width affects wrapping, since CTextLayout.Rennder passes size.Width
            ' alone to LayoutText. Drawing also refreshes the preferred size as a side effect.
            Rennder(g, m_location, m_size, m_RenderInfo)
        End Sub

        Public Property visible() As Boolean
            Get
                Return m_bVisible
            End Get
            Set(ByVal Value As Boolean)
                ' Only the stored flag changes; nothing is laid out or drawn here.
                If m_bVisible <> Value Then
                    m_bVisible = Value
                End If
            End Set
        End Property

        Public Property location() As Point
            Get
                Return m_location
            End Get
            Set(ByVal Value As Point)
                m_location = Value
            End Set
        End Property

        Public Property size() As Size
            Get
                Return m_size
            End Get
            Set(ByVal Value As Size)
                m_size = Value
            End Set
        End Property

#Region "size accessors"

        Public Property Left() As Integer
            Get
                Return m_location.X
            End Get
            Set(ByVal Value As Integer)
                ' Assigning through the field m_location changes the stored Point. Through a
                ' property returning a Point, only a copy would change.
                m_location.X = Value
            End Set
        End Property

        Public ReadOnly Property Right() As Integer
            Get
                ' Right edge is location plus width; for example X=10 and Width=50 gives 60.
                Return m_location.X + m_size.Width
            End Get
        End Property

        Public ReadOnly Property Bottom() As Integer
            Get
                Return m_location.Y + m_size.Height
            End Get
        End Property

        Public Property Top() As Integer
            Get
                Return m_location.Y
            End Get
            Set(ByVal Value As Integer)
                m_location.Y = Value
            End Set
        End Property

        Public Property Width() As Integer
            Get
                Return m_size.Width
            End Get
            Set(ByVal Value As Integer)
                m_size.Width = Value
            End Set
        End Property

        Public Property Height() As Integer
            Get
                Return m_size.Height
            End Get
            Set(ByVal Value As Integer)
                m_size.Height = Value
            End Set
        End Property

#End Region


    End Class

#End Region


#Region "CTextLayout"

    ''' <summary>
    ''' Multi-line renderer whose text may hold |target|text| links. Layout, drawing and hit-testing
    ''' all go through LayoutText.
    ''' </summary>
    Friend Class CTextLayout
        Implements IRenderer

        Enum ENewLine
            Hard
            Soft
        End Enum

        Enum ELinkState
            LinkText
            Normal
        End Enum

        Friend m_bExactPreferedWidth As Boolean = False
        Private m_bContainsLinks As Boolean = False

        Private m_iLenText As Integer
        Private m_sText As String = ""
        Private m_iPreferedHeight As Integer = 0
        Private m_iPreferedWidth As Integer = 0
        ''' <summary>
        ''' -1 means no layout has run yet, so the first EnsureWorkingWidth with any non-negative
        ''' width lays out.
        ''' </summary>
        Private m_iCurrentWorkingWidth As Integer = -1
        Private m_bSingleLine As Boolean = False
        Friend m_bTexdAntiAliased As Boolean
        Private m_bPreferedInvalid As Boolean = True

        Public Event Event_PreferredHeightChanged As EventType_NoArgs Implements IRenderer.Event_PreferredHeightChanged

        Public Event Event_Link As EventType_Link Implements IRenderer.Event_Link


        Private m_TextAllign As ETextAllign = ETextAllign.Left

        'properties
        Public Property p_bTexdAntiAliased() As Boolean
            Get
                Return m_bTexdAntiAliased
            End Get
            Set(ByVal value As Boolean)
                m_bTexdAntiAliased = value
            End Set
        End Property


        Public Property p_TextAllign() As ETextAllign
            Get
                Return m_TextAllign
            End Get
            Set(ByVal Value As ETextAllign)
                m_TextAllign = Value
            End Set
        End Property

        Public Property p_bSingleLine() As Boolean
            Get
                Return m_bSingleLine
            End Get

            Set(ByVal Value As Boolean)
                m_bSingleLine = Value
            End Set
        End Property

        Friend Overridable Sub OnLink(ByVal e As CEventArgs_Link)
            RaiseEvent Event_Link(Me, e)
        End Sub

        ''' <summary>
        ''' Only the left button is handled. The click is hit-tested by laying out without drawing,
        ''' using the same origin and width as Rennder plus the click point. The geometry must match
        ''' the one used to draw, or the point maps to the wrong word.
        ''' </summary>
        Friend Overloads Function OnMouseDown(e As MouseEventArgs, g As Graphics, location As Point, size As Size, RenderInfo As CRenderInfo) As Boolean Implements IRenderer.OnMouseDown
            If e.Button = MouseButtons.Left Then
                Dim LinkText As String = LayoutText(g, False, RenderInfo.m_font, RenderInfo.p_iFontHeight, Nothing, location.X, location.Y, size.Width, e.X, e.Y)


                ' In VB, comparing a string with Nothing treats Nothing as empty, so an empty link
                ' string also counts as no link.
                If LinkText <> Nothing Then
                    OnLink(New CEventArgs_Link(LinkText))
                    Return True
                End If

            End If

            Return False
        End Function

        Friend Overloads Function OnMouseMove(e As CMouseState, g As Graphics, location As Point, size As Size, RenderInfo As CRenderInfo) As Cursor Implements IRenderer.OnMouseMove
            ' Every mouse move runs a full layout. Returning Nothing when no link is under the
            ' pointer leaves the cursor choice to the caller.
            Dim LinkText As String = LayoutText(g, False, RenderInfo.m_font, RenderInfo.p_iFontHeight, Nothing, location.X, location.Y, size.Width, e.x, e.y)

            If LinkText <> Nothing Then
                Return Cursors.Hand
            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Copies characters from iPos into sRet until the next bar or the end, dropping LF, CR and
        ''' tab. Select Case does not fall through, so the empty branches simply skip those
        ''' characters. iPos is left on the bar so the caller can step over it.
        ''' </summary>
        Private Sub MoveTextTillBar(ByRef iPos As Integer, ByRef sRet As String)
            While iPos < m_sText.Length
                Select Case m_sText.Chars(iPos)
                    Case vbLf
                    Case vbCr
                    Case vbTab
                    Case "|"c
                        Return

                    Case Else
                        sRet &= m_sText.Chars(iPos)
                End Select

                iPos += 1
            End While

        End Sub

        ''' <summary>
        ''' Strips link markup and keeps display text. For example "a |id|b| c" copies "a ", skips
        ''' "id", copies "b", then " c", giving "a b c".
        ''' </summary>
        Public Function GetSingleLineStraightTextVersion() As String Implements IRenderer.GetSingleLineStraightTextVersion
            Dim sRet As String = ""

            If m_bContainsLinks Then

                Dim k As Integer = 0

                While k < m_sText.Length
                    MoveTextTillBar(k, sRet)

                    If k < m_sText.Length Then
                        k += 1
                        ' A literal passed ByRef gets a temporary, so the link target is scanned
                        ' over and thrown away.
                        MoveTextTillBar(k, "")

                        If k < m_sText.Length Then
                            k += 1
                            MoveTextTillBar(k, sRet)
                        End If
                        ' Steps past the closing bar. If the text ends early, k goes past the
                        ' length and the loop ends.
                        k += 1
                    End If

                End While
            Else
                ' Text with no bars is returned unchanged, including line breaks and tabs.
                sRet = m_sText
            End If

            Return sRet
        End Function

        Friend Overloads Function OnMouseUp(e As MouseEventArgs, g As Graphics, location As Point, size As Size, RenderInfo As CRenderInfo) As Cursor Implements IRenderer.OnMouseUp


            Return Nothing
        End Function


        Protected Overridable Sub OnPreferredHeightChanged(ByVal e As EventArgs)
            RaiseEvent Event_PreferredHeightChanged(Me, e)
        End Sub

        Public ReadOnly Property p_bIsEmpty() As Boolean Implements IRenderer.p_bIsEmpty
            Get
                Return m_sText.Length = 0
            End Get
        End Property

        Public ReadOnly Property p_iPreferredHeight() As Integer Implements IRenderer.p_iPreferredHeight
            Get
                gAssert(m_iPreferedHeight >= 0)
                ' Adds a 2-pixel margin to the laid-out height. The assert catches reads made
                ' after SetTextUnformatted but before any layout.
                Return m_iPreferedHeight + 2
            End Get
        End Property

        Public Sub Rennder(ByVal g As Graphics, location As Point, size As Size, RenderInfo As CRenderInfo) Implements IRenderer.Rennder
            ' A Static local in an instance method gives each instance one brush, created on first
            ' use and recolored on every call.
            Static s_brush As New SolidBrush(Color.Black)

            ' Selected and inactive uses the inactive-selection constant. Selected and active uses
            ' the system caption-text color. Otherwise the render info's fore color is used.
            If RenderInfo.IsSet(ERenderFlags.Selected) Then
                If RenderInfo.IsSet(ERenderFlags.Inactive) Then
                    s_brush.Color = k_colorInactiveSelectionForeground
                Else
                    s_brush.Color = Color.FromKnownColor(KnownColor.ActiveCaptionText)
                End If
            Else
                s_brush.Color = RenderInfo.p_ForeColor
            End If

            ' The hit point is 0,0 and the returned link is ignored. Drawing also updates the
            ' working width and preferred size.
            LayoutText(g, True, RenderInfo.m_font, RenderInfo.p_iFontHeight, s_brush, location.X, location.Y, size.Width, 0, 0)
        End Sub


        Public Overridable Sub SetData(ByVal value As Object, g As Graphics, iWidth As Integer, RenderInfo As CRenderInfo) Implements IRenderer.SetData
            ' Unlike the unformatted setter, this lays out at once at iWidth, so the height is
            ' valid afterwards.
            SetText(CStr(value), g, RenderInfo.m_font, RenderInfo.p_iFontHeight, iWidth)
        End Sub


        Public Sub CalculatePreferedHeight(ByVal g As Graphics, ByVal w As Integer, RenderInfo As CRenderInfo) Implements IRenderer.CalculatePreferedHeight
            LayoutText(g, False, RenderInfo.m_font, RenderInfo.p_iFontHeight, Nothing, 0, 0, w, 0, 0)
        End Sub


        ''' <summary>
        ''' Stores the raw value; the getter still adds 2.
        ''' </summary>
        Friend Sub InitializePreferendHeight(ByVal iPreferedHeight As Integer)
            m_iPreferedHeight = iPreferedHeight

        End Sub

        Friend Sub SetTextUnformatted(ByVal sText As String)
            ' -1 marks the height as not measured. The text, its length and the link flag are
            ' updated here, but no layout is done.
            m_iPreferedHeight = -1
            m_sText = sText
            m_iLenText = sText.Length
            ' A single bar anywhere is enough to switch GetSingleLineStraightTextVersion to link
            ' parsing.
            m_bContainsLinks = sText.IndexOf("|"c) >= 0
        End Sub


        Friend ReadOnly Property p_iTextLen() As Integer
            Get
                Return m_iLenText
            End Get
        End Property

        Friend ReadOnly Property p_iPreferedWidth() As Integer
            Get
                Return m_iPreferedWidth
            End Get

        End Property


        Friend Sub SetText(ByVal sText As String, ByVal g As Graphics, ByVal f As Font, iFontHeight As Integer, ByVal w As Integer)
            m_sText = sText
            m_iLenText = sText.Length
            m_bContainsLinks = sText.IndexOf("|"c) >= 0

            ' Immediate layout at width w, so p_iPreferredHeight can be read right after.
            CalculatePreferedHeight(g, f, iFontHeight, w)
        End Sub

        Friend ReadOnly Property p_sText() As String
            Get
                Return m_sText
            End Get
        End Property

        Private Function IsLineEnd(ByVal i As Integer) As Boolean
            ' Only CR counts as a line end; past the end gives False rather than an index error.
            If i >= m_iLenText Then Return False
            Return m_sText.Chars(i) = vbCr
        End Function

        Private Function StartOfNextWord(ByVal i As Integer) As Integer
            While i < m_iLenText
                If m_sText.Chars(i) = " "c Then
                    i += 1

                Else
                    Return i
                End If
            End While

            ' Returns -1 when only spaces remain or i is already at the end.
            Return -1
        End Function

        Private Function LinkTerminator(ByVal i As Integer) As Integer
            While i < m_iLenText
                If m_sText.Chars(i) = "|"c Then
                    Return i
                Else
                    i += 1
                End If
            End While

            Return -1
        End Function


        ''' <summary>
        ''' Returns the index just past the next word: the first space, CR or bar after it, or the
        ''' text length. It returns -1 if only spaces remain. For example "  ab|c" from 0 gives 4.
        ''' The first loop tests i for equality with the length only, so i must not start beyond it.
        ''' </summary>
        Private Function EndOfNextWord(ByVal i As Integer) As Integer
            Dim bFirstFound As Boolean = False

            'find first char of the next word
            While Not bFirstFound
                If i = m_iLenText Then
                    Return -1
                ElseIf m_sText.Chars(i) <> " "c Then
                    bFirstFound = True
                Else
                    i += 1
                End If
            End While

            'letters of the word
            While i < m_iLenText
                If m_sText.Chars(i) = " "c Or m_sText.Chars(i) = vbCr Or m_sText.Chars(i) = "|"c Then
                    Return i
                Else
                    i += 1
                End If
            End While

            Return i
        End Function


        ''' <summary>
        ''' Counts spaces from i and passes over bars without counting them, stopping at any other
        ''' character. For example "  |x" from 0 gives 2.
        ''' </summary>
        Private Function GetNumberOfSpaces(ByVal i As Integer) As Integer
            Dim iNumberOfSpaces As Integer = 0

            While i <> m_iLenText
                Select Case m_sText.Chars(i)
                    Case " "c
                        iNumberOfSpaces += 1

                    Case "|"c

                    Case Else
                        Return iNumberOfSpaces

                End Select
                i += 1
            End While

            Return iNumberOfSpaces
        End Function

        Friend Sub CalculatePreferedHeight(ByVal g As Graphics, ByVal f As Font, iFontHeight As Integer, ByVal w As Integer)
            LayoutText(g, False, f, iFontHeight, Nothing, 0, 0, w, 0, 0)
        End Sub


        ''' <summary>
        ''' Always lays out again, because the font last used is not recorded.
        ''' </summary>
        Friend Sub EnsureWorkingFont(ByVal g As Graphics, ByVal f As Font, ByVal iFontHeight As Integer, ByVal w As Integer)
            CalculatePreferedHeight(g, f, iFontHeight, w)
        End Sub

        Friend Sub EnsureWorkingWidth(ByVal g As Graphics, ByVal f As Font, iFontHeight As Integer, ByVal w As Integer)
            ' Only the width is tracked, so the same width with a different font does not trigger
            ' a new layout.
            If m_iCurrentWorkingWidth <> w Then
                CalculatePreferedHeight(g, f, iFontHeight, w)
            End If
        End Sub

#Region "links"
        ''' <summary>
        ''' Lays out (and with bDraw draws) the text through CTextRender, which holds the line
        ''' breaking and links. Returns the link at (iXat, iYat), if any.
        ''' </summary>
        Friend Function LayoutText(ByVal g As Graphics, ByVal bDraw As Boolean, ByVal f As Font, ByVal iFontHeight As Integer, ByVal brushText As Brush, _
                ByVal tlx As Integer, ByVal tly As Integer, ByVal w As Integer, ByVal iXat As Integer, ByVal iYat As Integer) As String
            ' A new CTextRender is built on every call, so no line breaks are cached between draws
            ' and hit tests.
            Dim tr As New CTextRender()
            tr.SetText(m_sText, g, f, iFontHeight, w)
            Dim sLink As String = tr.LayoutText(g, bDraw, f, iFontHeight, brushText, tlx, tly, w, iXat, iYat)
            ' Every call updates these, hit tests included. A hit test at another width therefore
            ' changes the reported preferred size.
            m_iCurrentWorkingWidth = w
            m_iPreferedWidth = tr.p_iPreferedWidth
            m_iPreferedHeight = tr.p_iPreferedHeight
            Return sLink
        End Function

        ''' <summary>
        ''' For example MakeLink("here", "id7") gives "|id7|here|", the form
        ''' GetSingleLineStraightTextVersion parses.
        ''' </summary>
        Friend Shared Function MakeLink(ByVal sText As String, ByVal sLink As String) As String
            Return "|" & sLink & "|" & sText & "|"
        End Function


#End Region

        Public Function IsRenderableValueTheSame(ByVal value As Object) As Boolean Implements IRenderer.IsRenderableValueTheSame

            ' Compares the raw text, link markup included.
            Return (m_sText = CStr(value))
        End Function
    End Class

#End Region


#Region "CLineLayout"

    ''' <summary>
    ''' Single-line renderer: no wrapping, no links, and a height equal to the font height rather
    ''' than a measured one.
    ''' </summary>
    Friend Class CLineLayout
        Implements IRenderer


        Private m_iLenText As Integer
        Private m_sText As String = ""
        Private m_iPreferedHeight As Integer = 0

        Public Event Event_PreferredHeightChanged As EventType_NoArgs Implements IRenderer.Event_PreferredHeightChanged

        Public Event Event_Link As EventType_Link Implements IRenderer.Event_Link

        ''' <summary>
        ''' Clicks are never handled here.
        ''' </summary>
        Friend Overloads Function OnMouseDown(e As MouseEventArgs, ByVal g As Graphics, location As Point, size As Size, RenderInfo As CRenderInfo) As Boolean Implements IRenderer.OnMouseDown

            Return False
        End Function

        ''' <summary>
        ''' With no Return, the function yields Nothing, leaving the cursor to the caller.
        ''' </summary>
        Friend Overloads Function OnMouseMove(e As CMouseState, ByVal g As Graphics, location As Point, size As Size, RenderInfo As CRenderInfo) As Cursor Implements IRenderer.OnMouseMove
        End Function


        Public Function GetSingleLineStraightTextVersion() As String Implements IRenderer.GetSingleLineStraightTextVersion
            Return m_sText
        End Function

        Friend Overloads Function OnMouseUp(e As MouseEventArgs, ByVal g As Graphics, location As Point, size As Size, RenderInfo As CRenderInfo) As Cursor Implements IRenderer.OnMouseUp
        End Function


        'properties
        Public ReadOnly Property p_bIsEmpty() As Boolean Implements IRenderer.p_bIsEmpty
            Get
                Return m_sText.Length = 0
            End Get
        End Property


        Public ReadOnly Property p_iPreferredHeight() As Integer Implements IRenderer.p_iPreferredHeight
            Get
                gAssert(m_iPreferedHeight >= 0)
                ' Same 2-pixel margin and assert as CTextLayout.
                Return m_iPreferedHeight + 2
            End Get
        End Property


        'methods
        Public Sub New()
        End Sub


        Public Sub Rennder(ByVal g As Graphics, location As Point, size As Size, RenderInfo As CRenderInfo) Implements IRenderer.Rennder
            ' Same per-instance brush and color choice as CTextLayout.Rennder.
            Static s_brush As New SolidBrush(Color.Black)

            If RenderInfo.IsSet(ERenderFlags.Selected) Then
                If RenderInfo.IsSet(ERenderFlags.Inactive) Then
                    s_brush.Color = k_colorInactiveSelectionForeground
                Else
                    s_brush.Color = Color.FromKnownColor(KnownColor.ActiveCaptionText)
                End If
            Else
                s_brush.Color = RenderInfo.p_ForeColor
            End If

            ' Drawn at a point with no layout rectangle, so the text is not wrapped or clipped to
            ' size by this code.
            g.DrawString(m_sText, RenderInfo.m_font, s_brush, location.X, location.Y)
        End Sub


        Public Overridable Sub SetData(ByVal value As Object, g As Graphics, iWidth As Integer, RenderInfo As CRenderInfo) Implements IRenderer.SetData
            SetText(CStr(value), g, RenderInfo.m_font, RenderInfo.p_iFontHeight, iWidth)
        End Sub

        Friend Sub SetTextUnformatted(ByVal sText As String)
            ' -1 until SetText, EnsureWorkingFont or CalculatePreferedHeight sets a height.
            m_iPreferedHeight = -1
            m_sText = sText
            m_iLenText = m_sText.Length

        End Sub

        Friend ReadOnly Property p_iTextLen() As Integer
            Get
                Return m_iLenText
            End Get
        End Property

        Friend Sub SetText(ByVal sText As String, ByVal g As Graphics, ByVal f As Font, iFontHeight As Integer, ByVal w As Integer)
            m_sText = sText
            m_iLenText = sText.Length
            ' The height is taken from iFontHeight; g, f and w are not used.
            m_iPreferedHeight = iFontHeight
        End Sub

        Friend ReadOnly Property p_sText() As String
            Get
                Return m_sText
            End Get
        End Property


        Friend Sub EnsureWorkingFont(ByVal g As Graphics, ByVal f As Font, ByVal iFontHeight As Integer, ByVal w As Integer)
            m_iPreferedHeight = iFontHeight
        End Sub

        Public Function IsRenderableValueTheSame(ByVal value As Object) As Boolean Implements IRenderer.IsRenderableValueTheSame

            Return (m_sText = CStr(value))
        End Function

        Public Sub CalculatePreferedHeight(ByVal g As Graphics, ByVal w As Integer, RenderInfo As CRenderInfo) Implements IRenderer.CalculatePreferedHeight
            ' Uses the render info's font height directly; g and w are not used.
            m_iPreferedHeight = RenderInfo.p_iFontHeight

        End Sub
    End Class


#End Region


End Namespace
