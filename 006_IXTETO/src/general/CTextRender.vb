Imports IXTETO.general.modGeneral
Imports System.Math

Namespace general
	''' -------------------------------------------------------------------------------------------
	''' <summary>
	''' A text layout manager for producing straight text of any size, with multi-lines, and
	''' hyperlinks.
	''' </summary>
	''' <remarks>
	''' 
	''' Sample text string:
	''' "===[CHAPTER HEADER]===
	''' I think that] {I||mystery|would| ever} yet be selected from the vast |realms of silence|universe|
	''' Controller tutorial. It suggests ( velleity ) "
	''' Synopsis:
	''' Is a variable size string.
	''' || denotes a link beginning and end. 
	''' | denotes a split between link text and link text.
	''' Text immeduiately following a || link terminator, until the next space is the link.
	''' Text immediately before a | link seperator, until the next space is the link text.
	'''</remarks>
	''' -------------------------------------------------------------------------------------------
	Friend Class CTextRender
		Implements IRenderer

		Public Event Event_PreferredHeightChanged As EventType_NoArgs Implements IRenderer.Event_PreferredHeightChanged
		Public Event Event_Link As EventType_Link Implements IRenderer.Event_Link


		Friend Sub OnLink(ByVal e As CEventArgs_Link)
			RaiseEvent Event_Link(Me, e)
		End Sub

		''' <summary>
		''' Hit testing re-runs the layout in measure mode with the click point, so it must get the
		''' same font, origin and width as Rennder or the link areas will not match what was drawn.
		''' Only the left button can raise Event_Link.
		''' </summary>
		Friend Function OnMouseDown(ByVal e As MouseEventArgs, ByVal g As Graphics, ByVal location As Point, _
				ByVal size As Size, ByVal RenderInfo As CRenderInfo) As Boolean Implements IRenderer.OnMouseDown

			Dim bRet As Boolean = False
			If (e.Button = MouseButtons.Left) Then
				' Even without drawing, this call rewrites the preferred width, the preferred
				' height and the working width.
				Dim sLink As String = LayoutText(g, False, RenderInfo.m_font, RenderInfo.p_iFontHeight, Nothing, location.X, location.Y, size.Width, e.X, e.Y)
				' LayoutText returns Nothing when no link word is hit, and in VB Nothing compares
				' equal to "", so a miss raises nothing.
				If sLink <> "" Then
					bRet = True
					OnLink(New CEventArgs_Link(sLink))
				End If
			End If
			Return bRet
		End Function

		Friend Function OnMouseMove(ByVal e As CMouseState, ByVal g As Graphics, ByVal location As Point, _
				ByVal size As Size, ByVal RenderInfo As CRenderInfo) As Cursor Implements IRenderer.OnMouseMove
			' Shows the hand cursor only while the pointer is over a link word. Otherwise it
			' returns Nothing.
			Dim sLink As String = LayoutText(g, False, RenderInfo.m_font, RenderInfo.p_iFontHeight, Nothing, location.X, location.Y, size.Width, e.x, e.y)
			If sLink <> "" Then
				Return Cursors.Hand
			End If
			Return Nothing
		End Function

		' // Move the pointer to the string till a line or block trmintor is found.
		Private Sub MoveTextTillBar(ByRef iPos As Integer, ByRef sRet As String)
			' Appends characters to sRet and drops CR, LF and tab. It stops on a "|" without
			' consuming it, or at the end of the text.
			While iPos < m_sText.Length
				Dim c As Char = m_sText.Chars(iPos)
				Select Case c
					Case vbCr
					Case vbLf
					Case vbTab
					Case "|"c
						Return
					Case Else
						sRet += c
				End Select
				iPos += 1
			End While
		End Sub

		''' <summary>
		''' Takes the text outside links, drops the first bar segment (the link target) and keeps
		''' the second (the link text). For example "See |t1|here| now" gives "See here now".
		''' </summary>
		Public Function GetSingleLineStraightTextVersion() As String Implements IRenderer.GetSingleLineStraightTextVersion
			' // extract the straight text
			Dim sRet As String = ""
			Dim i As Integer = 0
			While (i < m_sText.Length)
				MoveTextTillBar(i, sRet)
				If (i < m_sText.Length) Then
					i += 1
					Dim sDiscard As String = ""
					MoveTextTillBar(i, sDiscard)
					If (i < m_sText.Length) Then
						i += 1
						MoveTextTillBar(i, sRet)
					End If
					i += 1
				End If
			End While
			Return sRet
		End Function

		Friend Function OnMouseUp(ByVal e As MouseEventArgs, ByVal g As Graphics, ByVal location As Point, _
			ByVal size As Size, ByVal RenderInfo As CRenderInfo) As Cursor Implements IRenderer.OnMouseUp
			Return Nothing
		End Function

		Protected Overridable Sub OnPreferredHeightChanged(ByVal e As EventArgs)
			RaiseEvent Event_PreferredHeightChanged(Me, e)
		End Sub

		Public ReadOnly Property p_bIsEmpty() As Boolean Implements IRenderer.p_bIsEmpty
			Get
				Return (m_sText.Length = 0)
			End Get
		End Property

		''' <summary>
		''' The scanning helpers bound their index by this value, not by m_sText.Length. SetText
		''' and SetTextUnformatted keep the two in step.
		''' </summary>
		Private m_iLenText As Integer
		Private m_sText As String = ""
		Private m_iPreferedHeight As Integer = 0
		Private m_iPreferedWidth As Integer = 0
		''' <summary>
		''' -1 means no layout has run yet, so the first EnsureWorkingWidth always lays the text
		''' out.
		''' </summary>
		Private m_iCurrentWorkingWidth As Integer = -1
		Private m_bPreferedInvalid As Boolean = True
		Public ReadOnly Property p_iPreferredHeight() As Integer Implements IRenderer.p_iPreferredHeight
			Get
				Return m_iPreferedHeight
			End Get
		End Property

		Public Sub Rennder(ByVal g As Graphics, ByVal location As Point, ByVal size As Size, ByVal RenderInfo As CRenderInfo) Implements IRenderer.Rennder
			' A single Static brush is shared by every instance and call, so its colour must be
			' set on every path before it is used.
			Static sbrush As New SolidBrush(Color.Black)
			' Selection colours take precedence over RenderInfo.p_ForeColor.
			If RenderInfo.IsSet(ERenderFlags.Selected) Then
				If RenderInfo.IsSet(ERenderFlags.Inactive) Then
					sbrush.Color = k_colorInactiveSelectionForeground
				Else
					sbrush.Color = Color.FromKnownColor(KnownColor.ActiveCaptionText)
				End If
			Else
				sbrush.Color = RenderInfo.p_ForeColor
			End If
			LayoutText(g, True, RenderInfo.m_font, RenderInfo.p_iFontHeight, sbrush, location.X, location.Y, size.Width, 0, 0)
		End Sub

		Public Sub SetData(ByVal value As System.Object, ByVal g As Graphics, ByVal iWidth As Integer, ByVal RenderInfo As CRenderInfo) Implements IRenderer.SetData
			SetText(CStr(value), g, RenderInfo.m_font, RenderInfo.p_iFontHeight, iWidth)
		End Sub

		Public Sub CalculatePreferedHeight(ByVal g As Graphics, ByVal w As Integer, ByVal RenderInfo As CRenderInfo) Implements IRenderer.CalculatePreferedHeight
			LayoutText(g, False, RenderInfo.m_font, RenderInfo.p_iFontHeight, Nothing, 0, 0, w, 0, 0)
		End Sub

		Friend Sub SetTextUnformatted(ByVal sText As String)
			' -1 marks the height as unknown until the next layout, and p_iPreferedHeight asserts
			' on it.
			m_iPreferedHeight = -1
			m_sText = sText
			m_iLenText = sText.Length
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

		' // The preferred height does not take any account of the current font.
		Friend ReadOnly Property p_iPreferedHeight() As Integer
			Get
				gAssert(m_iPreferedHeight >= 0, "Can not supply preferred height because text has not been formatted since it was loaded.")
				Return m_iPreferedHeight
			End Get
		End Property

		Friend Sub SetText(ByVal sText As String, ByVal g As Graphics, ByVal f As Font, ByVal iFontHeight As Integer, ByVal w As Integer)
			' // Setup inital values for this text.
			m_sText = sText
			m_iLenText = sText.Length

			CalculatePreferedHeight(g, f, iFontHeight, w)
		End Sub


		Friend ReadOnly Property p_sText() As String
			Get
				Return m_sText
			End Get
		End Property

		''' <summary>
		''' Only CR counts as a hard line end; LF is not a break. An index past the end returns
		''' False instead of throwing.
		''' </summary>
		Private Function IsLineEnd(ByVal i As Integer) As Boolean

			If (i >= m_iLenText) Then
				Return False
			End If
			Return (m_sText.Chars(i) = vbCr)
		End Function

		' // Returns the start of the next word. Returns -1 if there is no more text.
		Private Function StartOfNextWord(ByVal i As Integer) As Integer

			' Only spaces are skipped. Tabs and LF count as the start of a word.
			Do
				If (i >= m_iLenText) Then
					Return -1
				End If
				If (m_sText.Chars(i) = " ") Then
					i += 1
				Else
					Return i
				End If
			Loop
		End Function

		''' <summary>
		''' Returns the index of the next "|" at or after i, or -1 if there is none.
		''' </summary>
		Private Function LinkTerminator(ByVal i As Integer) As Integer
			Do
				If (i >= m_iLenText) Then
					Return -1
				End If
				If (m_sText.Chars(i) = "|"c) Then
					Return i
				End If
				i += 1
			Loop
		End Function

		' // Returns the end of the current word.
		' // Spaces are ignored if they following the first character of a word.
		' // If the word is the last word then the end index will be the length of the string.
		Private Function EndOfNextWord(ByVal i As Integer) As Integer
			' Returns -1 only when nothing but spaces remains. A word ends at a space, a CR or a
			' "|", so the bars split link text from the text around it. For example "ab cd" from 0
			' gives 2.
			Dim bfound As Boolean = False

			While (Not bfound)
				If (i = m_iLenText) Then
					Return -1
				End If

				Dim c As Char = m_sText.Chars(i)
				If (c = " ") Then
					i += 1
				Else
					bfound = True
				End If
			End While

			While (i < m_iLenText)
				Dim c As Char = m_sText.Chars(i)
				If ((c = " ") Or (c = vbCr) Or (c = "|"c)) Then
					Return i
				End If
				i += 1
			End While
			Return i
		End Function

		' //Spaces are ignored if they following the first character of a word.
		Private Function GetNumberOfSpaces(ByVal i As Integer) As Integer
			' Counts spaces and steps over "|" without counting it, stopping at any other
			' character. For example "word| next" from 4 gives 1.
			Dim c As Char
			Dim iRet As Integer = 0
			Do
				If (i = m_iLenText) Then
					Return iRet
				End If
				c = m_sText.Chars(i)
				If (c <> " ") Then
					If (c <> "|"c) Then
						Return iRet
					End If
				Else
					iRet += 1
				End If
				i += 1
			Loop
		End Function

		Public Enum ELinkState
			LinkText
			Normal
		End Enum

		Public Enum ENewLine
			Hard
			Soft
		End Enum


		Private Sub CalculatePreferedHeight(ByVal g As Graphics, ByVal f As Font, ByVal iFontHeight As Integer, ByVal w As Integer)
			LayoutText(g, False, f, iFontHeight, Nothing, 0, 0, w, 0, 0)
		End Sub

		Friend Sub EnsureWorkingFont(ByVal g As Graphics, ByVal f As Font, ByVal iFontHeight As Integer, ByVal w As Integer)

			' // Useful for the case where input comes can only come from user code, and 
			' // rendering is not the only thing going on.
			CalculatePreferedHeight(g, f, iFontHeight, w)
		End Sub

		Friend Sub EnsureWorkingWidth(ByVal g As Graphics, ByVal f As Font, ByVal iFontHeight As Integer, ByVal w As Integer)

			' // Ensure we are formatted for the text.
			If (m_iCurrentWorkingWidth <> w) Then
				CalculatePreferedHeight(g, f, iFontHeight, w)
			End If
		End Sub

		Friend Shared Function MakeLink(ByVal sText As String, ByVal sLink As String) As String
			' Link target first, then display text. The layout and
			' GetSingleLineStraightTextVersion both depend on this order. MakeLink("here", "t1")
			' gives "|t1|here|".
			Return "|" & sLink & "|" & sText & "|"
		End Function

		' // ============================================================================
		' // Utils
		' // ============================================================================
		Friend Function LayoutText(ByVal g As Graphics, ByVal bDraw As Boolean, _
		ByVal f As Font, ByVal iFontHeight As Integer, ByVal brushText As Brush, _
		ByVal tlx As Integer, ByVal tly As Integer, ByVal w As Integer, _
		ByVal iXat As Integer, ByVal iYat As Integer) As String

			' // The link event we will call.
			Dim sLink As String = Nothing

			' // Get the text as local copy.
			Dim sText As String = m_sText
			Dim iLenText As Integer = m_sText.Length


			' // Control variables
			Dim iWordBegin As Integer = 0
			Dim iILineEnd As Integer = 0
			Dim iINextWord As Integer = 0


			Dim iLinkState As ELinkState = ELinkState.Normal ' // Always start off normal, and return to normal when the text has been closed off.
			Dim brushNormal As Brush = brushText

			Dim sLinkText As String

			' // Tracks the width so far.
			Dim iTotalTextWidth As Integer = 0
			Dim iWordIndex As Integer = 0

			Dim iScreenTextHeight As Integer = 0


			' // Start by checking if we are the first line in a paragraph. We need to move the y by the
			' // height when we have a line break, but this also applies when we have the first line.
			' // So add some marker state information maybe?
			Dim bFirstLine As Boolean = True
			' Starting as Hard means a CR at the very start of the text yields a blank first line.
			Dim eNewLineKind As ENewLine = ENewLine.Hard


			' Every call, including hit tests, records w and recomputes the preferred width and
			' height. EnsureWorkingWidth skips layout only when w is unchanged.
			m_iCurrentWorkingWidth = w

			' // Process the string into newline delimited chunks - then process these in sequence.

			' // Starts off by processing the file into lines.
			' // Loop through each line, creating newlines when we run out of room.
			' // Process each line by working you where each hard enter can happen and then splitting
			' // it into lines if needed.

			m_iPreferedWidth = 0

			Dim bFinishedMainLoop As Boolean = False
			While (Not bFinishedMainLoop)
				iTotalTextWidth = 0
				' Each pass of the outer loop is one visual line. -1 means only spaces remain.
				iWordBegin = StartOfNextWord(iINextWord)

				If (iWordBegin >= 0) Then
					iINextWord = iWordBegin

					iILineEnd = iWordBegin
					iWordIndex = iWordBegin


					Dim bFinishedLine As Boolean = False
					While (Not bFinishedLine And Not bFinishedMainLoop)
						bFirstLine = False
						iWordIndex = StartOfNextWord(iILineEnd)
						If (iWordIndex < 0) Then
							bFinishedLine = True
							bFinishedMainLoop = True
						ElseIf (IsLineEnd(iINextWord)) Then
							' // Line end special character.
							If ((iTotalTextWidth > 0) Or (eNewLineKind = ENewLine.Hard)) Then
								iINextWord += 1

								' // We would get into an infinite loop, if the whole line is just spaces, upto
								' // the line end marker, and we just end on a whitespace boundary.
								bFinishedLine = True
							Else
								' A CR that directly follows a soft wrap, with nothing yet on the
								' new line, is stepped over so that no extra blank line appears.
								' A CR that ends the text ends the layout.
								iWordIndex += 1
								If (iWordIndex >= m_iLenText) Then
									iWordIndex = -1
									bFinishedLine = True
									bFinishedMainLoop = True
								End If
							End If
							eNewLineKind = ENewLine.Hard
						End If

						If (Not bFinishedLine) Then
							' // Process the link tokens.
							Dim bIsLinkToken As Boolean = False
							If (m_sText.Chars(iWordIndex) = "|"c) Then

								' // Link start or end special character. (Show the character in edit mode.
								bIsLinkToken = True
								Select Case iLinkState
									Case ELinkState.Normal
										Dim iLinkEnd As Integer = iWordIndex + 1
										' This is the bar that closes the link target. The text
										' between the two bars becomes the link value, and layout
										' resumes after it in LinkText state.
										Dim iLinkStart As Integer = LinkTerminator(iLinkEnd)
										If (iLinkStart > 0) Then
											If (Not bDraw) Then
												Dim iDebugBreak As Short = 45
											End If
											sLinkText = m_sText.Substring(iLinkEnd, iLinkStart - iLinkEnd)
											iWordIndex = iLinkStart + 1
											iINextWord = iWordIndex
											iILineEnd = iWordIndex
											iLinkState = ELinkState.LinkText
										Else
											' // No link end, so eat the rest of the text
											' // because we treat every character after the link
											' // start symbol, as part of the link title.
											bFinishedMainLoop = True
										End If

									Case ELinkState.LinkText
										' In LinkText state a "|" closes the link text and returns
										' to Normal.
										iWordIndex = StartOfNextWord(iWordIndex + 1)
										If (iWordIndex < 0) Then
											bFinishedLine = True
											bFinishedMainLoop = True
										Else
											iINextWord = iWordIndex
											iILineEnd = iWordIndex
										End If
										iLinkState = ELinkState.Normal
									Case Else
										gStop()
								End Select
							End If

							' // Work out the width of the next word.
							If (Not bIsLinkToken) Then
								If (iWordIndex >= 0) Then

									' // Move forward a single character to force a wordindex even if
									' // the work is a link, or a space.
									iILineEnd = EndOfNextWord(iWordIndex)
									If (iILineEnd < 0) Then
										bFinishedLine = True
										bFinishedMainLoop = True
									End If

								Else
									bFinishedLine = True
									bFinishedMainLoop = True
								End If

								If (Not bFinishedMainLoop) Then


									Dim iExtraSpaceToAdd As Integer = GetNumberOfSpaces(iILineEnd)
									Dim sFirstWord As String = m_sText.Substring(iWordIndex, iILineEnd - iWordIndex)

									' // Get the width of the text.
									Dim sizeWord As SizeF = g.MeasureString(sFirstWord, f)

									' The first word on a line is always placed, even when it is
									' wider than w, so an over-long word cannot stall the loop.
									If ((iTotalTextWidth + sizeWord.Width <= w) Or (iTotalTextWidth = 0)) Then

										' // Add the spaces to a copy of the word.
										sFirstWord = sFirstWord.PadRight(sFirstWord.Length + iExtraSpaceToAdd)
										'this is just to trick extra spaces of the word 
										Dim sf As StringFormat = New StringFormat()
										' Trailing spaces must be measured so that the padding
										' after the word is kept when drawing.
										sf.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.MeasureTrailingSpaces
										Dim sizeWord2 As SizeF = g.MeasureString(sFirstWord, f, 10000, sf)


										Dim iTextWidthWithoutTrailingSpaces As Integer = CInt(sizeWord.Width)
										Dim x As Integer = tlx + iTotalTextWidth
										Dim iY As Integer = tly + iScreenTextHeight


										If (bDraw) Then
											Dim fontWord As Font = f
											Dim brWord As Brush
											If (iLinkState = ELinkState.LinkText) Then
												brWord = g_brushLink
											ElseIf (iLinkState = ELinkState.Normal) Then
												brWord = brushNormal
											Else
												gStop()
											End If

											g.DrawString(sFirstWord, fontWord, brWord, x, iY, sf)

											If (iLinkState = ELinkState.LinkText) Then
												' // Do the underline.
												Dim yBottom As Integer = iY + CInt(iFontHeight * 0.9)
												Dim iPenWidth As Integer = CInt(iFontHeight / 15)
												' g_penLink is shared by all renderers. It is
												' disposed and replaced only when the needed width
												' changes.
												If (g_penLink.Width <> iPenWidth) Then
													g_penLink.Dispose()
													g_penLink = New Pen(Color.Blue, iPenWidth)
												End If
												g.DrawLine(g_penLink, x, yBottom, x + iTextWidthWithoutTrailingSpaces, yBottom)
											End If
										End If

										' Strict comparisons, so a point exactly on a word edge
										' misses. The vertical extent uses iFontHeight, not the
										' measured height.
										If ((iXat > x) And (iYat > iY) And (iXat < x + iTextWidthWithoutTrailingSpaces) And (iYat < iY + iFontHeight)) Then

											' // If the click falls in this word, make the word the link.
											If (iLinkState = ELinkState.LinkText) Then
												sLink = sLinkText
											End If

										End If

										' // Work out the appropriate way to display the text.
										' The next word starts after this one's trailing spaces;
										' Mono's MeasureString adds no padding to stand for them.
										iTotalTextWidth += CInt(sizeWord2.Width)

										iINextWord = iILineEnd
										' Only a lone first word can overflow. It ends the line,
										' and the preferred width is clamped to w.
										If (iTotalTextWidth > w) Then
											bFinishedLine = True
											eNewLineKind = ENewLine.Soft
											m_iPreferedWidth = w
										ElseIf (m_iPreferedWidth < iTotalTextWidth) Then

											' // Need an adjustment to the actual width by adding on the space, cos we
											' // added some space to the end of the string to measure, and the extra
											' // as part of the measure will be stripped out by the text render routine.
											m_iPreferedWidth = iTotalTextWidth
										End If
									Else
										' iINextWord is not advanced, so the word that did not fit
										' starts the next line.
										eNewLineKind = ENewLine.Soft
										bFinishedLine = True
									End If
								End If
							End If
						End If

						' A line adds height only if it advanced past its start. A lone CR
						' advances by one and so counts as a blank line.
						If (bFinishedLine And (iINextWord > iWordBegin)) Then
							iScreenTextHeight += iFontHeight
						End If

					End While
				Else
					bFinishedMainLoop = True
				End If
			End While
			' Lines times iFontHeight. For example 3 lines at 16 gives 48.
			m_iPreferedHeight = iScreenTextHeight
			Return sLink
		End Function


		Public Function IsRenderableValueTheSame(ByVal value As System.Object) As Boolean Implements IRenderer.IsRenderableValueTheSame
			' Compares the raw text, link markup included.
			Return (m_sText = CStr(value))
		End Function
	End Class
End Namespace
