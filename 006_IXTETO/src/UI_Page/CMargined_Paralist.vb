' Lays out a panel's data area, which inherits CMargined. CPara paragraphs are stacked down from
' p_ptDataTopLeft, with flat buttons in a row beneath them and optional help text lines painted
' below every child. FormatDataToWidth sets the paragraph width, shares any spare panel height
' among auto-size paragraphs, places paragraphs and buttons, and stores the result in p_sizeData.
' One front-and-centre control is kept centred and above the other children. Font and window-name
' changes are passed down to paragraphs and buttons, and a double-click clears the help lines.
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Generic

Namespace UI_Page
    Class CMargined_Paralist
        Inherits CMargined

        Private m_cFrontAndCenter As Control ' lable on top of every basic organiser
        Protected Overrides Sub OnControlAdded(ByVal e As System.Windows.Forms.ControlEventArgs)
            MyBase.OnControlAdded(e)
            ' Each newly added child goes to the top of the z-order, so the front-and-centre
            ' control is raised again to stay above buttons and paragraphs added after it.
            If Not m_cFrontAndCenter Is Nothing Then
                m_cFrontAndCenter.BringToFront()
            End If
        End Sub

        Sub SetFrontAndCenter(ByVal cFrontAndCenter As Control)
            If Not m_cFrontAndCenter Is Nothing Then
                ' The previous control is only removed from Controls, not disposed; passing
                ' Nothing just removes it.
                Controls.Remove(m_cFrontAndCenter)
            End If
            m_cFrontAndCenter = cFrontAndCenter
            If Not cFrontAndCenter Is Nothing Then
                ' Division gives a Double that is rounded on assignment: a 300-wide display area
                ' and a 101-wide control give 150 - 50.5 = 99.5, stored as 100. The position is
                ' set only here; Anchor None then keeps the control at its relative place when the
                ' panel resizes.
                cFrontAndCenter.Left = DisplayRectangle.Width / 2 - cFrontAndCenter.Width / 2
                cFrontAndCenter.Top = DisplayRectangle.Height / 2 - cFrontAndCenter.Height / 2
                cFrontAndCenter.Anchor = AnchorStyles.None
                Controls.Add(cFrontAndCenter)
                cFrontAndCenter.BringToFront()
            End If
        End Sub

        Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
            MyBase.OnFontChanged(e)
            Dim p As CPara
            For Each p In m_zParas
                p.Font = Font
            Next
        End Sub
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            Dim c As CFlatButton
            For Each c In m_zButtons
                ' Buttons are named after the panel: a panel named Main gives a button captioned
                ' OK the name Main.OK.
                c.SetWinName(sWinName & "." & c.Text)
            Next
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            Dim c As CFlatButton
            For Each c In m_zButtons
                c.ClearWinName()
            Next
        End Sub
        Public Function AddButton(ByVal sButton As String, ByVal colorFace As System.Drawing.Color, ByVal iWidth As Integer, ByVal Brightness As EBrightness, Optional ByVal sToolTip As String = "") As CFlatButton
            Dim c As New CFlatButton(sButton, colorFace, iWidth, sToolTip, 0)
            c.p_bDim = (Brightness = EBrightness.Dimn)
            ' The button is kept both as a child control and in m_zButtons, which
            ' FormatDataToWidth lays out and the WinName methods walk.
            Me.Controls.Add(c)
            m_zButtons.Add(c)
            Return c
        End Function
        Dim m_zButtons As New Collection
        Dim m_zParas As New Collection
        ReadOnly Property p_zParas() As Collection
            Get
                Return m_zParas
            End Get
        End Property
        Dim m_ptDataTopLeft As Point
        Property p_ptDataTopLeft() As Point
            Get
                Return m_ptDataTopLeft
            End Get
            Set(ByVal Value As Point)
                m_ptDataTopLeft = Value
            End Set
        End Property
        ''' <summary>
        ''' -1, like any value not above zero, means FormatDataToWidth applies no minimum width.
        ''' </summary>
        Dim m_iMinimumDataWidth As Integer = -1
        Property p_iMinimumDataWidth() As Integer
            Get
                Return m_iMinimumDataWidth
            End Get
            Set(ByVal Value As Integer)
                m_iMinimumDataWidth = Value
            End Set
        End Property
        Friend Sub FormatDataToWidth()
            Dim iDataWidth, iDataHeight, iAdditionalHeigt, iUsedHeight As Integer
            Dim zAutoHeight As New Collection
            iDataWidth = p_HGap
            ' Width starts at p_HGap and is raised only by a larger positive minimum: p_HGap 200
            ' with minimum 250 gives 250, and with -1 gives 200.
            If iDataWidth < m_iMinimumDataWidth And m_iMinimumDataWidth > 0 Then
                iDataWidth = m_iMinimumDataWidth
                m_sizeData.Width = m_iMinimumDataWidth
            Else
                m_sizeData.Width = iDataWidth
            End If

            Dim ptLoc As Point = m_ptDataTopLeft

            For Each para As CPara In m_zParas
                If Not para.p_bIsHiddenFromView Then
                    para.ReformatToPosition(m_sizeData.Width)
                    ' Auto-size paragraphs count only their minimum height here; they are grown
                    ' afterwards from whatever height is left.
                    If para.p_bAutoSize Then
                        zAutoHeight.Add(para)
                        iUsedHeight = iUsedHeight + para.p_iMinHeight
                    Else
                        iUsedHeight = iUsedHeight + para.Height
                    End If
                End If

            Next
            iUsedHeight = iUsedHeight + m_iDataHeightOverhead


            ' Spare panel height is split evenly among auto-size paragraphs: height 400, used 250
            ' and two of them gives each its minimum plus 75. With no spare height they fall back
            ' to their minimum.
            If Me.Height > iUsedHeight Then
                If zAutoHeight.Count > 0 Then
                    iAdditionalHeigt = (Me.Height - iUsedHeight) / zAutoHeight.Count
                    For Each p As CPara In zAutoHeight
                        p.Height = p.p_iMinHeight + iAdditionalHeigt
                    Next
                End If
            Else
                For Each p As CPara In zAutoHeight
                    p.Height = p.p_iMinHeight
                Next
            End If

            ' Paragraphs are stacked downward from p_ptDataTopLeft in collection order, with no
            ' gap between them.
            For Each para As CPara In m_zParas
                para.Location = ptLoc
                ptLoc.Y = ptLoc.Y + para.Height
            Next
            iDataHeight = ptLoc.Y
            ' Buttons form one row that does not wrap, 4 pixels below the last paragraph. The row
            ' starts 4 right of p_LeftEdge with buttons 4 apart, and the data height ends 4 below
            ' their bottom.
            If m_zButtons.Count > 0 Then
                ptLoc.Y = ptLoc.Y + 4
                iDataHeight = ptLoc.Y
                Dim x As Integer = Me.p_LeftEdge + 4
                For Each b As CFlatButton In m_zButtons
                    b.Top = ptLoc.Y
                    b.Left = x
                    x = x + b.Width + 4
                    iDataHeight = b.Bottom + 4
                Next
            End If
            ' Height is measured from the data top: a top of 10 and content ending at 210 give
            ' 200, plus the overhead.
            m_sizeData.Height = iDataHeight - m_ptDataTopLeft.Y + m_iDataHeightOverhead
        End Sub
        Private m_iDataHeightOverhead As Integer = 0
        Overridable Property p_iDataHeightOverhead() As Integer
            Get
                Return m_iDataHeightOverhead
            End Get
            Set(ByVal Value As Integer)
                m_iDataHeightOverhead = Value
            End Set
        End Property
        Sub New()
            MyBase.New()
            SetAllMargins(0)
        End Sub
        Friend Sub ClearParas()
            ' Only the list is replaced; the Controls collection is not touched.
            m_zParas = New Collection
        End Sub
        Dim m_sizeData As Size
        ReadOnly Property p_sizeData() As Size
            Get
                Return m_sizeData
            End Get
        End Property
        Dim m_sHintId As String = ""
        Friend Sub SetHintId(ByVal sHintId As String)
            m_sHintId = sHintId
        End Sub
        Dim m_zLines As New Collection
        Friend Sub AddLine(ByVal sLine As String)
            m_zLines.Add(sLine)
        End Sub
        Friend Sub ClearHelpLines()
            m_zLines = New Collection
            Invalidate()
        End Sub
        Friend Sub ClearLines()
            ' Unlike ClearHelpLines, this also reports the hint id to modHelp as unwanted by the
            ' user.
            UI_Help.modHelp.HintIsUnwantedMyUser(m_sHintId)
            ClearHelpLines()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)
            If Not m_zLines Is Nothing AndAlso m_zLines.Count > 0 Then
                Dim c As Control
                Dim s As String
                Dim iX, iY As Integer
                ' Text starts at the leftmost of p_LeftEdge and every child's left edge, 4 pixels
                ' below the lowest child bottom or p_TopEdge. Each line sits Font.Height + 3 below
                ' the previous one, so 16 pixels apart for a 13-pixel font.
                iX = p_LeftEdge
                iY = p_TopEdge
                For Each c In Controls
                    If iX > c.Left Then
                        iX = c.Left
                    End If
                    If iY < c.Bottom Then
                        iY = c.Bottom
                    End If
                Next
                iY = iY + 4
                For Each s In m_zLines
                    e.Graphics.DrawString(s, Font, Brushes.Black, iX, iY)
                    iY = iY + Font.Height + 3
                Next
            End If

        End Sub

        Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
            MyBase.OnDoubleClick(e)
            ClearLines()
        End Sub
    End Class
End Namespace
