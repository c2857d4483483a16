' Owner-drawn list control that paints rows from its item collection and tracks either one
' selected index or a set of multi-selected items. Mouse movement goes through ProccessMouseAt,
' which updates the rollover row, shows or hides a small extender button beside Extender-style
' popup rows, and shows tooltips. A mouse press sets the selection in OnMouseDown, then OnClick
' either opens a cascading WDropDown for a popup item or raises Event_ItemClicked. User actions
' are recorded through g_MacroManager under action ids that DoAct later replays. Row layout
' depends on m_ItemHeight and m_iDataTop, which SetHeight, the margins and the scroll bar keep
' current.
Option Strict On
Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Imports TestScript
Imports IXTETO.Macro

Namespace general
    Friend Class CListBox
        Inherits IXTETO.UI_Page.CMargined


        ''' <summary>
        ''' Visual state DrawItem works out for each row to pick its brush colours. Dissabled
        ''' applies when the whole control is disabled. DissabledMenuItem applies to a single item
        ''' whose IEnable reports it is not enabled. GreyLighted applies to a selected row while the
        ''' control lacks focus in Grey mode.
        ''' </summary>
        Public Enum EItemState
            Normal
            Highlighted
            Dissabled
            GreyLighted
            DissabledMenuItem
        End Enum

        ''' <summary>
        ''' Decides how a selected row is drawn while the control is not active (m_bActive False).
        ''' In single selection mode, None hides the selection. Grey paints the selected row light
        ''' grey. Highlighted paints it the same as when focused.
        ''' </summary>
        Public Enum EInactiveSelectionColorMode
            None
            Grey
            Highlighted
        End Enum


#Region " Rollover Drop Down "
        ''' <summary>
        ''' Currently open child drop-down, or Nothing when closed; p_IsDroppedDown tests only this
        ''' field. Because it is WithEvents, the handlers below receive F8, item clicks, mouse entry
        ''' and visibility changes from whichever drop-down is assigned.
        ''' </summary>
        Private WithEvents m_DropDown As WDropDown


        Public Event Event_DropSownClosed As EventType_NoArgs
        Public Event Event_ItemClicked As EventType_ItemClicked

        ''' <summary>
        ''' The field is cleared before Hide, and assigning Nothing to a WithEvents field detaches
        ''' its handlers. As a result, the VisibleChanged raised by Hide does not re-enter
        ''' m_DropDown_VisibleChanged. Resetting m_indexDropDownParent stops DrawItem from painting
        ''' the parent row as highlighted.
        ''' </summary>
        Public Sub CloseDropDown()
            If Not m_DropDown Is Nothing Then
                Dim DD As WDropDown = m_DropDown
                m_DropDown = Nothing
                DD.Hide()
                DD.ClearWinName()
                TearDownAndDispose_ControlTree(DD)
                m_indexDropDownParent = -1
                OnDropDownClosed(New EventArgs)
            End If
        End Sub


        ''' <summary>
        ''' The drop-down is disposed only on an explicit dispose (disposing True), after the base
        ''' class has released its own resources.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            MyBase.Dispose(disposing)
            If disposing Then
                If Not m_DropDown Is Nothing Then
                    m_DropDown.Dispose()
                    m_DropDown = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' After the base teardown, the open drop-down's control tree is torn down as well, so the
        ''' whole chain of open menus goes with this list.
        ''' </summary>
        Public Overrides Sub DoTearDown()
            MyBase.DoTearDown()
            TearDown_ControlTree(m_DropDown)
        End Sub

        ''' <summary>
        ''' Raised when the mouse enters a child drop-down, so that parents further up the menu
        ''' chain can react.
        ''' </summary>
        Protected Sub OnMouseEnteredChild()
            RaiseEvent Event_MouseEnteredChild(Me, New EventArgs())
        End Sub

        ''' <summary>
        ''' True only while DropDownAt is running; it is set at the start of that method and cleared
        ''' at its end.
        ''' </summary>
        Public ReadOnly Property p_bIsOpeningDropDown() As Boolean
            Get
                Return m_bIsOpeningDropDown
            End Get
        End Property

        ''' <summary>
        ''' True only during ShowToolTipWindow's Show call and while Reformat makes the extender
        ''' visible. Other code can use this to tell these window changes apart from user actions.
        ''' </summary>
        Public ReadOnly Property p_bIsExtending() As Boolean
            Get
                Return m_bExtending
            End Get
        End Property



        Protected Overridable Sub OnDropDownClosed(ByVal e As EventArgs)
            RaiseEvent Event_DropSownClosed(Me, e)
        End Sub
#End Region 'Rollover Drop Down

#Region " Highlight "
        ''' <summary>
        ''' Item store for the rows. Its Event_ListChanged runs ValidateSelection, reassesses the
        ''' scroll bar and repaints.
        ''' </summary>
        Private WithEvents m_zItems As New Items

#End Region 'Highlight

#Region " List "
        ''' <summary>
        ''' Child scroll bar kept at the right edge. It stays hidden until the total row height
        ''' exceeds p_VGap, and its Value shifts m_iDataTop upward.
        ''' </summary>
        Private WithEvents c_VScroll As New VScrollBar
        Private m_bTootTipWindowDeplyed As Boolean = False
        ''' <summary>
        ''' While True, SelectedIndexChanged and SelectedValueChanged events are suppressed, but the
        ''' repaint in their On methods still happens.
        ''' </summary>
        Private m_bSelectionBeingChangedQuietly As Boolean = False
        ''' <summary>
        ''' -1 means no selection. The field starts at 0, and SelectedItem returns Nothing for it
        ''' while the list is empty because 0 is not below Count.
        ''' </summary>
        Private m_iSelectedIndex As Integer
        ''' <summary>
        ''' Row height is Font.Height times this value, rounded by CInt. For example, a 13 px font
        ''' with multiplier 1.5 gives 19.5, which rounds to 20.
        ''' </summary>
        Private m_HeightMultiplier As Double = 1
        Private m_ItemHeight As Integer = 0
        ''' <summary>
        ''' Client y of the first row's top. It equals p_TopEdge minus the scroll value, so it goes
        ''' negative when scrolled down.
        ''' </summary>
        Private m_iDataTop As Integer = 0
        Private m_colorGrid As Color = Color.Gray
        Private m_bGrid As Boolean = False
        Private m_InactiveSelectionColorMode As EInactiveSelectionColorMode = EInactiveSelectionColorMode.Grey
        Private m_bActive As Boolean = False
        Private m_RollOver As ERollOver = ERollOver.Soft
        ''' <summary>
        ''' Row under the mouse, or -1; DrawItem outlines it in Soft rollover mode.
        ''' </summary>
        Private m_indexMouseOver As Integer = -1
        ''' <summary>
        ''' Index of the row whose drop-down is open. It is meaningful only while m_DropDown is not
        ''' Nothing, which is why p_indexDroppedDown returns -1 otherwise.
        ''' </summary>
        Private m_indexDropDown As Integer = 0
        Private mm_bNoClose As Boolean = False
        ''' <summary>
        ''' Row painted as Highlighted while its drop-down is open, or -1 when no drop-down is open.
        ''' </summary>
        Private m_indexDropDownParent As Integer = -1

        Private m_PropagationDirection As EPropagationDirection = EPropagationDirection.Right
        Private m_SelectionMode As ESelectionMode = ESelectionMode.Single
        ''' <summary>
        ''' Last SelectedItem reported through OnSelectedValueChanged; ReviewSelectedValue compares
        ''' against it by reference.
        ''' </summary>
        Private m_OldSelectedItem As Object = Nothing
        ''' <summary>
        ''' Multi-selection set, consulted by DrawItem only in Multiple mode. AddMultiSelection
        ''' keeps Nothing and duplicates out of it.
        ''' </summary>
        Private m_zSelectedItems As New Collection(Of Object)
        ''' <summary>
        ''' Item most recently toggled by DoMultiSelectionItemClicked. ValidateSelection clears it
        ''' once the item leaves the list.
        ''' </summary>
        Private m_itemLastClicked As Object
        ''' <summary>
        ''' When True, a mouse press records a Focus act and takes focus. If focusing fails, the
        ''' press does not change the selection.
        ''' </summary>
        Private m_bTakesFocus As Boolean = True

        ''' <summary>
        ''' Small button shown beside the row of an Extender-style popup item; clicking it opens
        ''' that row's drop-down.
        ''' </summary>
        Private WithEvents m_extender As New CExtender(Me)
        ''' <summary>
        ''' Tracks whether the extender has been set up for a popup. This is separate from its
        ''' Visible property, because Reformat hides it without undeploying it when its row is above
        ''' the screen.
        ''' </summary>
        Private m_bExtenderDeployed As Boolean = False
        Private m_bIsOpeningDropDown As Boolean = False
        Private m_bExtending As Boolean = False

        Friend Event Event_SelectedIndexChanged As EventType_NoArgs
        Friend Event Event_SelectedValueChanged As EventType_NoArgs
        Public Event Event_F8 As EventType_NoArgs
        Private m_TootTipWindow As New CToolTipWindow(Me)
        Friend Event Event_MouseEnteredChild As EventType_NoArgs
        Public ReadOnly Property p_ItemLastClicked() As Object
            Get
                Return m_itemLastClicked
            End Get
        End Property

        Public Property SelectionMode() As ESelectionMode
            Get
                Return m_SelectionMode
            End Get
            Set(ByVal Value As ESelectionMode)
                m_SelectionMode = Value
            End Set
        End Property



        ''' <summary>
        ''' SetHeight runs first so m_ItemHeight and the extender size come from the initial font.
        ''' UserPaint with double buffering lets OnPaint draw every row itself without flicker.
        ''' m_iDataTop is taken after SetAllMargins(0) so it reflects the zero top margin.
        ''' </summary>
        Public Sub New()
            SetHeight()
            SetAllMargins(0)
            Me.SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or _
                ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
            Me.MinimumSize = New Size(10, 10)
            MyBase.Controls.Add(Me.c_VScroll)
            Me.c_VScroll.Visible = False
            Me.BackColor = Color.White
            SetMouseActionRecordingState(False)

            Me.m_iDataTop = p_TopEdge
            Me.SetStyle(ControlStyles.Selectable, True)
            Me.p_ToolTip.ShowAlways = True
        End Sub

        ''' <summary>
        ''' Total pixel height of all rows; for example, 12 items at 20 px give 240.
        ''' </summary>
        Private ReadOnly Property p_iDataHeight() As Integer
            Get
                Return CInt(m_zItems.Count * m_ItemHeight)
            End Get
        End Property

        ''' <summary>
        ''' Does nothing while p_VGap is zero or negative. Otherwise the bar appears when rows are
        ''' taller than the visible gap. For example, a gap of 100 with 240 px of data gives Maximum
        ''' 240 and LargeChange 100, and Value is clamped to at most 140. At that value the last
        ''' row's bottom (TopEdge - 140 + 240) lines up with the bottom of the gap.
        ''' </summary>
        Private Sub ReassesScrollbarSettings()
            If p_VGap > 0 Then
                If p_VGap < p_iDataHeight Then
                    Me.c_VScroll.Visible = True
                    Me.c_VScroll.Minimum = 0
                    Me.c_VScroll.Maximum = p_iDataHeight
                    Me.c_VScroll.LargeChange = p_VGap
                    Me.c_VScroll.SmallChange = Me.m_ItemHeight

                    ' Needed after the list shrinks or the control grows, so that a blank band
                    ' does not remain below the last row.
                    If Me.c_VScroll.Value > Me.c_VScroll.Maximum - Me.c_VScroll.LargeChange Then
                        Me.c_VScroll.Value = Me.c_VScroll.Maximum - Me.c_VScroll.LargeChange
                    End If
                Else
                    ' Resetting Value to 0 raises ValueChanged, which moves m_iDataTop back to
                    ' p_TopEdge before the bar is hidden.
                    Me.c_VScroll.Value = 0
                    Me.c_VScroll.Visible = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' The scroll bar is pinned 17 px wide against the right edge and spans p_VGap. Then the
        ''' scroll range is recomputed, and Reformat repositions the extender for the new size.
        ''' </summary>
        Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
            MyBase.OnSizeChanged(e)
            Me.c_VScroll.Width = 17
            Me.c_VScroll.Left = p_RightEdge - Me.c_VScroll.Width
            Me.c_VScroll.Top = 0
            Me.c_VScroll.Height = p_VGap

            ReassesScrollbarSettings()
            Reformat()
        End Sub

        ''' <summary>
        ''' Every row has the same height, so the index is not consulted.
        ''' </summary>
        Private Function GetItemHeight(ByVal index As Integer) As Integer
            Return m_ItemHeight
        End Function

        ''' <summary>
        ''' Height needed to show every row without scrolling: the vertical overhead plus one
        ''' m_ItemHeight per item. For example, 5 items at 20 px add 100.
        ''' </summary>
        Friend ReadOnly Property p_iPreferredHeight() As Integer
            Get
                Dim RetVal As Integer = p_VOverhead
                If Me.items.Count > 0 Then
                    RetVal += CInt(m_ItemHeight * Me.items.Count)
                End If
                Return RetVal
            End Get
        End Property

        Friend Function TopRelativeTo(ByVal c As Control) As Integer
            Return GetTopOfControlRelativeToDistantRelative(Me, c)
        End Function

        ''' <summary>
        ''' Assigning Nothing resolves through GetItemIndex to -1, which raises the change events if
        ''' a row was selected. The multi-selection set is then emptied without an Invalidate.
        ''' </summary>
        Friend Sub ClearSelected()
            Me.SelectedItem = Nothing
            m_zSelectedItems.Clear()
        End Sub

        Friend Property SelectedValue() As Object
            Get
                Return SelectedItem
            End Get
            Set(ByVal Value As Object)
                SelectedItem = Value
            End Set
        End Property

        ''' <summary>
        ''' Clears the selection without raising the selection events; the repaint still happens.
        ''' </summary>
        Friend Sub ClearSelectedQuietly()
            m_bSelectionBeingChangedQuietly = True
            ClearSelected()
            m_bSelectionBeingChangedQuietly = False
        End Sub

        Friend Property p_bGrid() As Boolean
            Get
                Return m_bGrid
            End Get
            Set(ByVal Value As Boolean)
                m_bGrid = Value
                Refresh()
            End Set
        End Property

        Friend Property p_InactiveSelectionColorMode() As EInactiveSelectionColorMode
            Get
                Return m_InactiveSelectionColorMode
            End Get
            Set(ByVal Value As EInactiveSelectionColorMode)
                m_InactiveSelectionColorMode = Value
                Refresh()
            End Set
        End Property

        ''' <summary>
        ''' Selects the first item whose ToString equals the text exactly (case-sensitive). When
        ''' nothing matches, the selection is left unchanged.
        ''' </summary>
        Friend Sub SetSelectedDisplayItem(ByVal sDisplayItem As String)
            Dim iItem As Integer = 0
            For Each Item As Object In Me.items
                If Item.ToString = sDisplayItem Then
                    SelectedIndex = iItem
                    Exit Sub
                End If
                iItem += 1
            Next

        End Sub

        ''' <summary>
        ''' Builds a square of side Font.Height that sits 2 px inside the row's right edge and is
        ''' vertically centred. For example, bounds with Right 200, Top 40 and Height 20 and a 13 px
        ''' font give X 185 and Y 40 + CInt(3.5) = 44.
        ''' </summary>
        Private Sub MakeOpenBtnRectanlge(ByVal bounds As Rectangle, ByRef rectBtnOpeon As Rectangle)
            Dim BtnSide As Integer = Font.Height
            rectBtnOpeon.X = CInt(bounds.Right - (BtnSide + 2))
            rectBtnOpeon.Y = bounds.Top + CInt((bounds.Height - BtnSide) / 2)
            rectBtnOpeon.Width = BtnSide
            rectBtnOpeon.Height = BtnSide
        End Sub

        Private m_imagelist As ImageList
        Friend Property p_imagelist() As ImageList
            Get
                Return m_imagelist
            End Get
            Set(ByVal Value As ImageList)
                m_imagelist = Value
            End Set
        End Property

        ''' <summary>
        ''' Clips to the border rectangle so scrolled rows cannot paint over the frame. Then it
        ''' walks the rows from m_iDataTop, moving one m_ItemHeight down each step and reusing a
        ''' single CDrawArgs. The previous clip is restored afterwards.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim clipOld As Region = e.Graphics.Clip
            e.Graphics.SetClip(Me.p_rectBorder)
            Dim DrawArgs As New CDrawArgs
            DrawArgs.graphics = e.Graphics

            DrawArgs.bounds.X = Me.p_LeftEdge
            DrawArgs.bounds.Y = m_iDataTop
            DrawArgs.bounds.Width = p_HGap
            DrawArgs.bounds.Height = m_ItemHeight

            With DrawArgs
                For .index = 0 To Me.m_zItems.Count - 1
                    ' Rows whose top lies 30 px or more above the client area, or below its
                    ' bottom, are skipped. Their y position still advances.
                    If DrawArgs.bounds.Top > -30 And DrawArgs.bounds.Y <= Me.Height Then
                        DrawItem(DrawArgs)
                    End If
                    DrawArgs.bounds.Y += m_ItemHeight
                Next
            End With

            e.Graphics.Clip = clipOld
        End Sub

        ''' <summary>
        ''' Stores the caller's colour so that re-enabling can restore it. Changes made through
        ''' SetBackColorQuietly are not stored, which keeps the disabled grey from being saved.
        ''' </summary>
        Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
            MyBase.OnBackColorChanged(e)
            If Not m_bBackColorChangedSilintly Then
                m_colorBackColor = Me.BackColor
            End If
        End Sub


        Private m_bBackColorChangedSilintly As Boolean
        Private k_colorDissapbledBack As Color = Color.FromKnownColor(KnownColor.Control)
        Private k_colorDissapbledFore As Color = Color.Gray
        Private m_colorBackColor As Color = Color.Empty
        ''' <summary>
        ''' The flag is raised only around the assignment, so only this call bypasses
        ''' OnBackColorChanged's bookkeeping.
        ''' </summary>
        Private Sub SetBackColorQuietly(ByVal c As Color)
            m_bBackColorChangedSilintly = True
            Me.BackColor = c
            m_bBackColorChangedSilintly = False
        End Sub

        ''' <summary>
        ''' Disabling swaps in the control-grey background, grey text and a light grey border.
        ''' Enabling restores the saved background but always sets black text and a black border.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
            MyBase.OnEnabledChanged(e)
            If Me.Enabled Then
                SetBackColorQuietly(m_colorBackColor)
                Me.ForeColor = Color.Black
                Me.p_colorBorder = Color.Black
            Else
                SetBackColorQuietly(k_colorDissapbledBack)
                Me.ForeColor = k_colorDissapbledFore
                Me.p_colorBorder = Color.LightGray
            End If
        End Sub

        ''' <summary>
        ''' Scratch rectangles that DrawItem rewrites for each row; they hold the icon and
        ''' popup-indicator positions of the row being drawn.
        ''' </summary>
        Private m_rectImage As RectangleF
        Private m_rectListOpen As Rectangle

        ''' <summary>
        ''' The Static brushes, pens and format are created once per instance and reused for every
        ''' row, with their colours reassigned on each call. The row state is chosen by precedence:
        ''' disabled control first, then open drop-down parent, then IEnable-disabled item, then
        ''' selected, then normal.
        ''' </summary>
        Protected Sub DrawItem(ByVal e As CDrawArgs)
            If e.index >= 0 Then
                Static brush As New SolidBrush(Color.Black)
                Static brustText As New SolidBrush(Color.Black)
                Static format As New StringFormat(StringFormatFlags.NoWrap)
                Static rectF As RectangleF
                Static goodPen As New Pen(Color.Black)
                Static badPen As New Pen(Color.Black)
                Static grayPen As New Pen(Color.LightGray)
                goodPen.Color = m_colorGrid
                Dim item As Object = Me.items(e.index)
                Dim ItemState As EItemState = EItemState.Normal

                If Not Me.Enabled Then
                    ItemState = EItemState.Dissabled
                ElseIf e.index = m_indexDropDownParent Then
                    ItemState = EItemState.Highlighted
                Else

                    Dim bItemIsDissabled As Boolean = False
                    If IsInterface(item, GetType(IEnable)) Then bItemIsDissabled = Not CType(item, IEnable).IsEnabled()
                    If bItemIsDissabled Then
                        ItemState = EItemState.DissabledMenuItem
                    Else
                        Dim bItemIsSelected As Boolean = False
                        If Me.SelectionMode = ESelectionMode.Single Then
                            ' In single mode a row counts as selected only when it is the
                            ' SelectedIndex and either the control is active or the inactive mode
                            ' is not None.
                            If Me.SelectedIndex = e.index And (Me.m_bActive Or Not Me.m_InactiveSelectionColorMode = EInactiveSelectionColorMode.None) Then bItemIsSelected = True
                        ElseIf Me.SelectionMode = ESelectionMode.Multiple Then
                            ' Multiple mode ignores SelectedIndex and tests membership in
                            ' m_zSelectedItems.
                            If m_zSelectedItems.Contains(item) Then bItemIsSelected = True
                        End If
                        If bItemIsSelected Then
                            If Me.m_InactiveSelectionColorMode = EInactiveSelectionColorMode.Grey And Not Me.m_bActive Then
                                ItemState = EItemState.GreyLighted
                            Else
                                ItemState = EItemState.Highlighted
                            End If
                        End If
                    End If
                End If
                Select Case ItemState
                    Case EItemState.DissabledMenuItem
                        brush.Color = Me.BackColor
                        brustText.Color = Color.LightGray
                    Case EItemState.GreyLighted
                        brush.Color = Color.LightGray
                        brustText.Color = Me.ForeColor
                    Case EItemState.Highlighted
                        ' Highlight background is the system ActiveCaption colour lightened by
                        ' 0.3, with ActiveCaptionText for the text.
                        brush.Color = Lighten(Color.FromKnownColor(KnownColor.ActiveCaption), 0.3)
                        brustText.Color = Color.FromKnownColor(KnownColor.ActiveCaptionText)
                    Case EItemState.Normal
                        Dim c As Color
                        c = Me.BackColor

                        Dim interfaceColored As IColored = Nothing
                        ' Items that expose IColored supply their own background, but only in the
                        ' Normal state; selection and disabled states override it.
                        If Not item.GetType().GetInterface(GetType(IColored).Name) Is Nothing Then
                            interfaceColored = CType(item, IColored)
                        End If
                        If Not interfaceColored Is Nothing Then
                            c = interfaceColored.p_color
                        End If
                        brush.Color = c

                        brustText.Color = Color.Black
                    Case EItemState.Dissabled
                        brush.Color = k_colorDissapbledBack
                        brustText.Color = k_colorDissapbledFore
                End Select

                ' The background spans the full control width from x 0, so the row colour also
                ' covers the margins either side of the text area.
                rectF.X = 0
                rectF.Width = Me.Width
                rectF.Y = e.bounds.Y
                rectF.Height = e.bounds.Height
                e.graphics.FillRectangle(brush, rectF)

                rectF.X = e.bounds.Left
                rectF.Width = e.bounds.Width
                ' Centres the text line in the row. For example, row Y 40 and height 20 with a 13
                ' px font give 40 + CInt(3.5) = 44.
                rectF.Y = e.bounds.Y + CInt((e.bounds.Height - Font.Height) / 2)
                rectF.Height = Font.Height
                ' With an image list, the left of the row is reserved for the icon plus a 4 px
                ' gap. A 16 px icon therefore shifts and narrows the text rectangle by 20.
                If Not m_imagelist Is Nothing Then
                    Dim w As Integer = m_imagelist.ImageSize.Width
                    Dim h As Integer = m_imagelist.ImageSize.Height
                    Dim gap As Integer = 4
                    Dim totalImgSpaceWidth As Integer = w + gap
                    m_rectImage.X = rectF.X
                    m_rectImage.Y = e.bounds.Y + CInt((e.bounds.Height - h) / 2)
                    m_rectImage.Width = w
                    m_rectImage.Height = h
                    rectF.X = rectF.X + totalImgSpaceWidth
                    rectF.Width = rectF.Width - totalImgSpaceWidth
                End If

                Dim popupItem As IPopupItem = Nothing
                If Not item.GetType().GetInterface(GetType(IPopupItem).Name, True) Is Nothing Then
                    popupItem = CType(item, IPopupItem)
                End If

                ' Popup rows get an indicator at the right. SubOnly draws a filled right-pointing
                ' triangle in the text colour; any other style draws a short grey horizontal line.
                If Not popupItem Is Nothing Then
                    MakeOpenBtnRectanlge(e.bounds, m_rectListOpen)
                    Dim margin As Integer = 2
                    If popupItem.p_PopupStyle = EPopupStyle.SubOnly Then
                        Dim poly(2) As Point
                        poly(0).X = m_rectListOpen.Left
                        poly(0).Y = m_rectListOpen.Top + margin
                        poly(1).X = m_rectListOpen.Right - margin
                        poly(1).Y = CInt((m_rectListOpen.Top + m_rectListOpen.Bottom) / 2)
                        poly(2).X = m_rectListOpen.Left
                        poly(2).Y = m_rectListOpen.Bottom - margin
                        e.graphics.FillPolygon(brustText, poly)
                    Else
                        margin = 3
                        Dim lienPoly(1) As Point
                        lienPoly(0).X = m_rectListOpen.Left + margin
                        lienPoly(0).Y = CInt((m_rectListOpen.Top + m_rectListOpen.Bottom) / 2)
                        lienPoly(1).X = m_rectListOpen.Right - margin
                        lienPoly(1).Y = CInt((m_rectListOpen.Top + m_rectListOpen.Bottom) / 2)
                        e.graphics.DrawLine(Pens.Gray, lienPoly(0), lienPoly(1))
                    End If
                End If

                ' An icon is drawn only when an image list is set and the item implements
                ' IItemIcon with a non-negative image index.
                If Not m_imagelist Is Nothing Then

                    Dim iconI As IItemIcon = Nothing
                    If Not item.GetType().GetInterface(GetType(IItemIcon).Name, True) Is Nothing Then
                        iconI = CType(item, IItemIcon)
                        If iconI.p_imgindIcon >= 0 Then
                            e.graphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                            e.graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                            m_imagelist.Draw(e.graphics, CInt(Me.m_rectImage.Left), CInt(Me.m_rectImage.Top), iconI.p_imgindIcon)
                        End If
                    End If
                End If
                e.graphics.DrawString(item.ToString, Me.Font, brustText, rectF)


                If m_bGrid Then
                    ' The grid line is drawn on the row's last pixel line, so it separates this
                    ' row from the next.
                    e.graphics.DrawLine(goodPen, e.bounds.X, e.bounds.Bottom - 1, e.bounds.X + e.bounds.Width, e.bounds.Bottom - 1)
                End If

                ' Soft rollover outlines the hovered row, inset by 1 px. For example, bounds
                ' (0,40,200,20) give the rectangle (1,41,198,17).
                If m_RollOver = ERollOver.Soft And Me.m_indexMouseOver = e.index Then
                    Dim rect2 As New Rectangle
                    rect2.X = e.bounds.X + 1
                    rect2.Y = e.bounds.Y + 1
                    rect2.Width = e.bounds.Width - 2
                    rect2.Height = e.bounds.Height - 3
                    e.graphics.DrawRectangle(grayPen, rect2)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Row height is recomputed before the base call, so FontChanged handlers already see the
        ''' new m_ItemHeight.
        ''' </summary>
        Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
            SetHeight()
            MyBase.OnFontChanged(e)
        End Sub

        Private Sub SetHeight()
            m_ItemHeight = CInt(Font.Height * m_HeightMultiplier)
            ' The extender is always two rows wide and one row tall.
            m_extender.Size = New Size(m_ItemHeight * 2, m_ItemHeight)
        End Sub

        Friend Property p_GridColor() As Color
            Get
                Return m_colorGrid
            End Get
            Set(ByVal Value As Color)
                m_colorGrid = Value
                Refresh()
            End Set
        End Property

        ''' <summary>
        ''' Setting the multiplier recomputes the row height and repaints immediately.
        ''' </summary>
        Friend Property p_HeightMultiplier() As Double
            Get
                Return m_HeightMultiplier
            End Get
            Set(ByVal Value As Double)
                m_HeightMultiplier = Value
                SetHeight()
                Refresh()
            End Set
        End Property

        ''' <summary>
        ''' Entering and leaving toggle m_bActive, which changes how DrawItem paints the selection
        ''' in the inactive colour modes.
        ''' </summary>
        Protected Overrides Sub OnEnter(ByVal e As EventArgs)
            m_bActive = True
            Refresh()
            MyBase.OnEnter(e)
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As EventArgs)
            m_bActive = False
            Refresh()
            MyBase.OnLeave(e)
        End Sub

        ''' <summary>
        ''' Linear scan over the row rectangles; returns -1 for points outside every row, such as
        ''' below the last row or inside the margins.
        ''' </summary>
        Private Function GetItemAt(ByVal x As Integer, ByVal y As Integer) As Integer
            Dim i As Integer = 0
            Dim rectItem As Rectangle
            For i = 0 To Me.items.Count - 1
                rectItem = GetItemRectangle(i)
                If rectItem.Contains(x, y) Then
                    Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Reads items(index) directly, so the index must be within the list.
        ''' </summary>
        Public ReadOnly Property p_iPopupItem(ByVal index As Integer) As IPopupItem
            Get
                Dim Item As Object = items(index)
                If Not Item.GetType().GetInterface(GetType(IPopupItem).Name) Is Nothing Then
                    Return CType(Item, IPopupItem)
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The hovered row is updated first. In Hard rollover mode it also becomes the selection.
        ''' An Extender-style popup row opens the extender unless that same row's drop-down is
        ''' already open; every other case closes the extender. Tooltips and the repaint are handled
        ''' only when the hovered row actually changed.
        ''' </summary>
        Private Sub ProccessMouseAt(ByVal x As Integer, ByVal y As Integer)
            Dim indexMouseOverOld As Integer = m_indexMouseOver

            Dim indexAt As Integer = GetItemAt(x, y)
            Me.m_indexMouseOver = indexAt

            If indexAt >= 0 Then
                Dim rect As Rectangle = Me.GetItemRectangle(indexAt)

                If m_RollOver = ERollOver.Hard Then Me.SelectedIndex = indexAt

                If Not Me.p_iPopupItem(indexAt) Is Nothing Then
                    If ((m_DropDown Is Nothing Or Not m_indexDropDown = indexAt) And Me.p_iPopupItem(indexAt).p_PopupStyle = EPopupStyle.Extender) Then
                        OpenExtender(p_iPopupItem(indexAt), indexAt)
                    Else
                        CloseExtender()
                    End If
                Else
                    CloseExtender()
                End If

            Else
                CloseExtender()
            End If

            If Not indexMouseOverOld = m_indexMouseOver Then
                If m_indexMouseOver >= 0 Then
                    Dim rect As Rectangle = Me.GetItemRectangle(Me.m_indexMouseOver)

                    Dim itemUnderMOuse As Object = Me.items(Me.m_indexMouseOver)
                    If Not itemUnderMOuse.GetType().GetInterface(GetType(IToolTipProvider).Name) Is Nothing Then
                        Dim TTP As IToolTipProvider = CType(itemUnderMOuse, IToolTipProvider)
                        If Not TTP.p_ToolTop Is Nothing Then
                            ' The tooltip is placed 10 px right of the control and 10 px below the
                            ' hovered row's bottom. For example, a data top of 2, row height 20
                            ' and row 3 give y = 2 + 80 + 10 = 92.
                            Dim pTooTip As New Point(Me.Width + 10, m_iDataTop + m_ItemHeight * (m_indexMouseOver + 1) + 10)
                            pTooTip = Me.PointToScreen(pTooTip)
                            ShowToolTipWindow(TTP.p_ToolTop, pTooTip)
                        End If
                    Else
                        Me.p_ToolTip.RemoveAll()
                        ClearTootTipWindow()
                    End If
                Else
                    Me.p_ToolTip.RemoveAll()
                    ClearTootTipWindow()
                End If
            End If

            If Not indexMouseOverOld = m_indexMouseOver Then
                indexMouseOverOld = m_indexMouseOver
                Refresh()
            End If
        End Sub

        ''' <summary>
        ''' Any earlier tooltip window is hidden first. m_bExtending is set only for the duration of
        ''' the Show call.
        ''' </summary>
        Private Sub ShowToolTipWindow(ByVal tt As CToolTipDesc, ByVal pScreen As Point)
            ClearTootTipWindow()
            m_bExtending = True
            m_TootTipWindow.Show(tt.m_sTitle, tt.m_sToolTip, pScreen)
            m_bExtending = False
            m_bTootTipWindowDeplyed = True
        End Sub

        Private Sub ClearTootTipWindow()
            If m_bTootTipWindowDeplyed Then
                m_TootTipWindow.Hide()
                m_bTootTipWindowDeplyed = False

            End If
        End Sub


        ''' <summary>
        ''' Invalidates on every move unless rollover is None, so the outline follows the mouse.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            ProccessMouseAt(e.X, e.Y)
            If Not Me.m_RollOver = ERollOver.None Then Me.Invalidate()
            MyBase.OnMouseMove(e)
        End Sub

        ''' <summary>
        ''' Hard rollover clears the selection when the mouse leaves. Every mode clears the hovered
        ''' row and hides the tooltips.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            If Me.m_RollOver = ERollOver.Hard Then
                Me.SelectedIndex = -1
                Refresh()
            End If
            m_indexMouseOver = -1
            p_ToolTip.RemoveAll()
            ClearTootTipWindow()
            Me.Invalidate()
            MyBase.OnMouseLeave(e)
        End Sub


        ''' <summary>
        ''' Toggles the item in the multi-selection set and remembers it as the last one clicked.
        ''' </summary>
        Public Sub DoMultiSelectionItemClicked(ByVal item As Object)
            m_itemLastClicked = item
            If IsMultiSelected(item) Then
                RemoveMultiSelection(item)
            Else
                AddMultiSelection(item)
            End If

        End Sub


        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            ' Base handlers may dispose the control, so nothing further runs in that case.
            If Me.m_bDisposed Then Exit Sub
            Dim bContinue As Boolean = True
            If Me.m_bTakesFocus Then
                ' The Focus act is recorded before focusing, so a replay restores focus in the
                ' same order.
                g_MacroManager.AddActorAct(p_sWinName, "Focus", True, New CActArg_Text(Me.Text))
                If Not FocusOn(Me) Then
                    bContinue = False
                End If
            End If
            If bContinue Then
                ' A press outside every row sets SelectedIndex to -1. In Multiple mode a press on
                ' a row also toggles that item's membership.
                Dim index As Integer = GetItemAt(e.X, e.Y)
                Me.SelectedIndex = index
                If Me.SelectionMode = ESelectionMode.Multiple AndAlso Not index < 0 Then
                    DoMultiSelectionItemClicked(Me.p_item(index))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Looks up the item at SelectedIndex. It returns Nothing when there is no selection or the
        ''' item lacks IPopupItem.
        ''' </summary>
        Public ReadOnly Property p_itemPopup(ByVal index As Integer) As IPopupItem
            Get
                Dim item As Object = Me.p_item(SelectedIndex)
                If Not item Is Nothing Then
                    If Not item.GetType().GetInterface(GetType(IPopupItem).Name, True) Is Nothing Then
                        Return CType(item, IPopupItem)
                    End If
                End If
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property p_indexDroppedDown() As Integer
            Get
                If Not m_DropDown Is Nothing Then
                    Return m_indexDropDown
                End If
                Return -1
            End Get
        End Property

        ''' <summary>
        ''' Any open drop-down is closed first. A selected popup item that is not Extender-style
        ''' opens its drop-down. Otherwise the click is recorded and reported, but only when no
        ''' drop-down was closed by this click, so a click that dismisses a menu raises nothing.
        ''' </summary>
        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            If Me.SelectedIndex = -1 Then
                Return
            End If
            Dim itemSelected As Object = Me.p_item(Me.SelectedIndex)
            If itemSelected Is Nothing Then Return

            Dim bDroppdown As Boolean = False
            If Not m_DropDown Is Nothing Then
                CloseDropDown()
                bDroppdown = True
            End If

            Dim ipopup As IPopupItem = p_itemPopup(Me.SelectedIndex)
            If Not ipopup Is Nothing Then
                ' Extender-style items open only through the extender button, so here they are
                ' treated as plain items.
                If ipopup.p_PopupStyle = EPopupStyle.Extender Then ipopup = Nothing
            End If
            If Not ipopup Is Nothing Then
                DropDownAt(Me.SelectedIndex)
            Else
                If Not bDroppdown Then
                    Dim sIndex As String = ""
                    If Not Me.SelectedIndex = -1 Then sIndex = Me.p_item(Me.SelectedIndex).ToString
                    ' Records the row index and item text. DoAct replays by text when the text
                    ' part is non-empty, and by index otherwise.
                    g_MacroManager.AddActorAct(Me.p_sWinName, "LstItmClicked", True, New CActArg_Text(Me.SelectedIndex.ToString, sIndex))
                    MyBase.OnClick(e)
                    If Not Me.SelectedItem Is Nothing Then
                        OnItemClicked(New CEventArgs_SelectedItem(Me.SelectedItem))
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Records the open act, then toggles. If a drop-down is already open it is closed, and a
        ''' new one opens only when the index differs. The new WDropDown copies the popup's items
        ''' and this list's image list, grid, height multiplier, left margin and propagation
        ''' direction. Its name gets ".DropDown" appended so recorded acts can address it.
        ''' </summary>
        Private Sub DropDownAt(ByVal index As Integer)
            m_bIsOpeningDropDown = True
            g_MacroManager.AddActorAct(Me.p_sWinName, "LstItmOpened", New CActArg_Text(Me.items(index).ToString))


            Dim bOpenList As Boolean = True
            If Me.p_IsDroppedDown Then
                bOpenList = Not index = m_indexDropDown
                CloseDropDown()
            End If

            If bOpenList Then
                Dim ipopup As IPopupItem = Nothing
                If index >= 0 Then ipopup = Me.p_iPopupItem(index)
                If Not ipopup Is Nothing Then
                    m_indexDropDownParent = index
                    Dim rectParent As Rectangle = Me.GetItemRectangle(index)

                    m_indexDropDown = index

                    Dim listPopUp As Microsoft.VisualBasic.Collection = ipopup.p_zItems
                    TearDown_ControlTree(m_DropDown)
                    m_DropDown = New WDropDown(Me)
                    Me.m_DropDown.BackColor = Color.White
                    m_DropDown.SetWinName(p_sWinName & ".DropDown")
                    m_DropDown.p_PropagationDirection = p_PropagationDirection
                    Dim item As Object
                    For Each item In listPopUp
                        m_DropDown.Items.Add(item)
                    Next
                    m_DropDown.p_imagelist = p_imagelist
                    m_DropDown.p_GridColor = Me.p_GridColor
                    m_DropDown.p_bGrid = Me.p_bGrid
                    m_DropDown.p_HeightMultiplier = Me.p_HeightMultiplier

                    m_DropDown.p_LeftMargin = Me.p_iLeftMargin
                    ' The drop-down's screen position is 1 px right of the control's right side
                    ' and 1 px above the parent row's top, and it is given this control's width.
                    Dim p As Point = Me.PointToScreen(New Point(Me.Right + 1, rectParent.Top - 1))
                    m_DropDown.ShowSelf(p, Me.Width)
                    Refresh()
                End If
            End If
            m_bIsOpeningDropDown = False
        End Sub

        Public ReadOnly Property p_IsDroppedDown() As Boolean
            Get
                Return Not m_DropDown Is Nothing
            End Get
        End Property

        Protected Overridable Sub OnItemClicked(ByVal e As CEventArgs_SelectedItem)
            RaiseEvent Event_ItemClicked(Me, e)
        End Sub

        Private Sub m_DropDown_Event_F8(ByVal sender As Object, ByVal e As EventArgs) Handles m_DropDown.Event_F8
            OnF8()
        End Sub

        Private Sub m_DropDown_Event_ItemClicked(ByVal sender As Object, ByVal e As CEventArgs_SelectedItem) Handles m_DropDown.Event_ItemClicked
            ' The parent row is inserted before the first entry of the event's list. As the event
            ' bubbles up through nested lists, the list therefore accumulates the path from the
            ' outermost item down to the clicked leaf. Parent rows that implement IActionItem are
            ' notified before the event is re-raised.
            Dim optionClicked As Object = Me.items(m_indexDropDownParent)
            If Not optionClicked Is Nothing Then e.m_zList.Add(optionClicked, , 1)
            If Not optionClicked.GetType().GetInterface(GetType(IActionItem).Name, True) Is Nothing Then
                Dim actionI As IActionItem = CType(optionClicked, IActionItem)
                actionI.Clicked()
            End If
            OnItemClicked(e)
        End Sub

        ''' <summary>
        ''' When the mouse moves into the child menu, the extender is hidden and the entry is
        ''' reported upward.
        ''' </summary>
        Private Sub m_DropDown_Event_MouseEnteredChild(ByVal sender As Object, ByVal e As EventArgs) Handles m_DropDown.Event_MouseEnteredChild
            OnMouseEnteredChild()
            CloseExtender()
        End Sub

        ''' <summary>
        ''' A drop-down hidden by other means is closed here and the parent drop-down is notified.
        ''' Closes from CloseDropDown never reach this handler, because the field is cleared first.
        ''' </summary>
        Private Sub m_DropDown_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_DropDown.VisibleChanged
            If Not m_DropDown.Visible Then
                CloseDropDown()
                Dim bContinue As Boolean = True
                If Not m_dropdownParent Is Nothing Then
                    m_dropdownParent.Event_ChildDropDownHidden()
                End If
            End If
        End Sub

        ''' <summary>
        ''' True when this list has a selection, or any drop-down further up the chain has one.
        ''' </summary>
        Friend Function p_IsSelectionActive() As Boolean
            If Not SelectedIndex = -1 Then
                Return True
            End If
            Return Not m_dropdownParent Is Nothing AndAlso m_dropdownParent.p_IsSelectionActive()
        End Function

        ''' <summary>
        ''' Opens the drop-down for the row the extender was set up for, then removes the extender.
        ''' </summary>
        Private Sub m_extender_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_extender.Click
            DropDownAt(m_extender.m_index)
            CloseExtender()
        End Sub

        ''' <summary>
        ''' Walks the rows in screen coordinates from the data top and places the extender against
        ''' the control's right side at the row of its popup item. If that row's screen y is not
        ''' positive, the extender is hidden instead. Me.Select runs after the extender is shown so
        ''' focus stays on the list.
        ''' </summary>
        Friend Overrides Sub Reformat()
            MyBase.Reformat()
            If Me.m_bExtenderDeployed Then
                Dim pBase As Point = Me.PointToScreen(New Point(Me.Width + 0, m_iDataTop))
                Dim zChild As Object
                For Each zChild In items
                    If m_extender.m_popupuParent Is zChild Then
                        If pBase.Y > 0 Then
                            m_extender.Location = pBase
                            m_extender.Size = New Size(m_ItemHeight * 2, m_ItemHeight)
                            m_bExtending = True
                            m_extender.Visible = True
                            Me.Select()
                            m_bExtending = False
                        Else
                            m_extender.Visible = False
                        End If
                    End If
                    pBase.Y += m_ItemHeight
                Next
            End If
        End Sub

        ''' <summary>
        ''' A different popup replaces the current extender. Setup and Reformat then position it, so
        ''' calling this again for the same popup does nothing.
        ''' </summary>
        Private Sub OpenExtender(ByVal popup As IPopupItem, ByVal index As Integer)
            If ((Me.m_bExtenderDeployed AndAlso Not m_extender.m_popupuParent Is popup)) Then
                CloseExtender()
            End If
            If Not m_bExtenderDeployed Then
                m_extender.Setup(popup, index)
                m_bExtenderDeployed = True
                Reformat()
            End If
        End Sub

        Private Sub CloseExtender()
            If m_bExtenderDeployed Then
                m_extender.Hide()
                m_bExtenderDeployed = False
            End If
        End Sub

        ''' <summary>
        ''' Removes both the extender and any open drop-down when the owner closes.
        ''' </summary>
        Friend Sub Event_Closing()
            CloseExtender()
            CloseDropDown()
        End Sub

        Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
            MyBase.OnVisibleChanged(e)
            ' Hiding the list also hides its extender, which otherwise stays deployed.
            If Not Me.Visible Then CloseExtender()
        End Sub

        'If the control is activated (Click) with the mouse close all menus
        Friend Sub EnsureSubListsClosed()
            ' Nested lists inside the drop-down are closed first, so the whole chain is torn down
            ' from the deepest level up.
            If Not m_DropDown Is Nothing Then
                m_DropDown.EnsureSubListsClosed()
                CloseDropDown()
            End If
        End Sub

        Protected Sub OnF8()
            RaiseEvent Event_F8(Me, New EventArgs())
        End Sub

        ''' <summary>
        ''' Exact, case-sensitive match on ToString; returns the first matching index or -1.
        ''' </summary>
        Friend Function FindString(ByVal sSearch As String) As Integer
            Dim i As Integer = 0
            For Each item As Object In Me.items
                If item.ToString = sSearch Then
                    Return i
                End If
                i += 1
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Builds a state tree labelled "CListBox" with one sub-state per item text, in list order.
        ''' </summary>
        Friend Overridable Function MakeCheckState() As CCheckState
            Dim cs As New CCheckState("CListBox", Nothing)
            For Each item As Object In Me.items
                cs.AddSubState(item.ToString, 0)
            Next
            Return cs
        End Function

        Friend Sub AddSubCheckStateFromDirectListOnly(ByVal cs As CCheckState)
            For Each item As Object In Me.items
                cs.AddSubState(item.ToString, 0)
            Next
        End Sub
        ''' <summary>
        ''' Adds this list's items, then a "DropDown" node holding the open drop-down's own
        ''' hierarchy. The recursion follows the chain of open menus until one has no drop-down.
        ''' </summary>
        Friend Sub AddSubCheckStateFromAllDroppedDownMenus(ByVal cs As CCheckState)
            Dim csItsHeirarchy As CCheckState


            AddSubCheckStateFromDirectListOnly(cs)
            If Not m_DropDown Is Nothing Then
                csItsHeirarchy = cs.AddSubState("DropDown", 0)
                m_DropDown.AddSubCheckStateFromAllDroppedDownMenus(csItsHeirarchy)
            End If
        End Sub

        Friend Property TakesFocus() As Boolean
            Get
                Return m_bTakesFocus
            End Get
            Set(ByVal Value As Boolean)
                m_bTakesFocus = Value
            End Set
        End Property


        ''' <summary>
        ''' Matches by reference identity, so two equal strings that are distinct objects are
        ''' different items; the first occurrence wins.
        ''' </summary>
        Friend Function GetItemIndex(ByVal item As Object) As Integer
            Dim i As Integer
            For Each i2 As Object In m_zItems
                If i2 Is item Then Return i
                i += 1
            Next
            Return -1
        End Function

        ''' <summary>
        ''' An out-of-range index is written straight to -1 without raising SelectedIndexChanged.
        ''' For example, a list shrinking from 5 items to 3 while index 4 is selected gives -1.
        ''' ReviewSelectedValue then reports any change of item. Stale multi-selections are gathered
        ''' first and removed afterwards, because the set cannot change while For Each walks it.
        ''' </summary>
        Friend Sub ValidateSelection()
            If m_iSelectedIndex < -1 Or m_iSelectedIndex >= m_zItems.Count Then
                m_iSelectedIndex = -1
            End If
            ReviewSelectedValue()
            Dim zNotValid As New Collection(Of Object)

            For Each item As Object In m_zSelectedItems
                If Not items.Contains(item) Then zNotValid.Add(item)
            Next

            For Each item As Object In zNotValid
                RemoveMultiSelection(item)
            Next
            If Not m_itemLastClicked Is Nothing Then
                If Not m_zItems.Contains(m_itemLastClicked) Then
                    m_itemLastClicked = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' The event respects the quiet flag, but the repaint always happens.
        ''' </summary>
        Protected Overridable Sub OnSelectedIndexChanged(ByVal e As EventArgs)
            If Not m_bSelectionBeingChangedQuietly Then RaiseEvent Event_SelectedIndexChanged(Me, e)
            Refresh()
        End Sub

        Protected Overridable Sub OnSelectedValueChanged(ByVal e As EventArgs)
            If Not m_bSelectionBeingChangedQuietly Then RaiseEvent Event_SelectedValueChanged(Me, e)
            Refresh()

        End Sub

        Public ReadOnly Property p_zSelectedItems() As Collection(Of Object)
            Get
                Return m_zSelectedItems
            End Get
        End Property

        Public Function IsMultiSelected(ByVal item As Object) As Boolean
            Return m_zSelectedItems.Contains(item)
        End Function

        Public Sub RemoveMultiSelection(ByVal item As Object)
            ' Removing an item that is not in the set leaves the set unchanged.
            If m_zSelectedItems.Contains(item) Then
                m_zSelectedItems.Remove(item)
            End If
        End Sub

        Public Sub AddMultiSelection(ByVal item As Object)
            ' Nothing and duplicates are rejected; only a real addition triggers a repaint.
            If Not item Is Nothing AndAlso Not m_zSelectedItems.Contains(item) Then
                m_zSelectedItems.Add(item)
                Me.Invalidate()
            End If
        End Sub


        ''' <summary>
        ''' Acts only when the stored index lies in -1..Count-1 and the new value differs. It then
        ''' raises SelectedIndexChanged, followed by SelectedValueChanged if the item reference
        ''' changed. A value outside the list is stored as given, and SelectedItem then reads
        ''' Nothing.
        ''' </summary>
        Friend Property SelectedIndex() As Integer
            Get
                Return m_iSelectedIndex
            End Get
            Set(ByVal Value As Integer)
                If m_iSelectedIndex > -2 And m_iSelectedIndex < Me.m_zItems.Count AndAlso Not m_iSelectedIndex = Value Then
                    m_iSelectedIndex = Value
                    OnSelectedIndexChanged(New EventArgs)
                    ReviewSelectedValue()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Compares by reference, so replacing an item with an equal but distinct object still
        ''' counts as a change.
        ''' </summary>
        Private Sub ReviewSelectedValue()
            If Not Me.SelectedItem Is m_OldSelectedItem Then
                m_OldSelectedItem = Me.SelectedItem
                OnSelectedValueChanged(New EventArgs)
            End If
        End Sub

        ''' <summary>
        ''' The setter resolves by identity; an item not in the list clears the selection to -1.
        ''' </summary>
        Friend Property SelectedItem() As Object
            Get
                If m_iSelectedIndex > -1 And m_iSelectedIndex < Me.m_zItems.Count Then
                    Return Me.m_zItems(m_iSelectedIndex)
                End If
                Return Nothing
            End Get
            Set(ByVal Value As Object)
                SelectedIndex = GetItemIndex(Value)
            End Set
        End Property

        ''' <summary>
        ''' Every row has the same height, so a row's top is m_iDataTop plus index times height. For
        ''' example, data top 2, height 20 and index 3 give y 62.
        ''' </summary>
        Friend Function GetItemRectangle(ByVal index As Integer) As Rectangle
            Return New Rectangle( _
               p_LeftEdge, _
                m_iDataTop + index * m_ItemHeight, _
                p_HGap, _
                m_ItemHeight)

        End Function

        Friend ReadOnly Property items() As Items
            Get
                Return m_zItems
            End Get
        End Property

        ''' <summary>
        ''' Case-insensitive match through ToLower on both sides; returns the first match or -1.
        ''' </summary>
        Friend Function GetItemIndexFromText(ByVal sText As String) As Integer
            Dim i As Integer = 0
            For Each item As Object In items
                If item.ToString.ToLower = sText.ToLower Then
                    Return i
                End If
                i += 1
            Next
            Return -1
        End Function

        Friend Function GetItemFromText(ByVal sText As String) As Object
            Dim index As Integer = GetItemIndexFromText(sText)
            If index >= 0 Then
                Return items(index)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Default property that returns Nothing rather than throwing for an index outside the
        ''' list.
        ''' </summary>
        Default Friend ReadOnly Property p_item(ByVal index As Integer) As Object
            Get
                If index >= 0 And index < items.Count Then
                    Return Me.items(index)
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Replays recorded acts and returns an empty string on success or an error message.
        ''' LstItmClicked matches by text when p_sText1 is set, re-joining p_sText2 with a comma;
        ''' for example, "Size" and "Large" match the item "Size,Large". Otherwise it parses
        ''' p_sText0 as an index. Single mode selects the row and raises Event_ItemClicked, while
        ''' Multiple mode toggles the item.
        ''' </summary>
        Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck() As Byte) As String
            Dim sError As String = ""
            Select Case idAct
                Case "LstItmClicked"
                    Dim argText As CActArg_Text = CType(arg, CActArg_Text)
                    Dim iLine As Integer = -1
                    If Not argText.p_sText1 = "" Then
                        Dim sLine As String = argText.p_sText1
                        If Not argText.p_sText2 = "" Then
                            sLine &= "," & argText.p_sText2
                        End If
                        iLine = GetItemIndexFromText(sLine)
                    Else
                        iLine = CInt(argText.p_sText0)
                    End If
                    If iLine >= 0 Then
                        Dim item As Object = Me.p_item(iLine)
                        If item Is Nothing Then
                            sError = "list item '" & iLine.ToString & "'(" & argText.p_sText1 & ") not found"
                        Else
                            If Me.m_SelectionMode = ESelectionMode.Single Then
                                Me.SelectedIndex = iLine
                                OnItemClicked(New CEventArgs_SelectedItem(item))
                            Else
                                DoMultiSelectionItemClicked(item)
                                Me.Invalidate()
                            End If
                        End If
                    Else
                        sError = "Line - " & argText.p_sText0 & " '" & argText.p_sText1 & "' not found."
                    End If
                Case "LstItmOpened"
                    Dim argText As CActArg_Text = CType(arg, CActArg_Text)
                    ' All three text parts are joined with commas before matching. DropDownAt then
                    ' records the act again and toggles the drop-down just as a live click would.
                    Dim sLine As String = argText.p_sText0
                    If Not argText.p_sText1 = "" Then
                        sLine &= "," & argText.p_sText1
                    End If
                    If Not argText.p_sText2 = "" Then
                        sLine &= "," & argText.p_sText2
                    End If

                    Dim titem As Integer = GetItemIndexFromText(sLine)
                    If titem < 0 Then
                        sError = "list item '" & sLine & "' not found"
                        Exit Select
                    End If
                    DropDownAt(titem)

                Case "Focus"
                    FocusOn(Me)
                Case Else
                    sError = "Command not recognized."
            End Select
            Return sError
        End Function

        Friend Property p_PropagationDirection() As EPropagationDirection
            Get
                Return m_PropagationDirection
            End Get
            Set(ByVal Value As EPropagationDirection)
                m_PropagationDirection = Value
            End Set

        End Property

        ''' <summary>
        ''' Widest item text, measured in a 1000 by 1000 layout box, plus the left margin, plus 20
        ''' when an image list is set, plus 5. For example, 80 px of text with a 4 px margin and
        ''' icons gives 109.
        ''' </summary>
        Friend ReadOnly Property p_iPreferredWidth() As Integer
            Get
                Dim g As Drawing.Graphics = Me.CreateGraphics()
                Dim iMaxWidth As Integer = 0
                Dim iWidth As Integer = 0
                For Each item As Object In Me.items
                    iWidth = CInt(g.MeasureString(item.ToString, Me.Font, New SizeF(1000, 1000)).Width)
                    If iMaxWidth < iWidth Then iMaxWidth = iWidth
                Next
                g.Dispose()
                iMaxWidth += p_iLeftMargin


                If Not Me.m_imagelist Is Nothing Then
                    iMaxWidth += 20
                End If
                iMaxWidth += 5

                Return iMaxWidth
            End Get
        End Property

        Friend ReadOnly Property p_DropDownMenu() As WDropDown
            Get
                If Me.p_IsDroppedDown Then
                    Return m_DropDown
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns the item at m_indexDropDown whenever that index is inside the list.
        ''' </summary>
        Friend ReadOnly Property p_DropDownPathItem() As Object
            Get
                If Me.m_indexDropDown >= 0 AndAlso Me.m_indexDropDown < Me.items.Count Then
                    Return Me.items(m_indexDropDown)
                End If
                Return Nothing
            End Get
        End Property

        Private m_dropdownParent As WDropDown
        ''' <summary>
        ''' Drop-down that hosts this list, if any. Hiding a child drop-down notifies it, and
        ''' p_IsSelectionActive asks it for selection.
        ''' </summary>
        Public Property p_dropdownParent() As WDropDown
            Get
                Return m_dropdownParent
            End Get
            Set(ByVal Value As WDropDown)
                m_dropdownParent = Value
            End Set
        End Property

        Friend Property p_RollOver() As ERollOver
            Get
                Return m_RollOver
            End Get
            Set(ByVal Value As ERollOver)
                m_RollOver = Value
            End Set
        End Property

        ''' <summary>
        ''' Same exact, case-sensitive ToString match as SetSelectedDisplayItem; no match leaves the
        ''' selection unchanged.
        ''' </summary>
        Friend Sub SetSelectedItem(ByVal sItemName As String)
            Dim i As Integer
            For Each optionD As Object In items
                If optionD.ToString = sItemName Then
                    SelectedIndex = i
                    Exit Sub
                End If
                i += 1
            Next
        End Sub

        Protected Overrides Sub OnMarginsChanged()
            MyBase.OnMarginsChanged()
            ' The data top is reset to the new top edge; the current scroll value is not
            ' subtracted here.
            m_iDataTop = p_TopEdge
        End Sub

        Private Sub c_VScroll_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_VScroll.ValueChanged
            ' Scrolling moves every row up by Value pixels. For example, a top edge of 2 and Value
            ' 40 put row 0 at y -38.
            m_iDataTop = p_TopEdge - Me.c_VScroll.Value
            Me.Invalidate()
            Reformat()
        End Sub

        ''' <summary>
        ''' Any change to the items revalidates the selection, recomputes the scroll range and
        ''' repaints.
        ''' </summary>
        Private Sub m_zItems_Event_ListChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_zItems.Event_ListChanged
            ValidateSelection()
            ReassesScrollbarSettings()
            Me.Invalidate()
        End Sub

        ''' <summary>
        ''' One instance is reused for every row in OnPaint, with index and bounds.Y advanced per
        ''' row, so DrawItem must not keep a reference to it.
        ''' </summary>
        Public Class CDrawArgs
            Public index As Integer
            Public graphics As Graphics
            Public bounds As New Rectangle
        End Class
#End Region 'List

    End Class

End Namespace
