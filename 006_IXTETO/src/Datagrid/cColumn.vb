Imports IXTETO.Macro
Imports IXTETO.general
Imports IXTETO.calc
Imports TestScript
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports System.Drawing
Imports System.Windows.Forms


Namespace Datagrid


''' <summary>
''' Header button for one column. The sort level picks the bitmap list, and the sort state picks the
''' image within it.
''' </summary>
Friend Class CBtn_Sort
    Inherits IXTETO.general.CBtn10

    ''' <summary>
    ''' Only levels 0, 1 and 2 pick a bitmap list. Any other value is stored, but the previous
    ''' pictures stay.
    ''' </summary>
    Private m_iLevel As Integer ' sort level

    Public Property p_iLevel() As Integer
        Get
            Return m_iLevel
        End Get
        Set(ByVal Value As Integer)
            m_iLevel = Value
            SetBitMapList(Value)
        End Set
    End Property

    ' give the button the right set of pictures to draw based on sort level
    Private Sub SetBitMapList(ByVal iLevel As Integer)
        ' get current bitmap list
        Dim bmlPrevious As CBitmapList = p_BitmapList

        ' set BitmapList based on indent
        Select Case iLevel
            Case 0
                p_BitmapList = g_bmlGrid_0

            Case 1
                p_BitmapList = g_bmlGrid_1

            Case 2
                p_BitmapList = g_bmlGrid_2
        End Select

        ' if my bitmap list changed, mark me as needed to redraw        
        If Not p_BitmapList Is bmlPrevious Then
            ' Compared by reference, so the button only redraws when a different list object was
            ' chosen.
            Refresh()
        End If
    End Sub

    Public Sub New()
        ' the only reason to do this is so the background is filled with the system control color
        ' if we resize, we will redraw the whole control
        ResizeRedraw = True

        ' Gives the button a bitmap list before its first paint, matching the default level of 0.
        SetBitMapList(0)

        ' draw the background at every paint, make sure to paint on background color
        SetStyle(System.Windows.Forms.ControlStyles.UserPaint Or _
            System.Windows.Forms.ControlStyles.AllPaintingInWmPaint Or _
            System.Windows.Forms.ControlStyles.DoubleBuffer, True)
    End Sub


    ''' <summary>
    ''' When FocusOn fails, the base mouse-down handling is skipped, so the press goes no further
    ''' here.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' if the focus cant be set to me (ex: an edit value has ben restored from a protected value)
        ' theses buttons do not get focus, in this way we do an explicit set focus call NOT based on its being a focusable control
        If FocusOn(Me) Then
            MyBase.OnMouseDown(e)
        End If
    End Sub

    Friend m_state As ESortState = ESortState.Blank

    Private Sub SetUnRolledOverImage()
        Select Case m_state
            Case ESortState.Blank
                p_ImageIndex = g_iSortButtonImg_Blank
            Case ESortState.Down
                p_ImageIndex = g_iSortButtonImg_Down
            Case ESortState.Up
                p_ImageIndex = g_iSortButtonImg_Up
        End Select
    End Sub

    Friend Property p_SortDirection() As ESortDirection
        Get
            ' get the sort from the state
            Select Case m_state
                Case ESortState.Blank
                    Return ESortDirection.None
                Case ESortState.Up
                    Return ESortDirection.Up
                Case ESortState.Down
                    Return ESortDirection.Down
            End Select
        End Get

        Set(ByVal Value As ESortDirection)
            ' determine the state from the sort direction
            Select Case Value
                Case ESortDirection.None
                    SetState(ESortState.Blank)
                Case ESortDirection.Up
                    SetState(ESortState.Up)
                Case ESortDirection.Down
                    SetState(ESortState.Down)
            End Select
        End Set
    End Property


    ' Set state: same as set filter (as called by cWin when user linked sets filter)
    Friend Sub SetState(ByVal state As ESortState)
        m_state = state
        SetUnRolledOverImage()
    End Sub

    ''' <summary>
    ''' Hover preview: a blank button shows the Down image, Down shows the Up image, and Up shows the Down image.
    ''' </summary>
    Protected Overrides Sub OnMouseEnter(ByVal eventargs As System.EventArgs)
        MyBase.OnMouseEnter(eventargs)

        ' show intended resut of clicking : swap the sort
        Select Case m_state
            Case ESortState.Blank
                p_ImageIndex = g_iSortButtonImg_Down
            Case ESortState.Down
                p_ImageIndex = g_iSortButtonImg_Up
            Case ESortState.Up
                p_ImageIndex = g_iSortButtonImg_Down
        End Select
    End Sub

    ''' <summary>
    ''' Leaving always restores the image for m_state, undoing the hover preview.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ByVal eventargs As System.EventArgs)
        MyBase.OnMouseLeave(eventargs)

        SetUnRolledOverImage()
    End Sub
End Class

' A column is a single user interface column.
Friend Class CColumn
    Implements IWinName
    Implements IActor

    ''' <summary>
    ''' Assigned by StartEdit and cleared by ClearEdit or AbortEdit. Its events reach this column
    ''' only while it is assigned.
    ''' </summary>
    Private WithEvents m_tbEdit As IEditable

#Region "Interaction With Parent Grid and Window, Accessing Data, Events"
    ' The grid the column belongs to
    Friend m_pnl As WGrid

    ' m_btnSorter: A button that exists only in the header row and allows the column ot be sorted on/off
    ' if there is no sort button in the column, this will be null
    Private WithEvents m_btnSorter As CBtn_Sort

    ' answers to questions like "use you want to sort, reposition these rows" to this column
    Friend WithEvents m_ColEventRep As CColEventRep

    ' the attributes of this column in a header i.e. the col "color" or"width" of teh col "Color"

    ' the element with the grid that prodvides the header for this column 
    Friend m_columndesc As CColDesc
    ''' <summary>
    ''' Set only by MarkAsDeleted and never cleared here.
    ''' </summary>
    Friend m_bDeleted As Boolean = False

    ' returns the x coordinate of the right edge of this column.
    Public ReadOnly Property p_iRight() As Integer
        Get
            ' Uses the apparent width, so a minimized column has its right edge equal to its left.
            ' Example: left 100 and width 65 give 165; minimized, it gives 100.
            Return (m_iRenderedLeft + p_iWidth(EWidthType.Aparrant))
        End Get
    End Property

    ' True iff teh column's cell should be frozen on the left of the grid
    Public Property p_bFrozen() As Boolean
        Get
            Return m_bFrozen
        End Get

        Set(ByVal Value As Boolean)
            m_bFrozen = Value
        End Set
    End Property
    Friend m_bFrozen As Boolean = False

    ' used to figure out whether to draw background in selection color or regular color
    Friend m_bSelected As Boolean = False

    ' the left edge of the cell is determined by the last layout pass
    Friend m_iRenderedLeft As Integer = 0

#End Region

#Region "Column Info , Left * Width And Minimization"
    ' must replace at some point with the renderedleft
    Friend Function GetLeftSlowly() As Integer
        ' Frozen columns are stacked from 0 and unfrozen ones from p_ptMoveableDataTL.X, in
        ' m_zColumns order. Example: frozen widths 50 and 70, then this unfrozen column with X =
        ' 120, gives 120; the second frozen column gives 50. It uses the stored m_iWidth, not
        ' p_iWidth, so minimizing and the 10-pixel floor do not change these offsets.
        Dim leftedge As Integer = 0
        ' find the smallest column right x on the unfrozen side that is great in x than pt.x

        If m_pnl IsNot Nothing Then
            Dim right As Integer = 0
            Dim col As CColumn
            Dim x As Integer = m_pnl.p_ptMoveableDataTL.X

            For Each col In m_pnl.m_zColumns
                If col.m_bFrozen Then
                    leftedge = right
                    right += col.m_iWidth
                Else
                    leftedge = x
                    x += col.m_iWidth
                End If
                ' when we get to this col, we have already passed the answer
                If col Is Me Then Exit For
            Next
        End If
        Return leftedge
    End Function

    ' mark the column as deleted, it is no longer valid
    Friend Sub MarkAsDeleted()
        m_bDeleted = True
    End Sub

    ' this is only called by move focus, its not clear to me that this is the best way to make move focus work
    ' also there is a lowercase gleftedge, that seems to work totall differently
    Friend Function GetLeftEdge() As Integer
        ' Needs m_pnl, so it must be called after SetGridAndColEventRep.
        Return m_pnl.GetColumnLeftEdge(Me)
    End Function

#Region "Public Set Get Column Properties"
    ' The column's label.is the top part of the column's cell.
    Public Overridable ReadOnly Property p_sHeader() As String
        Get
            Return m_sLabel
        End Get
    End Property
    Friend m_sLabel As String = ""

    ' The column's hint is its header bar's tooltip
    Friend m_sHint As String = ""

    ' a unique string that will distinguish this column form all other columns
    ' unique withing a particular view 
    Public ReadOnly Property p_sidPermanent() As String
        Get
            ' The decimal form of the id, for example 42 gives "42". This is the key passed with
            ' an edit request.
            Return p_idPermanent.ToString()
        End Get
    End Property

    ' a unique string that will distinguish this column form all other columns
    ' unique withing a particular view
    Public ReadOnly Property p_idPermanent() As Integer
        Get
            Return m_idPermanent
        End Get
    End Property
    Friend m_idPermanent As Integer = 0


    ' color of background
    Public Property p_colorBk() As System.Drawing.Color
        Get
            Return m_colorBk
        End Get

        Set(ByVal Value As System.Drawing.Color)
            m_colorBk = Value
            ' Keeps the sorter's background in step with the column's effective color.
            If Not (m_btnSorter Is Nothing) Then
                ' we have no back color of our own, tell the sort to use the color passed in from the grid
                m_btnSorter.BackColor = GetBackgroundColor()
            End If
        End Set
    End Property
    ' the color of the background
    Friend m_colorBk As System.Drawing.Color = Color.Empty

    ' is the background defined on this column or does it get it from above
    Public ReadOnly Property p_bBkColorInherited() As Boolean
        Get
            ' Color.Empty is the marker for "use the grid's default". Color equality also compares
            ' the name, so a transparent color made with FromArgb is not Empty and counts as the
            ' column's own color.
            Return m_colorBk = Color.Empty
        End Get
    End Property


    ' width of column in pixels
    Friend m_iWidth As Integer = 65
#End Region

    Friend m_MinimizedState As EMinimizedState = EMinimizedState.MAximized

    ' is the column minimized
    Friend Property p_MinimizedState() As EMinimizedState
        Get
            Return m_MinimizedState
        End Get
        Set(ByVal Value As EMinimizedState)
            m_MinimizedState = Value
        End Set
    End Property 'p_MinimizedState

    ''' <summary>
    ''' Any state other than Minimized reads as False. Setting False always writes MAximized.
    ''' </summary>
    Friend Property p_bIsMinized() As Boolean
        Get
            Return p_MinimizedState = EMinimizedState.Minimized
        End Get

        Set(ByVal Value As Boolean)
            If Value Then
                p_MinimizedState = EMinimizedState.Minimized
            Else
                p_MinimizedState = EMinimizedState.MAximized
            End If
        End Set
    End Property

#End Region

#Region "Name In Window, In Macro LAnguage, Probably Remove"

    ''' <summary>
    ''' Unregisters the column first and then its sorter, if it has one.
    ''' </summary>
    Public Sub ClearWinName() Implements IWinName.ClearWinName
        IXTETO.Macro.Macro.g_MacroManager.UnRegisterWindow(m_sWinName)
        If Not m_btnSorter Is Nothing Then
            m_btnSorter.ClearWinName()
        End If

    End Sub

    ''' <summary>
    ''' The sorter is named after the column with ".Sort" added, for example "Grid.Col3" gives
    ''' "Grid.Col3.Sort". SetGridAndColEventRep names it again when it is created, so either order
    ''' works.
    ''' </summary>
    Public Sub SetWinName(ByVal sWinName As String) Implements IWinName.SetWinName
        m_sWinName = sWinName
        IXTETO.Macro.Macro.g_MacroManager.RegisterWindow(Me, sWinName)

        SetBtnSorterName()
    End Sub

    Friend Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String Implements TestScript.IActor.DoAct
        ' Every action id gets the same reply, and bufferAck is left untouched.
        Return "Cmd not recognized"
    End Function

    ' transient are only meaningful during test, they change without warning
    Friend m_sWinName As String = Nothing

#End Region

#Region "Filter on Column"
    ' referred to by the cwin, to find out which rows to display, the set of rows to display is the result of this filter, and all
    ' other wins must be gathered it, as this filter was evaluated in the context of them 
    Public Sub SetFilter(ByVal termFilter As CTerm, ByVal sFilterName As String)
        ' Only stores the term and its name. Nothing here refilters or redraws.
        m_ternFilter = termFilter
        m_sFilterName = sFilterName
    End Sub

    Public ReadOnly Property p_termFilter() As CTerm
        Get
            Return m_ternFilter
        End Get
    End Property
    Friend m_ternFilter As CTerm = Nothing

    ' this is currently the computed filter as it apears on the button ot the user, 
    ' it is pront

    Public ReadOnly Property p_sFilterName() As String
        Get
            Return m_sFilterName
        End Get
    End Property
    Friend m_sFilterName As String = ""
#End Region

#Region "Item Value and Comparison Unit Value"

    Friend Overridable ReadOnly Property p_dtItemValue() As EDataType
        Get
            Return EDataType.Str
        End Get
    End Property

    ''' <summary>
    ''' Int, number, date, duration, object and boolean values are compared on their values. Every
    ''' other type, including the default Str, is compared on its text.
    ''' </summary>
    Friend ReadOnly Property p_bMakeComparisonUnitFromTextVersionOfValue() As Boolean
        Get
            Select Case ToCalcType(p_dtItemValue)
                Case ECalcDataType.Int, ECalcDataType.Number, ECalcDataType.Date, ECalcDataType.Duration, ECalcDataType.Obj
                    Return False
                Case ECalcDataType.Boolean
                    Return False

                Case Else
                    Return True
            End Select
        End Get
    End Property

#End Region

#Region "Col Background and Selection Color"

    ' give the sorter (a button) the right background color for the state of the column
    Friend Function GetBackgroundColor() As Color
        ' Selection overrides the column's own color. It uses the ActiveCaption system color when
        ' the grid's parent is active, and the inactive selection color otherwise. When the column
        ' is selected, this needs m_pnl and its parent.
        Dim Clr As Color = p_iCellBkColor
        If m_bSelected Then
            If m_pnl.p_parent.p_bIsActive Then
                Clr = System.Drawing.Color.FromKnownColor(KnownColor.ActiveCaption)
            Else
                Clr = k_colorInactiveSelectionBackground
            End If
        End If
        Return Clr
    End Function

    Friend Property p_bSelected() As Boolean
        Get
            Return m_bSelected
        End Get
        Set(ByVal Value As Boolean)
            ' Re-colors the sorter so it follows the selection color.
            m_bSelected = value
            If Not (m_btnSorter Is Nothing) Then
                ' we have no back color of our own, tell the sort to use the color passed in from the grid
                m_btnSorter.BackColor = GetBackgroundColor()
            End If
        End Set
    End Property
#End Region


#Region "Data Retrieval, Validity, Updating"

    Friend Overridable Function p_bIsVallid() As Boolean
        ' And evaluates both sides, so m_pnl must be set even for a deleted column. Once
        ' m_bDeleted is set, the column is never valid again.
        Return (m_pnl.p_bIsVallid() And Not m_bDeleted)
    End Function

    ' the render object for the grid, create and update dby the render method, this is all local data 
    Friend ReadOnly Property p_RenderInfo() As CRenderInfo
        Get
            ' Without a grid this stops through gStop and returns Nothing.
            If (Not (m_pnl Is Nothing)) Then Return m_pnl.p_RenderInfo

            modGeneral.gStop()
            Return Nothing
        End Get
    End Property

    ' cycle in which the column was last updated
    Friend m_idCycleLastUpdated As Integer = -1

    ' returns false if the data is no in our out of date, try to update in one of these 3 cases
    ' 1. not my row height is not valid, or
    ' 2. my data is stale  
    ' 2.1. cycle we last updated is not current (can happen because we hadda bottom up update) or
    ' 2.2. our cycle is current but the data has never been updated.
    Friend Overridable Function TryUpdate(ByVal ua As CUpdateArgs) As ETryOpenResult
        ' mark as updated
        m_idCycleLastUpdated = ua.m_idCycle
    End Function

    ' what col desctibes me
    Friend Sub UpdateColDesc(ByVal cd As CColDesc)
        m_columndesc = cd
    End Sub

#End Region


#Region "Column Headers Sort Header Cell, changing/reading Sort/ filter state"
    ''' <summary>
    ''' Order matters: the button is taken out of the grid's Controls, then its macro name is
    ''' released, and only then is it torn down. Calling this again once the button is Nothing does
    ''' nothing.
    ''' </summary>
    Friend Sub EnsureSortButtonRemoved()
        ' This makes sure that the sort button is removed, both from its parent pnl and from the current columne
        ' Further the sort maintanence data (filter anc comparison units) is cleared and reset to blank/empty
        If Not m_btnSorter Is Nothing Then
            m_pnl.Controls.Remove(m_btnSorter)
            m_btnSorter.ClearWinName()

            IXTETO.general.modGenerlPublic.TearDownAndDispose_ControlTree(m_btnSorter)
            m_btnSorter = Nothing

        End If

    End Sub

    ' column name and sort level

    ' which level in sort (0 for primary)
    Friend Property p_iSortLevel() As Integer
        Get
            ' p_iSortLevel, the p_SortDirection setter, SetSortLevelAndDirection and
            ' ClearSortState use m_btnSorter without a Nothing check. They need a column whose
            ' descriptor has Header_Sort and whose grid has been set.
            Return m_btnSorter.p_iLevel
        End Get

        Set(ByVal Value As Integer)
            ' pass the sort level through
            m_btnSorter.p_iLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the cached m_SortDirection, but p_SortState reads the button's state.
    ''' ClearSortIndication and ClearSortState change only the button, so afterwards this can still
    ''' report Up or Down while p_SortState is Blank.
    ''' </summary>
    Friend Property p_SortDirection() As ESortDirection
        Get
            Return m_SortDirection
        End Get
        Set(ByVal Value As ESortDirection)
            ' set our private cache
            m_SortDirection = Value

            ' pass the sort through
            m_btnSorter.p_SortDirection = Value
        End Set
    End Property
    ' cache of sort level    and direction   (so we can display it even if we are unSorted and have no sort button
    ' 
    Friend m_iSortLevel As Integer
    Friend m_SortDirection As ESortDirection = ESortDirection.None

    Friend ReadOnly Property p_SortState() As ESortState
        Get
            If Not (m_btnSorter Is Nothing) Then Return m_btnSorter.m_state

            Return ESortState.Blank
        End Get
    End Property

    ' clear the sort direction indicator in the column's header
    Friend Sub ClearSortIndication()
        If Not (m_btnSorter Is Nothing) Then m_btnSorter.SetState(ESortState.Blank)
    End Sub

    Friend Sub SetSortLevelAndDirection(ByVal iLevel As Integer, ByVal SortDirection As ESortDirection)
        p_iSortLevel = iLevel
        p_SortDirection = SortDirection
    End Sub

    ' revert to unsorted
    Friend Sub ClearSortState()
        ' Unlike ClearSortIndication, this does not check for a missing sort button.
        m_btnSorter.SetState(ESortState.Blank)
    End Sub

#End Region

#Region "Tree Structure of COlumns - maybe no longer used"

    ' make a new column that is named like this on except if it forms an inheritance relationship these return values remain.

    Friend Overridable Function MakeNewItem() As CItem
        Return New CItem_Val()
    End Function

#End Region

#Region "Number Formatting is done by Column"


    ' get the new format from the column Descriptor
    Friend Sub SetFormatter(ByVal f As CFormatter)
        ' Writes into the column descriptor object, so every holder of the same CColDesc sees the
        ' new formatter. This needs m_columndesc to be set.
        m_columndesc.m_formatter = f
    End Sub

    ' get the new format from the column Descriptor
    Friend ReadOnly Property p_formatter() As CFormatter
        Get
            Return m_columndesc.m_formatter
        End Get
    End Property
#End Region

#Region "Render, Layout, User Interaction Columns only render their headers"

    ' call when the colbk color is set, when the global selection state changes, when the col command
    ' selection state changes, when the obj selection state changes, when the focus changes (This gives it a focus rectangle)
    Friend Sub RedoPaintwork()
        ' we have no back color of our own, tell the sort to use the color passed in from the grid
        If Not (m_btnSorter Is Nothing) Then m_btnSorter.BackColor = GetBackgroundColor()
    End Sub

    ' the sort button was clicked, request resort
    Protected Overridable Sub Event_SorterClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btnSorter.Evant_Clicked
        ' re-sort based on the current row
        m_ColEventRep.OnSortChanged(New CEventArgs_ColEvents(Me))

    End Sub

    ' make sort button and filter button appear right justified in our rect
    Friend Sub Format(ByVal rCol As Rectangle, ByVal rParent As Rectangle)
        ' eit offset is the gap between each the sort button and the vertial line on the right of the column
        Dim iExitOffset As Integer = 2
        ' The sort button is always made a 10 by 10 square when it is shown.
        Dim nBUttonWidth As Integer = 10

        ' size the sort button
        If Not (m_btnSorter Is Nothing) Then

            ' Right-aligns the button 2 pixels inside the column. Example: rCol.Right 200 and
            ' button width 10 give 188. The width read here is the button's width before this call
            ' resizes it.
            Dim iRight As Integer = rCol.Right - (iExitOffset + m_btnSorter.Width)

            ' check if there is enough room to show a sort button in the header cell
            ' there is no room if its off the screen ot to the right and th ecolumn is not frozen
            If (iRight < m_pnl.m_iFrozenRight And Not p_bFrozen) Or m_MinimizedState = EMinimizedState.Minimized Then
                ' Sorry no room for a sortbutton
                m_btnSorter.Top = -10000
            Else
                ' place the sort button placed so it is 2 port away from the vertial line and vertically centered
                m_btnSorter.Size = New Size(nBUttonWidth, nBUttonWidth)
                m_btnSorter.Left = iRight
                ' Centers the button vertically. CInt rounds halves to even: a 23-pixel parent and
                ' a 10-pixel button give 6.5, which becomes 6.
                m_btnSorter.Top = CInt((rParent.Height - m_btnSorter.Height) / 2)
            End If
        End If
    End Sub
#End Region

#Region "Create CColumn, Operate Cell In Side View Layouts"
    ' create a column
    Friend Sub New(ByVal sLabel As String, ByVal coldesc As CColDesc, ByVal idPermanent As Integer)
        ' m_pnl stays Nothing until SetGridAndColEventRep runs, and most members need it.
        m_sLabel = sLabel
        m_columndesc = coldesc
        m_idPermanent = idPermanent
    End Sub

    ' asks the grid the host the cell to start editting, return true if an edit control is put in play
    Friend Function StartEdit(ByVal iRowEdit As Integer) As Boolean
        ' ignore the write request if the column+ row cell not created or invalid
        ' tell the grid to start an edit on our column, our current data object, we hand this back to letting getting the edit control

        m_irowEdit = iRowEdit

        ' m_irowEdit is recorded even when no edit control results. The grid's handler supplies
        ' the control through m_MyEditControl.
        Dim ea As New CEventArgs_EditRequested(iRowEdit, Me.p_sidPermanent)
        m_pnl.OnEditRequested(ea)

        ' Validity is checked after the request has been raised. A column that is not valid at
        ' that point does not take the control the grid offered.
        If p_bIsVallid() Then
            m_tbEdit = ea.m_MyEditControl
            If Not m_tbEdit Is Nothing Then
                ' Protect the current value 
                m_tbEdit.ProtectCurrentValue()
                m_pnl.SetEditControl(m_tbEdit, iRowEdit, Me)
            End If
        End If

        Return Not (m_tbEdit Is Nothing)
    End Function

    ' Message from the grid: the edit is finished. If final, set the cells value to be the value of the edit
    ' if the edit's finality is interim, col cell will not change its value until its a tad after any change
    Protected Overridable Sub Event_EditFinsihed(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_EditFinished) Handles m_tbEdit.EditFinsihed
        ' make sure its us on the other end of the event

        Select Case e.m_Finality
            ' Interim results end the edit here just like final, aborted and no-target commits, so
            ' the control is released in every one of these cases.
            Case EFinality.Interimn, EFinality.Final, EFinality.Abort, EFinality.NoTargetCommit
                ClearEdit()


            ' These finalities keep the current edit control in place.
            Case EFinality.None, EFinality.Validating
                ' expected,not a happy result , but no action is taken

            Case Else
                ' Any other finality value stops through gStop.
                modGeneral.gStop()

        End Select
    End Sub

    ''' <summary>
    ''' Calling this again after the control is gone does nothing.
    ''' </summary>
    Friend Sub ClearEdit()
        If Not m_tbEdit Is Nothing Then
            m_pnl.ClearEditControl(m_tbEdit)
            m_tbEdit = Nothing
        End If
    End Sub

    ' restore the protected value of the edit control and remove it from the grid
    Friend Sub AbortEdit(ByVal g As Graphics)
        ' Unlike ClearEdit, ClearEditControl is called here even when there is no edit control.
        ' The Graphics argument is not used.
        If Not m_tbEdit Is Nothing Then
            m_tbEdit.ReinstateProtectedValue()
        End If
        m_pnl.ClearEditControl(m_tbEdit)
        m_tbEdit = Nothing
    End Sub

    ''' <summary>
    ''' This needs a live m_tbEdit. It leaves the control assigned and moves focus to the grid's
    ''' parent.
    ''' </summary>
    Private Sub AbortEdit()
        m_tbEdit.ReinstateProtectedValue()
        modGeneral.FocusOn(m_pnl.p_parent)

    End Sub

    ' the cell has been selected, start an edit in the edit descriptor for the cell selected
    Private Sub m_tbEdit_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles m_tbEdit.Event_Navigate
        ' tell the grid to navigate
        m_pnl.EditControlNavigation(m_tbEdit, m_ind, m_irowEdit, e.m_Navigation)

    End Sub
#End Region

#Region "Selection, Cell Text, Background Color"

#Region "Margins"
    ' get/set gap between left edge of cell and worst case left edge of control
    Friend Property p_iCellLeftMargin() As Integer
        Get
            ' if the size is negative default to the panels left Margin, else use the user set value
            If m_iLeftMargin < 0 Then Return m_pnl.m_iCellLeftMargin

            ' A negative margin defers to the grid's margin. Zero is an explicit zero margin.
            Return m_iLeftMargin
        End Get

        Set(ByVal Value As Integer)
            ' negative values mean default to pnl value, positive values are user set
            m_iLeftMargin = Value
        End Set
    End Property
    ' negative values means default to pnl value, non negative values are what was explicitly set
    Friend m_iLeftMargin As Integer = -1

    ' get/set right edge of cell and worst case right edge of control. since signle line and single format, right is used by both 
    ' ex: there is no differnce between set right margin and set right align, both use p_ilocktextrigt
    Friend ReadOnly Property p_iCellRightMargin() As Integer
        Get
            Return m_pnl.m_iCellRightMargin
        End Get
    End Property

    ' get/set gap between top edge of cell and worst case top edge of control
    Friend ReadOnly Property p_iCellTopMargin() As Integer
        Get
            ' Top and bottom margins are fixed at 2 pixels and cannot be set per column.
            Return 2
        End Get
    End Property

    ' get/set gap between bottom edge of cell and worst case bottom edge of control
    Friend ReadOnly Property p_iCellBottomMargin() As Integer
        Get
            Return 2
        End Get
    End Property
#End Region

    ' font: Defauts to the base font of the panel, but can be set locally if its selected
    Friend ReadOnly Property p_font() As Font
        Get
            ' Always the grid's font. The column keeps no font of its own.
            Return m_pnl.Font
        End Get
    End Property

    ' get background color
    Friend ReadOnly Property p_iCellBkColor() As System.Drawing.Color
        Get
            ' if tye color is empty then we have no color so ask the grid for what the color should be
            If p_bBkColorInherited Then Return m_pnl.p_DefaultColBkColor

            ' we have a back color of our own, use it!
            Return m_colorBk
        End Get
    End Property

    ' get/set width of column (implemented in derived types only)
    Default Public Property p_iWidth(ByVal WidthType As EWidthType) As Integer
        Get
            ' if we are minimized, then we have no real width
            If p_bIsMinized And (WidthType = EWidthType.Aparrant) Then Return 0

            ' else determine what our width is based on user set size or default size
            If m_iWidth < 10 Then Return 10

            ' An Aparrant width of a minimized column is 0, while Current ignores minimizing.
            ' Stored widths under 10 read as 10. Example: m_iWidth 4 reads as 10, but 4 stays
            ' stored.
            Return m_iWidth
        End Get

        Set(ByVal Value As Integer)
            ' The value is stored unclamped. The 10-pixel floor applies only when reading.
            m_iWidth = Value
        End Set
    End Property

#End Region

#Region "Set Pnl Link Evant Rep Remove Set Win Name"

    Private Sub SetBtnSorterName()
        If Not m_sWinName Is Nothing And Not (m_btnSorter Is Nothing) Then
            m_btnSorter.SetWinName(m_sWinName & ".Sort")
        End If
    End Sub

    ' this should be used aonly for initialization, clients should use the set cell as it deals with the call to Col.SetCellValue
    Friend Sub SetGridAndColEventRep(ByVal gridParent As WGrid, ByVal ColEventRep As CColEventRep)

        ' remember my parent grid
        m_pnl = gridParent

        ' A sorter is created only when the descriptor has the Header_Sort flag. Otherwise
        ' m_btnSorter stays Nothing.
        If gIsSet(m_columndesc.m_flags, EColDescFlags.SortButton) Then
            'Name the column's sorter (if the column has a sorter) 
            m_btnSorter = New CBtn_Sort

            ' set the window name of the sorter
            SetBtnSorterName()

            ' we have no back color of our own, tell the sort to use the color passed in from the grid
            m_btnSorter.BackColor = GetBackgroundColor()

            ' add the sorter to the parent's controls
            gridParent.Controls.Add(m_btnSorter)

        End If

        ' cache listener to many columns, one for each column
        m_ColEventRep = ColEventRep
    End Sub


#End Region

#Region "Edit, Movements and navigation"

    Friend m_ind As Integer
    Friend m_tag As Object

    ' a cell can have a edit control in it if it is being edited.All of these fields hold copies of the information needed to know if that control is present
    ' that way if we think we have one, but we do not, it can be detected and cleared before it gets used.If the dimensions of the control do not match that of the cell, it is chnaged
    ' if the cell is invalidated during an edit,  we remove tand reput the edit control , this is done if eth cell is ever invalidated.
    ''' <summary>
    ''' controls editing the cell
    ''' </summary>

    ' the row being edited  (-1 if not in eidt)
    Friend m_irowEdit As Integer

    ' stratus results from attempt to start and edit
    Friend Enum EStartEditResult
        NotEditable ' value does not permit editing
        PriorToViewableRow 'row exist in table, but not view
        EditHasBeenStarted ' an edit was sucessfully started
    End Enum

    Friend Enum EWidthType
        Actual
        Aparrant
    End Enum

#End Region

End Class

End Namespace
