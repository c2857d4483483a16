' WDropDown is a form whose whole client area is one CListBox. It forwards display and selection
' properties to that list and relays the list's events outward: Click (optionally closing the
' form), clicks on enabled items only, F8, and mouse entry. Hiding, deactivation and closing
' cascade into the list so that its opened sub-lists close too. ShowSelf fits the form inside the
' screen working area and flips the list's propagation direction when one side lacks room.
' CBitmapList keeps equally sized bitmaps with an optional transparent colour; CRenderInfo bundles
' font, colours and flags.
Imports IXTETO.Macro
Imports IXTETO.UI_General
Namespace general

Partial Class WDropDown
    Inherits Form
    Implements UI_General.IWinName, TestScript.IActor

    ''' <summary>
    ''' Raised from OnVisibleChanged each time the form becomes hidden.
    ''' </summary>
    Public Event Event_NoLongerVisible As EventType_NoArgs
    Public Event Event_ItemClicked As EventType_ItemClicked

    ''' <summary>
    ''' The single hosted list; WithEvents lets the Handles clauses below relay its events.
    ''' </summary>
    Protected WithEvents m_listbox As CListBox

    Public Overridable Sub OnNoLongerVisible()
        RaiseEvent Event_NoLongerVisible(Me, New EventArgs)
    End Sub
    ''' <summary>
    ''' When True, a click in the list closes this form after Click has been raised.
    ''' </summary>
    Private m_bCloseOnClick As Boolean = False
    Property p_bCloseOnClock() As Boolean
        Get
            Return m_bCloseOnClick
        End Get
        Set(ByVal Value As Boolean)
            m_bCloseOnClick = Value
        End Set
    End Property

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
        RaiseEvent Event_Closed(Me, e)
    End Sub

    Protected Sub OnMouseEnteredChild()
        RaiseEvent Event_MouseEnteredChild(Me, New EventArgs)

    End Sub

    ''' <summary>
    ''' Tells the list the form is closing; OnClosing and ClearWinName call the same list method.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        m_listbox.Event_Closing()

    End Sub
    ''' <summary>
    ''' The list is told first, then the base closing runs, then the control tree is torn down, so
    ''' the list still exists while it handles the closing.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        Debug.WriteLine("dropdown - OnClosing")
        m_listbox.Event_Closing()
        MyBase.OnClosing(e)
        TearDown_ControlTree(Me)
    End Sub

    Friend Sub EnsureSubListsClosed()

        m_listbox.EnsureSubListsClosed()

    End Sub
    Public Event Event_F8 As EventType_NoArgs

    Protected Sub OnF8()
        RaiseEvent Event_F8(Me, New EventArgs)
    End Sub
    ''' <summary>
    ''' Base command-key handling gets the first chance. Only if it declines is F8 turned into
    ''' Event_F8 and reported as handled; every other key returns False.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean

        If MyBase.ProcessCmdKey(msg, keyData) Then
            Return True
        End If

        ' F8 records the state of the list (and of its opened sub-lists) as a check state.
        If keyData = Keys.F8 Then
            OnF8()
            Return True
        End If
        Return False

    End Function
    Friend Sub AddSubCheckStateFromDirectListOnly(ByVal cs As TestScript.CCheckState)
        m_listbox.AddSubCheckStateFromDirectListOnly(cs)
    End Sub
    Friend Sub AddSubCheckStateFromAllDroppedDownMenus(ByVal cs As TestScript.CCheckState)

        m_listbox.AddSubCheckStateFromAllDroppedDownMenus(cs)

    End Sub

    ''' <summary>
    ''' Name under which SetWinName registered the form; it is Nothing until then.
    ''' </summary>
    Protected m_sWinName As String = Nothing

    ''' <summary>
    ''' Unregisters the stored name, clears the list's name, and then signals the list that it is
    ''' closing.
    ''' </summary>
    Public Sub ClearWinName() Implements UI_General.IWinName.ClearWinName
        Macro.Macro.g_MacroManager.UnRegisterWindow(m_sWinName)

        m_listbox.ClearWinName()
        m_listbox.Event_Closing()
    End Sub
    ''' <summary>
    ''' Registers this form under sWinName and gives the list the same name plus ".list", so "menu"
    ''' yields "menu.list".
    ''' </summary>
    Public Overridable Sub SetWinName(ByVal sWinName As String) Implements UI_General.IWinName.SetWinName

        m_sWinName = sWinName

        g_MacroManager.RegisterWindow(Me, sWinName)

        m_listbox.SetWinName(sWinName & ".list")


    End Sub

    ''' <summary>
    ''' Every idAct falls to Case Else, so the reply is always "Cmd not recognized." and bufferAck
    ''' is left untouched.
    ''' </summary>
    Public Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String Implements TestScript.IActor.DoAct

        Dim sAck As String = ""
        Select Case idAct
            Case Else
                sAck = "Cmd not recognized."

        End Select

        Return sAck

    End Function

    ''' <summary>
    ''' The propagation direction lives in the list; ShowSelf may flip it when there is no room on
    ''' the current side.
    ''' </summary>
    Friend Property p_PropagationDirection() As EPropagationDirection
        Get
            Return m_listbox.p_PropagationDirection
        End Get
        Set(ByVal Value As EPropagationDirection)
            m_listbox.p_PropagationDirection = Value
        End Set
    End Property

    ''' <summary>
    ''' Called when a child dropdown hides. This form hides too, unless its list is mid-selection or
    ''' is opening a dropdown; in that case the list is only repainted.
    ''' </summary>
    Friend Sub Event_ChildDropDownHidden()
        If Not m_listbox.p_IsSelectionActive And Not m_listbox.p_bIsOpeningDropDown Then
            Hide()
        Else
            m_listbox.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Set only by the constructor that takes a parent list; it is Nothing for a top-level
    ''' dropdown.
    ''' </summary>
    Private m_listboxParent As CListBox
    ''' <summary>
    ''' Reports the parent list's selection state; with no parent list the result is False.
    ''' </summary>
    Friend Function p_IsSelectionActive() As Boolean

        If m_listboxParent Is Nothing Then Return False

        Return m_listboxParent.p_IsSelectionActive
    End Function

    ''' <summary>
    ''' On becoming hidden, the list's dropdown is closed, the list is told it is closing, and
    ''' Event_NoLongerVisible is raised, all before the base handler runs.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
        If Visible = False Then
            g_Log.Log("General", ell.Verbose, "OnVisibleChanged - not visible")


            m_listbox.CloseDropDown()
            m_listbox.Event_Closing()
            OnNoLongerVisible()
        End If
        MyBase.OnVisibleChanged(e)
    End Sub

    Protected Overrides Sub OnDeactivate(ByVal e As System.EventArgs)
        MyBase.OnDeactivate(e)

        If p_IsSelectionActive() Then
        End If

        If m_listbox.p_IsDroppedDown Then
        End If

        ' Losing activation hides the form unless the parent list is selecting, or this form's own
        ' list has a dropdown open or is extending.
        If Not p_IsSelectionActive() And Not m_listbox.p_IsDroppedDown And Not m_listbox.p_bIsExtending Then
            Hide()
        End If


    End Sub

    ''' <summary>
    ''' The list's height plus 2 for the border, so a list wanting 180 gives 182.
    ''' </summary>
    Friend ReadOnly Property p_iPreferredHeight() As Integer
        Get
            Dim i As Integer = m_listbox.p_iPreferredHeight + 2     '2 is for dropdown window border size 
            Return i
        End Get
    End Property


    Friend Property p_RollOver() As ERollOver
        Get
            Return m_listbox.p_RollOver
        End Get
        Set(ByVal Value As ERollOver)
            m_listbox.p_RollOver = Value
        End Set
    End Property


    Friend Property SelectedIndex() As Integer
        Get
            Return m_listbox.SelectedIndex
        End Get
        Set(ByVal Value As Integer)
            m_listbox.SelectedIndex = Value
        End Set
    End Property
    Friend Property SelectedValue() As Object
        Get
            Return m_listbox.SelectedValue
        End Get
        Set(ByVal Value As Object)
            m_listbox.SelectedValue = Value
        End Set
    End Property

    Friend Property SelectedItem() As Object
        Get
            Return m_listbox.SelectedItem
        End Get
        Set(ByVal Value As Object)
            m_listbox.SelectedItem = Value
        End Set
    End Property

    Friend Property p_GridColor() As Color
        Get
            Return m_listbox.p_GridColor
        End Get
        Set(ByVal Value As Color)
            m_listbox.p_GridColor = Value
        End Set
    End Property

    Friend Property p_LeftMargin() As Integer
        Get
            Return m_listbox.p_iLeftMargin
        End Get
        Set(ByVal Value As Integer)
            m_listbox.p_iLeftMargin = Value
        End Set
    End Property

    Friend Property p_HeightMultiplier() As Double
        Get
            Return m_listbox.p_HeightMultiplier
        End Get
        Set(ByVal Value As Double)
            m_listbox.p_HeightMultiplier = Value
        End Set
    End Property

    Friend Property p_bGrid() As Boolean
        Get
            Return m_listbox.p_bGrid
        End Get
        Set(ByVal Value As Boolean)
            m_listbox.p_bGrid = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds the form around a new CListBox docked to fill it. The list gets this form as
    ''' p_dropdownParent and TakesFocus False, and rollover starts as Hard. The form has no control
    ''' box or taskbar entry and a minimum size of 10 by 10.
    ''' </summary>
    Sub New()

        MyBase.New()

        MyBase.BackColor = Color.White
        m_listbox = New CListBox

        Me.p_RollOver = ERollOver.Hard
        Me.ControlBox = False
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.StartPosition = FormStartPosition.Manual
        Me.m_listbox.BackColor = Drawing.Color.Empty

        Me.m_listbox.Dock = DockStyle.Fill

        m_listbox.p_dropdownParent = Me

        m_listbox.TakesFocus = False


        Me.Controls.Add(m_listbox)
        Me.MinimumSize = New Size(10, 10)

        Me.ShowInTaskbar = False            'should not have a taskbar
    End Sub
    ''' <summary>
    ''' Same setup as the default constructor, plus the parent list that p_IsSelectionActive
    ''' consults.
    ''' </summary>
    Sub New(ByVal listboxParent As CListBox)
        Me.New()
        m_listboxParent = listboxParent


    End Sub


    ''' <summary>
    ''' Places the form near p inside the working area of the screen that holds p; iParentWidth is
    ''' the width of the owning list. Height is the preferred height capped at the area height, then
    ''' the form is moved up if it would pass the bottom edge.
    ''' </summary>
    Friend Sub ShowSelf(ByVal p As Point, ByVal iParentWidth As Integer)

        Dim iWidth As Integer = p_iPreferredWidth
        Dim g As Rectangle = Windows.Forms.Screen.GetWorkingArea(p)

        ' This is the working area's right edge, used below as the horizontal limit rather than as
        ' a width.
        Dim iScreenWidth As Integer = g.Right

        Dim iScreenLeft As Integer = g.Left
        Dim iTopScreen As Integer = g.Top
        Dim iBottomScreen As Integer = g.Bottom

        Dim iScreenHeight As Integer = g.Height

        Dim iHeight As Integer = p_iPreferredHeight


        'If we exced the height of the screen, then make it smaller... 
        If iHeight > iScreenHeight Then

            ' Example: a preferred height of 1200 on a 1040-pixel area becomes 1040 high and 20
            ' wider.
            iWidth += 20 'make width bigger to show scroll bar - 
            iHeight = iScreenHeight

        End If


        'adjust the postion of the drop down to show it fully within the screen 
        Me.Height = iHeight
        If p.Y + Me.Height > iBottomScreen Then _
            p.Y = iBottomScreen - Me.Height


        'adjust the X position so that it fully shows itself within the screen.. 
        Me.Width = iWidth

        ' Rightward: if the form's right edge would pass the area's right edge, the form jumps to
        ' the left of the parent and the direction flips to Left. Example: with area right 1920,
        ' p.X 1850, width 150 and parent width 200, the new p.X is 1500.
        If m_listbox.p_PropagationDirection = EPropagationDirection.Right Then
            If p.X + Me.Width > iScreenWidth Then
                p.X = p.X - (Me.Width + iParentWidth)

                m_listbox.p_PropagationDirection = EPropagationDirection.Left
            End If
        Else
            'direction is left
            If p.X - (iParentWidth + Me.Width) < iScreenLeft Then
                'no enough to the left..
                'need to show lit the right..

                m_listbox.p_PropagationDirection = EPropagationDirection.Right

            Else
                ' Leftward: the form moves left by its own width plus the parent width. When that
                ' would cross the area's left edge, p.X is kept and the direction flips to Right
                ' instead.
                p.X = p.X - (iParentWidth + Me.Width)

            End If

        End If
        ' This final clamp keeps the whole form between the area's left and right edges, whichever
        ' direction branch ran.
        If p.X < iScreenLeft Then p.X = iScreenLeft
        If p.X + Me.Width > iScreenWidth Then p.X = iScreenWidth - Me.Width

        ' The form is shown while parked at -1000,-1000 and only then moved to the computed point.
        Me.Location = New Point(-1000, -1000)
        Me.Show()

        Me.Location = p

    End Sub

    ''' <summary>
    ''' The list's preferred width with a floor of 130, so a list wanting 90 still gets 130.
    ''' </summary>
    Friend ReadOnly Property p_iPreferredWidth() As Integer
        Get
            Dim i As Integer = m_listbox.p_iPreferredWidth
            If i < 130 Then i = 130
            Return i
        End Get
    End Property

    Friend Property p_imagelist() As ImageList
        Get
            Return m_listbox.p_imagelist
        End Get
        Set(ByVal Value As ImageList)
            m_listbox.p_imagelist = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds the item path through open dropdowns recursively. With a dropdown open, the path
    ''' item's text is followed by sSeparator and the child menu's own path, so "File" and "Open"
    ''' give "File/Open" with "/". Otherwise the result is the selected item's text, or empty when
    ''' nothing is selected.
    ''' </summary>
    Default Friend ReadOnly Property p_sPath(ByVal sSeparator As String) As String
        Get
            Dim sPath As String = ""

            If m_listbox.p_IsDroppedDown Then
                Dim obb As Object = m_listbox.p_DropDownPathItem
                If obb IsNot Nothing Then
                    sPath = obb.ToString

                    Dim wMenu As WDropDown = m_listbox.p_DropDownMenu

                    If wMenu IsNot Nothing Then
                        Dim sMenuPath As String = wMenu(sSeparator)
                        ' An empty child path adds no trailing separator, so "File" stays "File".
                        If Not String.IsNullOrEmpty(sMenuPath) Then
                            sPath &= sSeparator & sMenuPath
                        End If
                    End If
                Else
                    Dim ob As Object = m_listbox.SelectedItem
                    If ob IsNot Nothing Then

                        sPath = ob.ToString

                    End If
                End If

            Else
                Dim ob As Object = m_listbox.SelectedItem
                If ob IsNot Nothing Then

                    sPath = ob.ToString

                End If
            End If

            Return sPath
        End Get

    End Property

    Protected Overridable Sub OnItemClicked(ByVal e As CEventArgs_SelectedItem)

        RaiseEvent Event_ItemClicked(Me, e)

    End Sub
    ''' <summary>
    ''' The list's Click is re-raised as this form's Click before the optional close.
    ''' </summary>
    Private Sub m_listbox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_listbox.Click

        OnClick(e)

        If m_bCloseOnClick Then Me.Close()

    End Sub

    Public ReadOnly Property Items() As Items
        Get
            Return m_listbox.items
        End Get
    End Property


    Private Sub m_listbox_Event_F8(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_listbox.Event_F8
        'raise the event to literal
        OnF8()
    End Sub

    ''' <summary>
    ''' Items that implement IEnable and report disabled are dropped. Anything else, including items
    ''' without IEnable, is passed on to Event_ItemClicked.
    ''' </summary>
    Private Sub m_listbox_Event_ItemClicked(ByVal sender As Object, ByVal e As CEventArgs_SelectedItem) Handles m_listbox.Event_ItemClicked


        'eat the event when disabled

        Dim bEnabled As Boolean = True
        If IsInterface(e.m_SelectedItem, GetType(IEnable)) Then
            bEnabled = (CType(e.m_SelectedItem, IEnable)).IsEnabled
        End If

        If bEnabled Then
            OnItemClicked(e)
        End If

    End Sub

    Private Sub m_listbox_Event_MouseEnteredChild(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_listbox.Event_MouseEnteredChild
        OnMouseEnteredChild()
    End Sub

    'this pass only the event detail , not the caller detail
    Protected Overridable Sub Event_listbox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_listbox.MouseDown

    End Sub
    ''' <summary>
    ''' Both the list's own MouseEnter and its child-entered event surface as
    ''' Event_MouseEnteredChild.
    ''' </summary>
    Private Sub m_listbox_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles m_listbox.MouseEnter
        OnMouseEnteredChild()

    End Sub


    Public Event Event_Closed As EventType_NoArgs

    Friend Event Event_MouseEnteredChild As EventType_NoArgs

End Class

''' <summary>
''' Fixed-length array of bitmaps that share one size, with an optional colour made transparent in
''' each.
''' </summary>
Friend Class CBitmapList

    Private m_bitmaps() As System.Drawing.Bitmap   'holds 1 with 3 images.... 

    Private m_colorTransparent As Color

    'the flag specifies wheter the bitmap has a transparent color definition 
    Private m_bTransparentColor As Boolean = False

    ''' <summary>
    ''' -1 marks that no file has set the size yet; p_Size returns (-1, 0) until then.
    ''' </summary>
    Private m_iWidth As Integer = -1
    Private m_iHeight As Integer = 0

    Public ReadOnly Property p_Size() As System.Drawing.Size
        Get
            Dim s As New System.Drawing.Size(m_iWidth, m_iHeight)
            Return s
        End Get
    End Property

    Friend ReadOnly Property p_iHeight() As Integer
        Get
            Return m_iHeight
        End Get
    End Property
    Friend ReadOnly Property p_iWidth() As Integer
        Get
            Return m_iWidth

        End Get
    End Property

    ''' <summary>
    ''' Allocates iNumBitmaps empty slots, so 3 gives indices 0 to 2.
    ''' </summary>
    Sub New(ByVal iNumBitmaps As Integer)

        ReDim m_bitmaps(iNumBitmaps - 1)
    End Sub
    ''' <summary>
    ''' Turns on transparency. It is applied when bitmaps are assigned through p_BitMaps or Item,
    ''' but not to those loaded by AddBitmapFromFile.
    ''' </summary>
    Sub New(ByVal iNumBitmaps As Integer, ByVal colorTransparent As Color)
        Me.New(iNumBitmaps)

        m_bTransparentColor = True
        m_colorTransparent = colorTransparent 'make the gray images translucent
    End Sub
    'copies the reference to the array of bitmaps
    Friend Property p_BitMaps() As System.Drawing.Bitmap()
        Get
            Return m_bitmaps
        End Get
        Set(ByVal Value() As System.Drawing.Bitmap)
            ' Transparency is applied in place to the bitmaps of the assigned array.
            m_bitmaps = Value
            ApplyInvisibleColorToBitmapArray()
        End Set
    End Property

    ''' <summary>
    ''' The first loaded file fixes width and height, and later files are asserted to match. The
    ''' index must lie within the allocated slots.
    ''' </summary>
    Friend Sub AddBitmapFromFile(ByVal index As Integer, ByVal sBitmapFileName As String)

        Dim b As New Bitmap(sBitmapFileName)

        gAssert(b IsNot Nothing)

        If m_iWidth = -1 Then
            m_iWidth = b.Width
            m_iHeight = b.Height
        Else
            gAssert(m_iWidth = b.Width)
            gAssert(m_iHeight = b.Height)
        End If

        m_bitmaps(index) = b

    End Sub

    Private Sub ApplyInvisibleColorToBitmapArray()
        If m_bTransparentColor Then
            'Setting bitmap color to be transparent
            For i As Integer = 0 To m_bitmaps.Length - 1
                If m_bitmaps(i) IsNot Nothing Then
                    m_bitmaps(i).MakeTransparent(m_colorTransparent)     'make transaparent only one color
                End If
            Next
        End If
    End Sub

    Default Friend Property Item(ByVal index As Integer) As System.Drawing.Bitmap
        Get
            If index < m_bitmaps.Length Then
                If index >= 0 Then
                    Return m_bitmaps(index)
                End If
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As System.Drawing.Bitmap)
            ' Assigning one slot reapplies the transparent colour to every non-empty slot.
            m_bitmaps(index) = Value
            ApplyInvisibleColorToBitmapArray()

        End Set
    End Property
End Class


''' <summary>
''' Render settings: a font with its cached height, fore and back colours, an enabled style, and
''' OR-combined render flags. When a provider control is set, the colours and font follow that
''' control.
''' </summary>
Friend Class CRenderInfo
    Implements ITearDown

    Private m_f As System.Drawing.Font = Nothing
    Private m_BCol As System.Drawing.Color = System.Drawing.Color.Empty
    Private m_FCol As System.Drawing.Color = System.Drawing.Color.Black

    Private m_RenderFlags As Integer = 0

    Private m_iFontHeight As Integer = 0

    ''' <summary>
    ''' Drops the provider and font fields. The font field is cleared directly because the m_font
    ''' setter reads Height.
    ''' </summary>
    Public Sub DoTearDown() Implements ITearDown.DoTearDown
        m_controlProvider = Nothing
        m_f = Nothing
    End Sub

    ''' <summary>
    ''' Each construction increments the shared instance counter in modElement.
    ''' </summary>
    Public Sub New()
        IXTETO.Element.modElement.m_iNumberOfRenderInfoInstanciated += 1
        Debug.WriteLine("CRenderInfo - Created New Instance")
    End Sub

    Public Sub New(ByVal c As Control)
        Me.New()
        SetProvider(c)
    End Sub

    ''' <summary>
    ''' Stores the control and copies its font, which also caches the font height; FontChanged keeps
    ''' both current afterwards.
    ''' </summary>
    Friend Sub SetProvider(ByVal c As Control)
        m_controlProvider = c
        m_font = c.Font
    End Sub
    Public Sub New(ByVal f As Font, ByVal ForeColor As Color, ByVal backcolor As Color)
        Me.New()
        Me.m_font = f
        m_FCol = ForeColor
        m_BCol = backcolor
    End Sub

    Private WithEvents m_controlProvider As Control
    Public Property p_bEnabledStyle() As Boolean
        Get
            Return m_bEnabledStyle
        End Get
        Set(ByVal Value As Boolean)
            m_bEnabledStyle = Value
        End Set
    End Property

    Private m_bEnabledStyle As Boolean = True

    ''' <summary>
    ''' The getter returns the provider's BackColor whenever a provider is set, so a value set here
    ''' only shows when there is no provider.
    ''' </summary>
    Friend Property p_BackColor() As Color
        Get
            'always follow the container (the forms loose fucus..) 
            'check CPopupMenu_Item render .. 
            If m_controlProvider Is Nothing Then
                Return m_BCol
            Else
                Return m_controlProvider.BackColor
            End If
        End Get
        Set(ByVal Value As Color)
            m_BCol = Value
        End Set
    End Property
    ''' <summary>
    ''' A disabled style always yields k_colorUnEnabled. Otherwise the result is the provider's
    ''' ForeColor or the stored colour, as with p_BackColor.
    ''' </summary>
    Friend Property p_ForeColor() As Color
        Get
            If p_bEnabledStyle Then
                If m_controlProvider Is Nothing Then
                    Return m_FCol
                Else
                    Return m_controlProvider.ForeColor
                End If
            Else
                Return k_colorUnEnabled

            End If
        End Get
        Set(ByVal Value As Color)
            m_FCol = Value
        End Set
    End Property

    Private Sub m_controlProvider_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_controlProvider.FontChanged

        m_font = m_controlProvider.Font

    End Sub

    Friend ReadOnly Property p_iFontHeight() As Integer
        Get
            Return m_iFontHeight
        End Get
    End Property
    ''' <summary>
    ''' Setting the font caches its Height for p_iFontHeight, so the value must not be Nothing.
    ''' </summary>
    Friend Property m_font() As Font
        Get
            Return m_f
        End Get
        Set(ByVal Value As Font)
            m_f = Value
            m_iFontHeight = m_f.Height
        End Set
    End Property

    ''' <summary>
    ''' Flags accumulate by OR and only ClearFlags removes them; setting A and then B leaves both
    ''' set.
    ''' </summary>
    Friend Sub SetFlags(ByVal flags As ERenderFlags)
        m_RenderFlags = m_RenderFlags Or flags
    End Sub

    Friend Sub ClearFlags()
        m_RenderFlags = 0
    End Sub
    Friend Function IsSet(ByVal flags As ERenderFlags) As Boolean
        Return gIsSet(m_RenderFlags, flags)
    End Function
End Class

End Namespace
