' Custom-painted step page: LoadStep fills m_desc, LoadSelf parses its tagged lines into CStepPara
' paragraphs, and OnPaint lays them out top to bottom, with pictures left or centred and text to
' the right of left-aligned pictures. Each paint rebuilds the lists of link and picture rectangles
' that the mouse handlers hit-test, so clicks always match the layout last drawn. A link click
' raises Event_OnLink with the line's target; a picture click opens the image scaled to the screen
' in a modal WPicture. Painting also measures the content height, which ReFormat uses to size the
' vertical scroll bar, whose value shifts the layout through m_iDataTop.
Imports System.Collections.ObjectModel
Imports IXTETO.UI_ApplyTest

Namespace UI_Step

    Public Class WStep

        ''' <summary>
        ''' Pairs a painted image with the rectangle it occupied, so a mouse press can find which
        ''' picture to enlarge.
        ''' </summary>
        Private Class CPicture
            Friend m_img As Image
            Friend m_rect As Rectangle
            Public Sub New(ByVal img As Image, ByVal rect As Rectangle)
                m_img = img
                m_rect = rect
            End Sub
        End Class
        ''' <summary>
        ''' Pairs a linked line with the on-screen rectangle DoText returned for it; the float
        ''' bounds are converted to whole pixels by CInt, which rounds.
        ''' </summary>
        Private Class CLink
            Friend m_line As CLine
            Friend m_rgnHit As Rectangle
            Public Sub New(ByVal line As CLine, ByVal rgnHit As RectangleF)
                m_line = line
                m_rgnHit.X = CInt(rgnHit.X)
                m_rgnHit.Y = CInt(rgnHit.Y)
                m_rgnHit.Width = CInt(rgnHit.Width)
                m_rgnHit.Height = CInt(rgnHit.Height)
            End Sub
        End Class

        ''' <summary>
        ''' Blank space above the first paragraph; OnPaint also adds it once more to the measured
        ''' content height.
        ''' </summary>
        Private Const k_iTopMargin As Integer = 20
        Private Const k_iBotMargin As Integer = 20

        ''' <summary>
        ''' Paragraphs in display order as CStepPara objects; LoadSelf replaces the whole collection
        ''' on every load.
        ''' </summary>
        Private m_zStepParas As New Collection
        ''' <summary>
        ''' Scroll offset applied to every paragraph: 0 at the top, and the negative scroll bar
        ''' value once scrolled.
        ''' </summary>
        Private m_iDataTop As Integer = 0
        Private m_iLeftMargin As Integer = 0

        ''' <summary>
        ''' Source of the tagged lines LoadSelf parses and of m_sDir, the directory image paths are
        ''' resolved against.
        ''' </summary>
        Private m_desc As CStep_Desc = New CStep_Desc
        Private m_zLinks As Collection(Of CLink) = New Collection(Of CLink) 'List of links, delivered - repopulated at OnPaint
        Private m_zPictures As Collection(Of CPicture) = New Collection(Of CPicture) 'List of pictures that are curretly displayed, delivered - repopulated at OnPaint 
        Public Event Event_OnLink As EventType_OnLink
        ''' <summary>
        ''' Raised with the clicked line's link target; overridable so a derived control can handle
        ''' links before or instead of raising the event.
        ''' </summary>
        Public Overridable Overloads Sub OnLink(ByVal sLink As String)
            RaiseEvent Event_OnLink(Me, New CEventArgs_OnLink(sLink))
        End Sub

        ' ret=false: Not a comment line (a title line, a real line, or an empty line)
        '      ret=false and sHdr empty and sRest empty: Empty line
        '      ret=false and sHdr = *x and sRest <> Empty: Tagged line
        '      ret=false and sHdr empty and sRest <> Empty: Regular line
        ' ret=True:  Comment line
        Private Function AdvanceLine(ByVal zLines As Collection, ByRef iLine As Integer, ByRef sHdr As String, ByRef sRest As String) As Boolean
            Dim bIsComment As Boolean = False
            Dim sLine As String

            sHdr = ""
            sRest = ""
            ' iLine is a 1-based index into the VB Collection and advances by exactly one here, so
            ' the caller's loop ends once it passes Count.
            sLine = zLines(iLine).ToString
            iLine += 1
            If sLine.Length > 0 Then
                bIsComment = (sLine.Substring(0, 1) = "#")
                If Not bIsComment Then
                    ' For a tag line the header is the first two characters and the text starts at
                    ' index 3, skipping one separator: "*i pic.png#200" gives "*i" and
                    ' "pic.png#200". A bare "*" gives empty header and text, so it reads like an
                    ' empty line.
                    If sLine(0) = "*"c Then
                        If sLine.Length >= 2 Then
                            sHdr = sLine.Substring(0, 2)
                            If sLine.Length > 3 Then
                                sRest = sLine.Substring(3).TrimStart
                            Else
                                sRest = ""
                            End If
                        End If
                    Else
                        sRest = sLine
                    End If
                End If
            Else
                sRest = sLine
            End If
            Return bIsComment
        End Function

        ''' <summary>
        ''' Only the LoadStep overload taking a line collection keeps this directory; LoadStep with
        ''' a description replaces m_desc and its directory.
        ''' </summary>
        Public Sub SetTutorialDir(ByVal sTutorialDir As String)
            m_desc.m_sDir = sTutorialDir
        End Sub

        Protected Overloads Overrides Sub OnFontChanged(ByVal e As EventArgs)
            MyBase.OnFontChanged(e)

            ' The derived title, body and link fonts must follow the control font, or text would
            ' keep painting at the old size.
            ReviewFonts()
        End Sub

        Private m_fontBigTitle As Font
        Private m_fontSmallTitle As Font
        Private m_fontBody As Font
        Private m_fontLink As Font

        Private m_iBigTitleFontHeight As Integer = 0
        Private m_iSmallTitleFontHeight As Integer = 0
        Private m_iBodyFontHeight As Integer = 0
        Private m_iDataHeight As Integer = 0

        Private Sub ReviewFonts()
            If Me.Font IsNot Nothing Then
                ' Body text uses the control font, small titles its bold form, big titles 1.5
                ' times its size (an 8 pt font gives 12 pt) and links its underlined form.
                m_fontBody = Me.Font
                m_fontSmallTitle = New Font(Me.Font, FontStyle.Bold)
                m_fontBigTitle = New Font(Me.Font.FontFamily, CSng(Me.Font.Size * 1.5), FontStyle.Regular, Me.Font.Unit)
                m_fontLink = New Font(Me.Font, FontStyle.Underline)
                m_iBodyFontHeight = m_fontBody.Height
                m_iSmallTitleFontHeight = m_fontSmallTitle.Height
                m_iBigTitleFontHeight = m_fontBigTitle.Height
            End If
        End Sub

        Sub New()
            InitializeComponent()
            ReviewFonts()
            ' ResizeRedraw repaints the whole control on resize, needed because paragraph widths
            ' and picture centring are derived from the current width in OnPaint.
            SetStyle(ControlStyles.ResizeRedraw, True)
            Me.BackColor = Color.Empty
        End Sub

        Public Overrides Property BackColor() As Color
            Set(ByVal Value As Color)
                MyBase.BackColor = Value
            End Set
            Get
                Return MyBase.BackColor
            End Get
        End Property

        ''' <summary>
        ''' Returns the first link whose rectangle from the most recent paint contains the point;
        ''' before any paint the list is empty and the result is Nothing. The rectangles are already
        ''' in scrolled client coordinates, matching mouse locations.
        ''' </summary>
        Private Function GetLinkAt(ByVal ptAt As Point) As CLink
            For Each link As CLink In m_zLinks
                If link.m_rgnHit.Contains(ptAt) Then
                    Return link
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Same lookup for pictures, using the rectangles recorded by the last OnPaint.
        ''' </summary>
        Private Function GetPictureAt(ByVal ptAt As Point) As CPicture
            For Each picture As CPicture In m_zPictures
                If picture.m_rect.Contains(ptAt) Then
                    Return picture
                End If
            Next

            Return Nothing
        End Function

        Protected Overloads Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseMove(e)


            ' The hand cursor marks anything clickable: a link or a picture.
            If Not (GetLinkAt(e.Location) Is Nothing) Or Not (GetPictureAt(e.Location) Is Nothing) Then
                Me.Cursor = Cursors.Hand
            Else
                Me.Cursor = Cursors.Default
            End If
        End Sub

        Protected Overloads Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseDown(e)

            ' A link press raises Event_OnLink with the line's target; the picture check below
            ' still runs on the same press.
            Dim link As CLink = GetLinkAt(e.Location)
            If (Not link Is Nothing) Then
                OnLink(link.m_line.m_sLinkTarget)
            End If

            Dim full_size As Size
            Dim aspect_ratio As Double
            Dim current_screen_size As Size
            Dim new_form As WPicture

            Dim picture As CPicture = GetPictureAt(e.Location)
            If (Not picture Is Nothing) Then
                ' The picture opens at its full pixel size unless that exceeds the primary screen
                ' less 10 pixels each way, in which case it is scaled down keeping its aspect
                ' ratio.
                full_size = picture.m_img.Size
                current_screen_size = My.Computer.Screen.Bounds.Size
                current_screen_size.Width = current_screen_size.Width - 10
                current_screen_size.Height = current_screen_size.Height - 10

                ' Screens of 20 pixels or less in either dimension leave no room, so no dialog
                ' opens.
                If current_screen_size.Width > 10 And current_screen_size.Height > 10 Then

                    ' Example: a 3000x2000 image on a 1920x1080 screen has ratio 1.5 and limits
                    ' 1910x1070; height is cut to 1070 and width becomes 1605, which fits, giving
                    ' 1605x1070.
                    aspect_ratio = full_size.Width / full_size.Height

                    If (full_size.Height > current_screen_size.Height) Then
                        full_size.Height = current_screen_size.Height
                        full_size.Width = CInt(full_size.Height * aspect_ratio)
                    End If

                    ' If we would be wider than the screen, shrink to fit
                    If (full_size.Width > current_screen_size.Width) Then
                        ' Checked after the height, so a wide image such as 4000x1000 (ratio 4) is
                        ' cut to width 1910 and height 478.
                        full_size.Width = current_screen_size.Width
                        full_size.Height = CInt(full_size.Width / aspect_ratio)
                    End If

                    new_form = New WPicture
                    new_form.Size = full_size
                    new_form.BackgroundImage = picture.m_img
                    ' ShowDialog blocks until WPicture closes itself on the next click or key; the
                    ' form is then disposed here.
                    new_form.ShowDialog()
                    new_form.Dispose()
                End If

            End If
        End Sub

        '  Given a string sText as well as the starting position iAt, return index of the first non-" " character,
        '     starting at iAt
        Public Function SkipSpace(ByVal sText As String, ByVal iAt As Integer) As Integer
            ' If only spaces remain the result is sText.Length, and an iAt already at or past the
            ' end comes back unchanged.
            Do While iAt < sText.Length
                If sText(iAt) <> " "c Then
                    Exit Do
                End If
                iAt += 1
            Loop
            Return iAt
        End Function
        '  Given a string sText as well as the starting position iAt, return index of the first " " character,
        '     starting at iAt
        Public Function SkipNonSpace(ByVal sText As String, ByVal iAt As Integer) As Integer
            ' Returns sText.Length when no space follows iAt.
            Do While iAt < sText.Length
                If sText(iAt) = " "c Then
                    Exit Do
                End If
                iAt += 1
            Loop
            Return iAt
        End Function


        Protected Overloads Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            Dim iImgLeft As Integer
            Dim iYPara As Integer
            Dim iYBeforeText As Integer
            Dim iYAfterPic As Integer
            Dim iYAfterText As Integer
            Dim iLeftText As Integer
            Dim iWidth As Integer
            Dim iFirstLink As Integer
            Dim iLastLink As Integer
            Dim iWidthImage As Integer
            Dim fontText As Font

            MyBase.OnPaint(e)

            ' Layout starts at the scroll offset plus the top margin; iYPara then moves down
            ' paragraph by paragraph.
            iYPara = m_iDataTop + k_iTopMargin ' The working Y of the upper edge of current para
            iLeftText = 0 ' The working X of the left edge of current para text
            ' The usable width stops 5 pixels left of the scroll bar but never falls below 300,
            ' even in a narrower control: a scroll bar at x 200 still gives 300.
            iWidth = c_vsb.Left - 5
            If iWidth < 300 Then
                iWidth = 300
            End If
            iYAfterPic = 0
            iYAfterText = 0
            iYBeforeText = 0
            iFirstLink = 0
            iLastLink = 0
            iWidthImage = iWidth
            fontText = Nothing

            ' Separator paragraphs are drawn with this 8-pixel pale orange pen.
            Dim penLine As New Pen(Color.FromArgb(255, 255, 230, 180), 8)
            m_zLinks.Clear() ' Since painting re-populates links
            m_zPictures.Clear()

            Dim sizeSpace As System.Drawing.SizeF
            Dim rxImageTopLeft As Integer
            Dim iImageHeight, iImageWidth As Integer
            Dim rectTextBounds As Rectangle
            Dim rcBoundsExtra As Rectangle
            Dim rgnSave As Region

            ' For each para, display the image first (if it's there),
            '    then the text
            For Each StepPara As CStepPara In m_zStepParas
                ' Each paragraph starts again at the left margin with the full width; a picture
                ' narrows the text area only within its own paragraph.
                iLeftText = m_iLeftMargin
                iWidthImage = iWidth - m_iLeftMargin

                ' A separator takes 12 pixels: its centre sits 4 below the previous bottom so the
                ' 8-pixel stroke starts right there, and the next paragraph begins 8 below the
                ' centre, leaving a 4-pixel gap.
                If StepPara.m_StepParaType = EStepParaType.Line Then
                    iYPara = iYPara + CInt(penLine.Width / 2)
                    e.Graphics.DrawLine(penLine, iLeftText, iYPara, iLeftText + iWidthImage, iYPara)
                    iYPara = iYPara + CInt(penLine.Width)
                Else
                    ' Text and picture bottoms both start at the paragraph top; whichever ends
                    ' lower sets where the next paragraph begins.
                    iYAfterText = iYPara
                    iYAfterPic = iYPara

                    If (Not StepPara.m_Img Is Nothing) Then
                        ' A set width scales the height to keep the ratio: an 800x600 image at
                        ' width 200 is drawn 200x150. Width 0 draws it at its own size.
                        If (StepPara.m_pxPicWidth <> 0) Then
                            iImageWidth = StepPara.m_pxPicWidth
                            iImageHeight = CInt(StepPara.m_Img.Height * (iImageWidth / StepPara.m_Img.Width))
                        Else
                            iImageWidth = StepPara.m_Img.Width
                            iImageHeight = StepPara.m_Img.Height
                        End If

                        rxImageTopLeft = iLeftText
                        ' Centring uses the whole column width: width 600 and an image 200 wide
                        ' put the image 200 pixels in from the text left.
                        If StepPara.p_PicAllign = EPicAlign.Middle Then
                            rxImageTopLeft = iLeftText + CInt((iWidth - iImageWidth) / 2)
                        End If

                        ' High-quality interpolation and pixel offset matter because the image may
                        ' be drawn at a size other than its own.
                        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                        e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                        e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

                        e.Graphics.DrawImage(StepPara.m_Img, rxImageTopLeft, iYPara, iImageWidth, iImageHeight)

                        ' Recorded so a mouse press on the image can open it full size.
                        m_zPictures.Add(New CPicture(StepPara.m_Img, New Rectangle(rxImageTopLeft, iYPara, iImageWidth, iImageHeight)))

                        iImgLeft = rxImageTopLeft
                        ' Text goes 10 pixels right of the picture, and its width shrinks to what
                        ' remains of the column.
                        iLeftText = iImgLeft + iImageWidth + 10
                        iWidthImage = iWidth - iLeftText
                        iYAfterPic += iImageHeight ' The y coord of the first pixel under the image
                    End If  ' If image is present

                    ' Text is drawn only when more than 100 pixels are left beside the picture;
                    ' otherwise the lines are skipped and add no height.
                    If iWidthImage > 100 And StepPara.p_iLines > 0 Then

                        Select Case StepPara.m_StepParaType
                            Case EStepParaType.BigTitle
                                fontText = m_fontBigTitle
                            Case EStepParaType.SmallTitle
                                fontText = m_fontSmallTitle
                            Case EStepParaType.Body
                                fontText = m_fontBody
                        End Select
                        iYBeforeText = iYPara
                        For Each line As CLine In StepPara.m_zText
                            ' Lines stack downward from the paragraph top; Height starts at 0, and
                            ' the step at the end of the loop reads rcBoundsExtra.Height after the
                            ' DoText call.
                            rcBoundsExtra = New Rectangle(iLeftText, iYBeforeText, iWidthImage, 0)
                            sizeSpace = rcBoundsExtra.Size

                            iFirstLink = 0
                            iLastLink = 0

                            ' Non-link lines pass 0 and 0, the same equal pair that CLine treats
                            ' as no link.
                            If line.p_bLink Then
                                iFirstLink = line.m_iLinkFirst
                                iLastLink = line.m_iLinkLast
                            End If

                            ' The first pass draws the whole line in black; for a link line the
                            ' returned rectangle becomes the link's clip and hit area.
                            rectTextBounds = DoText(e.Graphics, fontText, line.m_sText, _
                               Color.Black, iFirstLink, iLastLink, rcBoundsExtra)

                            If line.p_bLink Then
                                ' The line is drawn again in the blue underlined link font,
                                ' clipped to that rectangle so only what lies inside it is
                                ' recoloured over the black. Graphics.Clip hands back a copy, so
                                ' the saved region is restored and then disposed.
                                rgnSave = e.Graphics.Clip

                                e.Graphics.SetClip(rectTextBounds)
                                DoText(e.Graphics, m_fontLink, line.m_sText, _
                                   Color.Blue, 0, 0, rcBoundsExtra)

                                m_zLinks.Add(New CLink(line, rectTextBounds))

                                e.Graphics.Clip = rgnSave
                                rgnSave.Dispose()

                            End If

                            iYBeforeText = iYBeforeText + rcBoundsExtra.Height

                        Next
                        ' Example: a 150-pixel picture beside three 15-pixel lines ends the text
                        ' at +45, so the picture's bottom at +150 decides where the next paragraph
                        ' starts.
                        If iYBeforeText > iYAfterText Then ' Update iYAfterText from iYBeforeText 
                            iYAfterText = iYBeforeText
                        End If
                    End If  ' If there is text AND room for it

                    If iYAfterText > iYAfterPic Then
                        iYPara = iYAfterText
                    Else
                        iYPara = iYAfterPic
                    End If
                End If
            Next
            penLine.Dispose()
            ' Content height excludes the scroll offset: with m_iDataTop -100 and a final iYPara
            ' of 520, content spans 600 pixels and the result is 640, counting the top margin
            ' twice.
            m_iDataHeight = iYPara - m_iDataTop + k_iTopMargin
        End Sub

        Private Sub ReFormat()
            ' Uses the height measured by the last paint, so it must run after one. A WinForms
            ' scroll bar tops out at Maximum - LargeChange + 1, so 640 pixels of content in a
            ' 400-pixel control scroll through 0 to 241, stopping with the content bottom at the
            ' control bottom. SmallChange is a fiftieth of the content: 640 gives 13.
            If m_iDataHeight > Me.Height Then
                c_vsb.Minimum = 0
                c_vsb.Maximum = m_iDataHeight
                c_vsb.LargeChange = Me.Height
                c_vsb.SmallChange = CInt(m_iDataHeight / 50)
                c_vsb.Visible = True
            Else
                c_vsb.Visible = False
            End If
        End Sub

        Protected Overloads Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            MyBase.OnSizeChanged(e)
            ' Resizing re-checks the scroll bar against the height from the latest paint.
            ReFormat()

        End Sub

        Private Sub AddPara(ByVal zStepParas As Collection, ByVal StepPara As CStepPara, ByVal sHeading As String)
            ' Only the first paragraph of a page brings a big title with it, holding the current
            ' heading; if no *s or *h line came before the first content, the page gets no title
            ' at all.
            If zStepParas.Count = 0 AndAlso _
               sHeading <> "" Then
                Dim ParaTitle As CStepPara = New CStepPara(EStepParaType.BigTitle)

                ParaTitle.AddTextLine(sHeading)
                zStepParas.Add(ParaTitle)
            End If
            zStepParas.Add(StepPara)
        End Sub

        ' A leading ">" or "<" (the picture's alignment) stays in front of the directory.
        Private Function ImgPath(ByVal sPathImg As String) As String
            ' Example: ">pics\a.png" in directory "C:\tut" becomes ">C:\tut\pics\a.png", and
            ' LoadWithImg later strips the ">". Path.Combine returns the second part unchanged
            ' when it is already rooted.
            If sPathImg.StartsWith(">") Or sPathImg.StartsWith("<") Then Return sPathImg(0) & IO.Path.Combine(m_desc.m_sDir, sPathImg.Substring(1))
            Return IO.Path.Combine(m_desc.m_sDir, sPathImg)
        End Function

        Public Sub BreakDownImgDesc(ByVal sText As String, ByRef sPath As String, ByRef iWidth As Integer)

            Dim iSharp As Integer

            ' Example: "pic.png#200" gives path "pic.png" and width 200. Texts of three characters
            ' or less, or with no "#" after the first character, are used whole as the path with
            ' width 0.
            If sText.Length > 3 Then
                iSharp = sText.IndexOf("#"c)
                If iSharp > 0 Then
                    sPath = sText.Substring(0, iSharp)
                    Try
                        ' A width that is not a number leaves iWidth as the caller passed it; both
                        ' callers here pass 0.
                        iWidth = CInt(sText.Substring(iSharp + 1))
                    Catch e As Exception
                    End Try
                    Exit Sub
                End If
            End If

            sPath = sText

            iWidth = 0
        End Sub

        Public Sub LoadSelf()

            Dim bComment As Boolean
            Dim iLine As Integer
            Dim sHdr As String
            Dim sText As String
            Dim sTitle As String
            Dim zLines As Microsoft.VisualBasic.Collection

            Dim stepPara As CStepPara
            ' Parsing reads m_desc, so LoadStep must set it first; the old paragraphs are
            ' discarded below.
            zLines = m_desc.m_zLines

            m_iDataTop = 0
            m_zStepParas = New Collection
            ' VB Collection indexes start at 1.
            iLine = 1
            sHdr = ""
            sTitle = ""
            sText = ""

            ' Each pass consumes one or more lines: a *p tag also consumes the lines up to its *e.
            Do While iLine <= zLines.Count
                bComment = AdvanceLine(zLines, iLine, sHdr, sText)
                If Not bComment Then
                    Select Case sHdr
                        ' *s and *h both set the heading, the later one winning, but AddPara uses
                        ' it only for the title before the first paragraph.
                        Case "*s" 'step title
                            sTitle = sText
                        Case "*h" 'if step has h grab that
                            sTitle = sText
                        Case "*c" 'copy text into clip board
                            ' The text is put on the clipboard at load time; nothing is drawn for
                            ' it.
                            Clipboard.SetDataObject(sText)
                        Case "*i"
                            ' A standalone image defaults to centred and is added only if it
                            ' loads, so a missing file leaves nothing on the page.
                            If sText <> "" Then
                                stepPara = New CStepPara(EStepParaType.Body)
                                Dim sPathImg As String = ""
                                Dim iWidth As Integer = 0
                                BreakDownImgDesc(sText, sPathImg, iWidth)
                                If stepPara.LoadWithImg(ImgPath(sPathImg), iWidth, EPicAlign.Middle) Then
                                    AddPara(m_zStepParas, stepPara, sTitle)
                                End If
                            End If

                        Case "*T"
                            If sText <> "" Then
                                stepPara = New CStepPara(EStepParaType.SmallTitle)
                                stepPara.AddTextLine(sText)
                                AddPara(m_zStepParas, stepPara, sTitle)
                            End If

                            'tag to support horizontal rows
                            ' this will simply put a straight row across the screen
                        Case "*t"
                            ' Adds a separator, then the rest of the tag line as body text (a
                            ' single space when empty).
                            stepPara = New CStepPara(EStepParaType.Line)
                            AddPara(m_zStepParas, stepPara, sTitle)
                            AddPlainTextPara(sText, m_zStepParas, sTitle)

                            'Picture with the following text lines beside it, up to *e
                        Case "*p"
                            ' Left alignment lets the following lines sit to the right of the
                            ' picture; the paragraph is added even if the image fails to load,
                            ' keeping its text.
                            stepPara = New CStepPara(EStepParaType.Body)
                            Dim sPathImg As String = ""
                            Dim iWidth As Integer = 0
                            BreakDownImgDesc(sText, sPathImg, iWidth)

                            stepPara.LoadWithImg(ImgPath(sPathImg), iWidth, EPicAlign.Left)
                            ' sHdr is still "*p" on entry, so the loop runs until a "*e" line or
                            ' the end; tagged lines inside are consumed without effect, and blank
                            ' lines become a space so they still count as text lines.
                            Do While sHdr <> "*e" And iLine <= zLines.Count
                                bComment = AdvanceLine(zLines, iLine, sHdr, sText)
                                If Not bComment Then
                                    Select Case sHdr
                                        Case ""
                                            If sText = "" Then
                                                sText = " "
                                            End If
                                            stepPara.AddTextLine(sText)
                                    End Select
                                End If
                            Loop

                            AddPara(m_zStepParas, stepPara, sTitle)

                        Case "" 'just a line of text 
                            ' Each untagged line becomes its own body paragraph, so plain lines
                            ' never merge; an empty line still makes one.
                            AddPlainTextPara(sText, m_zStepParas, sTitle)
                        Case Else

                            ' An unknown tag line is skipped.
                            If Debugger.IsAttached Then Debugger.Break()
                    End Select
                End If
            Loop

            ' Resetting the value scrolls back to the top. Invalidate plus Update paints at once,
            ' so m_iDataHeight describes the new content before ReFormat sizes the scroll bar from
            ' it.
            c_vsb.Value = 0
            Me.Invalidate()
            Me.Update()
            ReFormat()
        End Sub

        Public Sub LoadStep(ByVal desc As CStep_Desc)
            ' Replacing the description also replaces its image directory.
            m_desc = desc
            LoadSelf()
        End Sub

        Public Sub LoadStep(ByVal zLines As Microsoft.VisualBasic.Collection)
            ' Keeps the current directory, whether set by SetTutorialDir or by an earlier
            ' description.
            Me.m_desc.m_zLines = zLines
            LoadSelf()
        End Sub


        Private Sub AddPlainTextPara(ByVal sText As String, ByVal zStepParas As Collection, ByVal sHeading As String)
            Dim stepPara As CStepPara


            stepPara = New CStepPara(EStepParaType.Body)
            If sText = "" Then sText = " "
            stepPara.AddTextLine(sText)
            AddPara(m_zStepParas, stepPara, sHeading)
        End Sub

        Private Sub c_vsb_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_vsb.ValueChanged
            ' Scrolling by v pixels draws content v pixels higher; the full repaint also moves the
            ' recorded link and picture rectangles.
            m_iDataTop = -c_vsb.Value
            Me.Invalidate()
        End Sub

    End Class

End Namespace
