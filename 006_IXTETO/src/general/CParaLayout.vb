' Two renderers that each draw one String value given to SetData. CParaLayout draws plain text
' wrapped to the cell width and measures how tall the wrapped text is, raising
' Event_PreferredHeightChanged when that height changes. CLinkLayout stores text in the form
' |target|shown|, as built by MakeLink, and splits it with SplitLink each time it is read. It
' draws the shown part on one line, underlined in the link colour, and turns a left press on that
' part into Event_Link carrying the target. Both pick the text colour from the Selected and
' Inactive flags of the CRenderInfo passed to each call.
Option Explicit On 
Option Strict On

Namespace general
    Friend Class CParaLayout
        Implements IRenderer

        ''' <summary>
        ''' Cached length of m_sText, kept in step by SetText and SetTextUnformatted.
        ''' </summary>
        Dim m_iLenText As Integer
        Dim m_sText As String = ""
        ''' <summary>
        ''' Last measured wrapped height in pixels, without the 2-pixel margin; SetTextUnformatted
        ''' sets -1 to mark it as not yet measured.
        ''' </summary>
        Dim m_iPreferedHeight As Integer = 0


#Region "events"
        Public Event Event_PreferredHeightChanged As EventType_NoArgs Implements IRenderer.Event_PreferredHeightChanged
        Public Event Event_Link As EventType_Link Implements IRenderer.Event_Link
#End Region


#Region "mouse actions"

        ''' <summary>
        ''' Returns False for every press; only CLinkLayout returns True, and only for a left press
        ''' on its link.
        ''' </summary>
        Friend Function OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal g As Graphics, ByVal location As Point, ByVal size As Size, ByVal RenderInfo As CRenderInfo) As Boolean Implements IRenderer.OnMouseDown

            Return False    ' mouse down doesn't call click events

        End Function


        Friend Function OnMouseMove(ByVal e As CMouseState, ByVal g As Graphics, ByVal location As Point, ByVal size As Size, ByVal RenderInfo As CRenderInfo) As System.Windows.Forms.Cursor Implements IRenderer.OnMouseMove

            Return Nothing
        End Function


        Public Function GetSingleLineStraightTextVersion() As String Implements IRenderer.GetSingleLineStraightTextVersion

            Return m_sText

        End Function


        Friend Function OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal g As Graphics, ByVal location As Point, ByVal size As Size, ByVal RenderInfo As CRenderInfo) As System.Windows.Forms.Cursor Implements IRenderer.OnMouseUp

            Return Nothing

        End Function

#End Region


        Public ReadOnly Property p_bIsEmpty() As Boolean Implements IRenderer.p_bIsEmpty

            Get
                Return (m_sText.Length = 0)
            End Get

        End Property


        Public ReadOnly Property p_iPreferredHeight() As Integer Implements IRenderer.p_iPreferredHeight
            Get
                gAssert(m_iPreferedHeight >= 0)
                ' Two pixels are added to the measured height, so a measured 18 is reported as 20.
                Return m_iPreferedHeight + 2
            End Get
        End Property


        Public Sub Rennder(ByVal g As Graphics, ByVal location As Point, ByVal size As Size, ByVal RenderInfo As CRenderInfo) Implements IRenderer.Rennder

            ' A Static local in an instance method gives one brush per instance. It is created on
            ' the first call and recoloured on each later call instead of being allocated for
            ' every paint.
            Static brush As New SolidBrush(Color.Black)

            ' Selection colours take precedence; an unselected cell uses the foreground colour
            ' from RenderInfo.
            If RenderInfo.IsSet(ERenderFlags.Selected) Then

                If RenderInfo.IsSet(ERenderFlags.Inactive) Then

                    brush.Color = k_colorInactiveSelectionForeground

                Else

                    brush.Color = Color.FromKnownColor(KnownColor.ActiveCaptionText)

                End If

            Else

                brush.Color = RenderInfo.p_ForeColor

            End If

            Dim rect As New Rectangle(location.X, location.Y, size.Width, size.Height)

            ' Drawing into a rectangle makes GDI+ wrap at size.Width, the same width
            ' ReviewPreferedHeight passes to MeasureString; text below size.Height is clipped.
            g.DrawString(m_sText, RenderInfo.m_font, brush, rect)

        End Sub


        Public Overridable Sub SetData(ByVal value As Object, ByVal g As Graphics, ByVal iWidth As Integer, ByVal RenderInfo As CRenderInfo) Implements IRenderer.SetData

            ' CType accepts only a String or Nothing; any other type throws InvalidCastException.
            SetText(CType(value, String), g, RenderInfo.m_font, RenderInfo.p_iFontHeight, iWidth)

        End Sub


        Friend Sub SetTextUnformatted(ByVal sText As String)

            ' Stores text without measuring it and raises no event; the -1 stays until
            ' EnsureWorkingFont or CalculatePreferedHeight measures again.
            m_iPreferedHeight = -1
            m_sText = sText
            m_iLenText = m_sText.Length

        End Sub


        Friend ReadOnly Property p_iTextLen() As Integer

            Get
                Return m_iLenText
            End Get

        End Property


        Friend Sub SetText(ByVal sText As String, ByVal g As Graphics, ByVal f As Font, ByVal iFontHeight As Integer, ByVal w As Integer)

            m_sText = sText
            m_iLenText = sText.Length
            ' Re-measures straight away, so the height event fires here only if the new text wraps
            ' to a different height.
            ReviewPreferedHeight(g, f, iFontHeight, w)

        End Sub


        ''' <summary>
        ''' Measures with layout width w so that wrapping is counted. With no Graphics nothing is
        ''' measured and the previous height is kept.
        ''' </summary>
        Private Sub ReviewPreferedHeight(ByVal g As Graphics, _
                ByVal f As Font, _
                ByVal iFontHeight As Integer, _
                ByVal w As Integer)

            If Not g Is Nothing Then

                Dim iPrefHeight As Integer
                Dim rec As New Rectangle(0, 0, w, 10000)
                ' CInt rounds to the nearest integer, with halves going to even: 35.4 becomes 35
                ' and 35.5 becomes 36.
                iPrefHeight = CInt(g.MeasureString(m_sText, f, w).Height)

                ' A zero measurement falls back to one font line, so the row never shrinks to just
                ' the 2-pixel margin.
                If iPrefHeight = 0 Then iPrefHeight = iFontHeight

                SetPreferedHeight(iPrefHeight)

            End If

        End Sub


        Public Sub SetPreferedHeight(ByVal iPreferedHeight As Integer)

            ' Re-measuring to the same value, for example on repeated layout passes, raises no
            ' event.
            If m_iPreferedHeight <> iPreferedHeight Then

                m_iPreferedHeight = iPreferedHeight
                OnPreferedHeightChanged()

            End If

        End Sub


        ''' <summary>
        ''' Overridable so a derived class can react; the base version only raises the event with
        ''' empty EventArgs.
        ''' </summary>
        Public Overridable Sub OnPreferedHeightChanged()

            RaiseEvent Event_PreferredHeightChanged(Me, New EventArgs())

        End Sub


        Friend ReadOnly Property p_sText() As String
            Get
                Return m_sText
            End Get
        End Property


        ''' <summary>
        ''' Despite its name, this only re-measures the height with the given font and width.
        ''' </summary>
        Friend Sub EnsureWorkingFont(ByVal g As Graphics, ByVal f As Font, ByVal iFontHeight As Integer, ByVal w As Integer)

            ReviewPreferedHeight(g, f, iFontHeight, w)

        End Sub

        Public Function IsRenderableValueTheSame(ByVal value As Object) As Boolean Implements IRenderer.IsRenderableValueTheSame

            ' VB string equality treats Nothing and "" as equal, so Nothing matches empty text.
            Return (m_sText = CType(value, String))

        End Function

        ''' <summary>
        ''' Same measurement path as SetText, with the font and font height taken from RenderInfo.
        ''' </summary>
        Public Sub CalculatePreferedHeight(ByVal g As Graphics, ByVal w As Integer, ByVal RenderInfo As CRenderInfo) Implements IRenderer.CalculatePreferedHeight

            ReviewPreferedHeight(g, RenderInfo.m_font, RenderInfo.p_iFontHeight, w)

        End Sub
    End Class


    Friend Class CLinkLayout
        Implements IRenderer

        ''' <summary>
        ''' Raw stored string, possibly link-encoded; m_sText and m_sLink are derived from it on
        ''' each read.
        ''' </summary>
        Dim m_sTxt As String = ""
        Dim m_iPreferredHeight As Integer
        ''' <summary>
        ''' Length of the shown part only, not of the raw encoded string; set through SplitLink in
        ''' SetTextUnformatted.
        ''' </summary>
        Dim m_iTextLen As Integer = 0
        ''' <summary>
        ''' Link colour, blue unless the constructor that takes a colour is used.
        ''' </summary>
        Dim m_colorLink As Color = Color.Blue


#Region "events"
        Public Event Event_PreferredHeightChanged As EventType_NoArgs Implements IRenderer.Event_PreferredHeightChanged
        Public Event Event_Link As EventType_Link Implements IRenderer.Event_Link
#End Region


        Public Sub New(ByVal colorLink As Color)
            Me.New()
            m_colorLink = colorLink
        End Sub


        Public Sub New()
        End Sub


        ''' <summary>
        ''' Re-parses m_sTxt on every read; nothing is cached.
        ''' </summary>
        Public ReadOnly Property m_sText() As String
            Get
                Dim sShow As String, sLink As String = "", iShowLen As Integer = 0
                SplitLink(m_sTxt, sShow, sLink, iShowLen)
                Return sShow
            End Get
        End Property


        Public ReadOnly Property m_sLink() As String
            Get
                Dim sShow As String = "", sLink As String, iShowLen As Integer = 0
                SplitLink(m_sTxt, sShow, sLink, iShowLen)
                Return sLink
            End Get
        End Property


        Friend Overridable Sub OnLink(ByVal e As CEventArgs_Link)
            RaiseEvent Event_Link(Me, e)
        End Sub


#Region "mouse actions"

        ''' <summary>
        ''' The hit test uses only the rectangle from GetLinkRect and ignores the cell size. A
        ''' non-link gets a zero-width rectangle, which contains no point.
        ''' </summary>
        Private Function IsHitOnText(ByVal g As Graphics, ByVal location As Point, ByVal RenderInfo As CRenderInfo, ByVal iHitX As Integer, ByVal iHitY As Integer) As Boolean

            Return GetLinkRect(g, RenderInfo.m_font, RenderInfo.p_iFontHeight, location.X, location.Y).Contains(iHitX, iHitY)

        End Function


        ''' <summary>
        ''' Only a left press on the shown text of a real link raises Event_Link with the target and
        ''' returns True.
        ''' </summary>
        Friend Function OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal g As Graphics, ByVal location As Point, ByVal size As Size, ByVal RenderInfo As CRenderInfo) As Boolean Implements IRenderer.OnMouseDown

            Dim bRet As Boolean = False

            If (e.Button = MouseButtons.Left) AndAlso _
                    IsHitOnText(g, location, RenderInfo, e.X, e.Y) Then

                bRet = True
                OnLink(New CEventArgs_Link(m_sLink))

            End If

            Return bRet

        End Function


        Friend Function OnMouseMove(ByVal e As CMouseState, ByVal g As Graphics, ByVal location As Point, ByVal size As Size, ByVal RenderInfo As CRenderInfo) As System.Windows.Forms.Cursor Implements IRenderer.OnMouseMove

            ' Hand cursor only while over the link text; otherwise Nothing.
            If IsHitOnText(g, location, RenderInfo, e.x, e.y) Then Return Cursors.Hand

            Return Nothing
        End Function


        Public Function GetSingleLineStraightTextVersion() As String Implements IRenderer.GetSingleLineStraightTextVersion

            ' The target is dropped: "|x.htm|Home|" gives "Home".
            Return m_sText

        End Function


        Friend Function OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal g As Graphics, ByVal location As Point, ByVal size As Size, ByVal RenderInfo As CRenderInfo) As System.Windows.Forms.Cursor Implements IRenderer.OnMouseUp

            Return Nothing

        End Function

#End Region


        Public ReadOnly Property p_bIsEmpty() As Boolean Implements IRenderer.p_bIsEmpty

            Get
                ' Counts as empty when the shown part is empty, even if a target is stored.
                Return (m_sText.Length = 0)
            End Get

        End Property


        Public ReadOnly Property p_iPreferredHeight() As Integer Implements IRenderer.p_iPreferredHeight
            Get
                ' Always one font line, set by SetText, CalculatePreferedHeight or
                ' EnsureWorkingFont; Event_PreferredHeightChanged is never raised by this class.
                Return m_iPreferredHeight
            End Get
        End Property


        Public Sub Rennder(ByVal g As Graphics, ByVal location As Point, ByVal size As Size, ByVal RenderInfo As CRenderInfo) Implements IRenderer.Rennder

            Dim sShow As String = ""
            Dim sLink As String = ""

            SplitLink(m_sTxt, sShow, sLink)
            Static brush As New SolidBrush(Color.Black)

            ' Selection colours override the link colour; unselected text without a target is
            ' drawn black, not in RenderInfo.p_ForeColor.
            If RenderInfo.IsSet(ERenderFlags.Selected) Then

                If RenderInfo.IsSet(ERenderFlags.Inactive) Then

                    brush.Color = k_colorInactiveSelectionForeground

                Else

                    brush.Color = Color.FromKnownColor(KnownColor.ActiveCaptionText)

                End If

            ElseIf sLink <> "" Then

                brush.Color = m_colorLink

            Else

                brush.Color = Color.Black

            End If

            ' Drawn at a point, not into a rectangle, so the text is neither wrapped nor clipped;
            ' this matches the one-line height.
            g.DrawString(m_sText, RenderInfo.m_font, brush, location.X, location.Y)

            If sLink <> "" Then

                Dim iHeight As Integer = RenderInfo.p_iFontHeight
                Dim iWidth As Integer = CInt(g.MeasureString(m_sText, RenderInfo.m_font).Width)
                ' With font height 15 the underline sits at Y + CType(13.5) = Y + 14 (halves round
                ' to even) with pen width CType(1.0) = 1. With height 20 it is Y + 18 and width 1
                ' (1.33 rounds to 1).
                Dim iLinkPosY As Integer = location.Y + CType(iHeight * 0.9, Integer)
                Dim iPenWidth As Integer = CType(iHeight / 15.0, Integer)

                ' g_penLink is changed in place: its width is reassigned only when it differs, and
                ' its colour is set on every call to match the text.
                If g_penLink.Width <> iPenWidth Then g_penLink.Width = iPenWidth
                g_penLink.Color = brush.Color

                g.DrawLine(g_penLink, location.X, iLinkPosY, location.X + iWidth, iLinkPosY)

            End If

        End Sub


        Public Overridable Sub SetData(ByVal value As Object, ByVal g As Graphics, ByVal iWidth As Integer, ByVal RenderInfo As CRenderInfo) Implements IRenderer.SetData

            SetText(CType(value, String), g, RenderInfo.m_font, RenderInfo.p_iFontHeight, iWidth)

        End Sub


        Public Sub CalculatePreferedHeight(ByVal g As Graphics, ByVal w As Integer, ByVal RenderInfo As CRenderInfo) Implements IRenderer.CalculatePreferedHeight

            ' One line high regardless of g and w.
            m_iPreferredHeight = RenderInfo.p_iFontHeight

        End Sub


        ''' <summary>
        ''' Splits the |target|shown| form: the text must be longer than 5, start and end with a
        ''' pipe, and have another pipe before the final one.
        ''' </summary>
        Private Sub SplitLink(ByVal sText As String, ByRef sShow As String, ByRef sLink As String, Optional ByRef iShowLen As Integer = 0)

            Dim bDone As Boolean = False

            If Not sText Is Nothing Then

                Dim iLen As Integer = sText.Length

                If (iLen > 5) AndAlso ((sText.Chars(0) = "|"c) And (sText.Chars(iLen - 1) = "|"c)) Then

                    ' Because the last character is a pipe, this never returns -1; it returns iLen
                    ' - 1 when there is no middle pipe, as in "|abcde|", which then falls through
                    ' to plain text.
                    Dim iIndexOfPipe As Integer = sText.IndexOf("|"c, 1)

                    If (iIndexOfPipe < iLen - 1) Then

                        sLink = sText.Substring(1, iIndexOfPipe - 1)
                        ' For "|x.htm|Home|": iLen is 12 and the pipe is at 6, so the link is
                        ' Substring(1, 5) = "x.htm", iShowLen = 12 - 8 = 4 and the shown part is
                        ' Substring(7, 4) = "Home". A pipe inside the target ends it early; pipes
                        ' in the shown part are kept.
                        iShowLen = ((iLen) - (iIndexOfPipe + 2))
                        sShow = sText.Substring(iIndexOfPipe + 1, iShowLen)
                        bDone = True

                    End If

                End If

            End If

            ' Anything else, including the 5-character "|a|b|", is shown whole with no target.
            ' Nothing gives a shown part of Nothing and a length of 0.
            If Not bDone Then

                sShow = sText
                sLink = ""
                If Not sText Is Nothing Then

                    iShowLen = sShow.Length

                Else

                    iShowLen = 0

                End If

            End If

        End Sub


        Friend Sub SetTextUnformatted(ByVal sText As String)

            m_sTxt = sText
            ' The literals passed ByRef receive results that are discarded; only m_iTextLen, the
            ' shown-part length, is kept.
            SplitLink(m_sTxt, "", "", m_iTextLen)

        End Sub


        Friend ReadOnly Property p_iPreferedHeight() As Integer
            Get
                Return m_iPreferredHeight
            End Get
        End Property


        Friend Sub SetText(ByVal sText As String, ByVal g As Graphics, ByVal f As Font, ByVal iFontHeight As Integer, ByVal w As Integer)

            SetTextUnformatted(sText)

            ' The height is fixed at one font line; g, f and w are unused and no event is raised.
            m_iPreferredHeight = iFontHeight

        End Sub


        Friend ReadOnly Property p_sText() As String
            Get
                Return m_sText
            End Get
        End Property


        Private Sub CalculatePreferedHeight(ByVal g As Graphics, ByVal f As Font, ByVal iFontHeight As Integer, ByVal w As Integer)

            m_iPreferredHeight = iFontHeight

        End Sub


        Friend Sub EnsureWorkingFont(ByVal g As Graphics, ByVal f As Font, ByVal iFontHeight As Integer, ByVal w As Integer)

            m_iPreferredHeight = iFontHeight

        End Sub


        Friend Shared Function MakeLink(ByVal sText As String, ByVal sLink As String) As String

            ' MakeLink("Home", "x.htm") gives "|x.htm|Home|". SplitLink reads it back only if the
            ' result is longer than 5 and the target contains no pipe.
            Return "|" + sLink + "|" + sText + "|"

        End Function


        Friend Function GetLinkRect(ByVal g As Graphics, ByVal f As Font, ByVal iFontHeight As Integer, ByVal tlx As Integer, ByVal tly As Integer) As Rectangle

            Dim sText As String = ""
            Dim sLink As String = ""
            SplitLink(m_sTxt, sText, sLink)
            ' Anchored at the top-left point and one font line high; the width stays zero unless
            ' both the target and the shown text are non-empty.
            Dim rec As New Rectangle(tlx, tly, 0, iFontHeight)

            If (sLink <> "") And (sText <> "") Then

                rec.Width = CInt(g.MeasureString(sText, f).Width)

            End If

            Return rec

        End Function

        Public Function IsRenderableValueTheSame(ByVal value As Object) As Boolean Implements IRenderer.IsRenderableValueTheSame

            ' Compares the raw encoded string, so the same shown text with a different target
            ' counts as a different value.
            Return (m_sTxt = CType(value, String))

        End Function
    End Class


End Namespace
