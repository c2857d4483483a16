' Shows a name label and a hint label around a body control, and lays them out either vertically
' (name, then hint, then body) or horizontally (name, body, hint) across one row. The user can
' edit either text in place: the label is swapped for an editor built on first use, and the
' editor's Validating and Validated events pass the new text through overridable hooks before the
' label comes back. Layout is carried by m_iTopEdge. Each reformat sets it to -1 so p_TopEdge
' falls back to the base value, then moves it below each row it places, so later steps read the
' lowered edge. Derived classes change behaviour through the empty overridable hooks, and test
' scripts read and name the child controls through DoAct and SetWinName.
Imports System.ComponentModel
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.UI_General
Imports TestScript
Imports IXTETO.Store

Namespace UI_Page
    ''' <summary>
    ''' Owns the two labels, the lazily built editors, an optional icon drawn from an ImageList, and
    ''' a set of flat buttons placed on the name row.
    ''' </summary>
    Friend Class CNamed
        Inherits CMargined
        Implements INamed

        'Used for the event raised by template elements when the user selects a text section.
        Friend Event Event_Link As EventType_Link
        ''' <summary>
        ''' Lazily built editors replace these labels while an edit is in progress. The labels hold
        ''' the stored text: p_sHint and p_sLabel read straight from them.
        ''' </summary>
        Friend WithEvents c_lblHint As New WLabel
        Friend WithEvents c_lblName As New WLabel

        Dim m_iGutter As Integer = 2

        ''' <summary>
        ''' Layout cursor. -1 means p_TopEdge returns the base class value. Any other value is the
        ''' top of the next free row, set by the last reformat step that placed something.
        ''' </summary>
        Friend m_iTopEdge As Integer = -1
        Private WithEvents c_tbName As CText
        Public bool_namre_temp_zu_Weg_Lasse_In_Connect_To_Label As Boolean
        Dim m_bNameEditInProgress As Boolean = False
        Private WithEvents c_rteHint As CTextBox
        Dim m_bHintEditInProgress As Boolean = False
        Dim m_HintFontMultiplier As Double = 1
        Dim m_bIsNameVisible As Boolean = True
        Dim m_bIsHintVisible As Boolean = True
        ''' <summary>
        ''' When True, an empty hint takes no row in the vertical layout, and p_sHint reports
        ''' changes between empty and non-empty through OnHintVisibilityChanged.
        ''' </summary>
        Friend m_bHideTopHintWhenEmpty As Boolean = False

#Region "Property: p_bHideTopHintWhenEmpty"
        '******************************************************************************
        'Desc: Gets or sets m_bHideTopHintWhenEmpty.
        '******************************************************************************
        Friend Property p_bHideTopHintWhenEmpty() As Boolean
            Get
                Return m_bHideTopHintWhenEmpty
            End Get
            Set(ByVal bHide As Boolean)
                m_bHideTopHintWhenEmpty = bHide
            End Set
        End Property
#End Region

        Private m_bSingleLineName As Boolean = False

#Region "Property: p_bSingleLineName"
        Public Property p_bSingleLineName() As Boolean
            Get
                Return m_bSingleLineName
            End Get
            Set(ByVal bSingleLineName As Boolean)
                m_bSingleLineName = bSingleLineName
                'since the label is where the name is displayed, we push the singleLine state down to 'label'
                c_lblName.p_bSingleLine = bSingleLineName
            End Set
        End Property
#End Region


#Region "Buttons"
        Dim m_bControlsHidden As Boolean = False

        ''' <summary>
        ''' Reads from the store given to the constructor, so it is available as soon as the control
        ''' exists.
        ''' </summary>
        Public ReadOnly Property p_db() As CDataBase
            Get
                Return m_store.p_db
            End Get
        End Property

        ''' <summary>
        ''' The button is both a child control and a member of m_zButtons. ReformatNameToTop lines
        ''' the buttons up from the right end of the name row, and SetWinName names each one after
        ''' its text.
        ''' </summary>
        Friend Function AddNameButton(ByVal sButton As String, ByVal iWidth As Integer, ByVal colorBtn As Color) As CFlatButton
            Dim b As New CFlatButton(sButton, colorBtn, iWidth, "", 0)
            Controls.Add(b)
            m_zButtons.Add(b)
            Return b
        End Function

#End Region
        ''' <summary>
        ''' -1 means no icon. Layout reserves icon space for any index of 0 or more once an
        ''' ImageList is set.
        ''' </summary>
        Private m_bmiIcon As Integer = -1
        Private m_sizeIcon As New Size
        Private m_rectIcon As Rectangle
        Friend m_ImageList As ImageList
        Friend m_zButtons As New Collection
        Public Overridable ReadOnly Property p_bmiIcon() As Integer
            Get
                Return m_bmiIcon
            End Get
        End Property

        ''' <summary>
        ''' The size is stored, not taken from the images, so ReformatNameToTop and
        ''' ReformatHorizontalNameBodyHint scale the drawn image into m_rectIcon at this size.
        ''' </summary>
        Public Sub SetIcon(ByVal ImageList As ImageList, ByVal bmiIcon As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer)
            m_ImageList = ImageList
            m_sizeIcon = New Size(iWidth, iHeight)
            SetIconIndex(bmiIcon)
        End Sub

        ''' <summary>
        ''' Invalidates the rectangle from the last layout. When no icon was laid out, that
        ''' rectangle is parked at X = -10000, so nothing visible is repainted.
        ''' </summary>
        Public Sub SetIconIndex(ByVal bmiIcon As Integer)
            m_bmiIcon = bmiIcon
            Invalidate(m_rectIcon)
        End Sub


        ''' <summary>
        ''' Draws only for indexes from 1 to Images.Count - 1. The nested If keeps Images.Count from
        ''' being read when no ImageList is set.
        ''' </summary>
        Public Sub DrawIcon(ByVal g As Graphics)
            If p_bmiIcon <> 0 And m_ImageList IsNot Nothing And p_bmiIcon >= 0 Then
                If p_bmiIcon < m_ImageList.Images.Count Then
                    g.DrawImage(m_ImageList.Images(p_bmiIcon), m_rectIcon)
                End If
            End If
        End Sub


        Protected Overrides Sub Draw(ByVal g As System.Drawing.Graphics)
            MyBase.Draw(g)

            DrawIcon(g)
        End Sub


        ''' <summary>
        ''' Changing this reformats at once, because both horizontal layouts read it to decide
        ''' whether the name, the hint and the body are placed or parked off screen.
        ''' </summary>
        Protected Overridable Property p_bControlsHidden() As Boolean
            Get
                Return m_bControlsHidden
            End Get
            Set(ByVal Value As Boolean)
                m_bControlsHidden = Value
                Reformat()
            End Set
        End Property
#Region "Win Testing"
        ''' <summary>
        ''' Test-script entry. "CheckState" returns an empty string and passes the serialized
        ''' snapshot back through bufferAck. Every other action goes to the base class.
        ''' </summary>
        Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck() As Byte) As String
            Select Case idAct
                Case "CheckState"
                    Dim state As CCheckState = MakeCheckState()
                    bufferAck = state.MakeBuffer
                    Return ""
            End Select
            Return MyBase.DoAct(idAct, arg, bufferAck)
        End Function

        ''' <summary>
        ''' The snapshot is named "Named" and gets one sub-state for each non-empty text, name first
        ''' and then hint. Both use 0 as the second argument, so an empty name and hint give a state
        ''' with no sub-states.
        ''' </summary>
        Friend Overridable Function MakeCheckState() As TestScript.CCheckState
            Dim state As New TestScript.CCheckState("Named", Nothing)
            If c_lblName.Text <> "" Then
                state.AddSubState(c_lblName.Text, 0)
            End If
            If c_lblHint.Text <> "" Then
                state.AddSubState(c_lblHint.Text, 0)
            End If
            Return state
        End Function

#End Region
        ''' <summary>
        ''' The editor is built only once and then reused. Its text is reloaded from p_sHint on
        ''' every start, so an edit abandoned earlier does not leak in. The in-progress flag makes
        ''' the layout methods position c_rteHint instead of the label.
        ''' </summary>
        Protected Sub Start_HintEdit()
            c_lblHint.Visible = False
            If c_rteHint Is Nothing Then
                c_rteHint = New CTextBox(BorderStyle.None)
                c_rteHint.p_BorderStyle = BorderStyle.None
                c_rteHint.p_AutoSize = False
                EnsureNameAndHintEditWinNames()
                Controls.Add(c_rteHint)
            End If
            c_rteHint.Visible = True
            c_rteHint.Text = p_sHint

            m_bHintEditInProgress = True
            Event_MightNeedResize()

            FocusOn(c_rteHint)
        End Sub

        Private Sub c_rteHint_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles c_rteHint.Validating
        End Sub

        ''' <summary>
        ''' Writing through p_sHint means OnHintChanged and OnHintVisibilityChanged fire only when
        ''' the text really changed. OnNameOrHintChangedByUserEdit fires in every case.
        ''' </summary>
        Protected Overridable Function Event_HintValidated_val(ByVal sHint As String) As EOpenResult
            p_sHint = sHint
            OnNameOrHintChangedByUserEdit()
        End Function

        ''' <summary>
        ''' An override that returns Disconnected keeps the editor visible and the edit flag set, so
        ''' the label does not come back.
        ''' </summary>
        Private Sub c_rteHint_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rteHint.Validated
            If Event_HintValidated_val(c_rteHint.Text) <> EOpenResult.Disconnected Then
                c_rteHint.Visible = False
                c_lblHint.Visible = True
                m_bHintEditInProgress = False
                Event_MightNeedResize()
            End If
        End Sub

        Protected Overridable Function IsPotentialLabelVallid(ByVal sName As String) As String
            Return ""
        End Function

        Friend Overridable Sub OnNameOrHintChangedByUserEdit()
        End Sub

        ''' <summary>
        ''' Runs the two label checks in turn; the second runs only if the first returns no message.
        ''' When the message box's OK is chosen, the Validating event is cancelled so focus stays in
        ''' the editor. Cancel puts the current label text back into the editor and lets validation
        ''' go on. This base version always returns True.
        ''' </summary>
        Protected Overridable Overloads Function Event_ValidatingName(ByVal sName As String, ByVal e As CancelEventArgs) As Boolean
            Dim bReturnVal As Boolean = True

            '7/28/05: To allow for DeleteText to be SHIFT-Delete, we will now call into Event_ValidateName
            '         even when no change was made.  If the name is blank because we have deleted the label
            '         then we should allow that and the proper screen can enforce if it has something to say
            '         about blank labels.
            If Not e.Cancel Then
                ' A blank name is still checked here, so a deleted label goes through the same
                ' checks as an edited one.
                Dim sDisplayMessage As String = IsLabelValid(c_tbName.Text)

                If sDisplayMessage = "" Then
                    sDisplayMessage = IsPotentialLabelVallid(c_tbName.Text)
                End If

                Dim bAlert As Boolean = True
                If sDisplayMessage <> "" Then
                    If MyMsgBox(sDisplayMessage, MsgBoxStyle.OkCancel, "Error Editing Name", Nothing) = MsgBoxResult.Cancel Then
                        c_tbName.Text = p_sLabel
                    Else
                        e.Cancel = True
                    End If
                End If
            End If

            Return bReturnVal
        End Function

        ''' <summary>
        ''' The revert here happens only when an override of Event_ValidatingName returns False.
        ''' </summary>
        Private Sub c_tbName_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles c_tbName.Validating
            If Not Event_ValidatingName(c_tbName.Text, e) Then
                c_tbName.Text = p_sLabel
            End If
        End Sub

        ''' <summary>
        ''' Child names are built by appending to this control's name: ".name", ".hint",
        ''' ".NameEdit", ".HintEdit", and "." plus each button's text.
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_lblName.SetWinName(p_sWinName & ".name")
            c_lblHint.SetWinName(p_sWinName & ".hint")
            EnsureNameAndHintEditWinNames()

            For Each b As CFlatButton In m_zButtons
                b.SetWinName(sWinName & "." & b.Text)
            Next
        End Sub

        ''' <summary>
        ''' The editors are checked for Nothing because they exist only after the first edit has
        ''' started.
        ''' </summary>
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_lblName.ClearWinName()
            c_lblHint.ClearWinName()
            If c_tbName IsNot Nothing Then
                c_tbName.ClearWinName()
            End If
            If c_rteHint IsNot Nothing Then
                c_rteHint.ClearWinName()
            End If

            For Each b As CFlatButton In m_zButtons
                b.ClearWinName()
            Next
        End Sub

        ''' <summary>
        ''' Also called when an editor is first built, so an editor created after SetWinName still
        ''' gets its name. An editor that already has a name keeps it.
        ''' </summary>
        Public Sub EnsureNameAndHintEditWinNames()
            If p_sWinName IsNot Nothing Then
                If c_tbName IsNot Nothing AndAlso c_tbName.p_sWinName Is Nothing Then
                    c_tbName.SetWinName(p_sWinName & ".NameEdit")
                End If
                If c_rteHint IsNot Nothing AndAlso c_rteHint.p_sWinName Is Nothing Then
                    c_rteHint.SetWinName(p_sWinName & ".HintEdit")
                End If
            End If
        End Sub

        ''' <summary>
        ''' The editor copies the label's font so the text does not jump in size when it swaps.
        ''' Focus is set before the caret is moved to the end of the text, with no selection.
        ''' </summary>
        Protected Sub StartNameEddit()
            c_lblName.Visible = False
            If c_tbName Is Nothing Then
                c_tbName = New CText()
                c_tbName.BackColor = Color.Empty
                c_tbName.Font = c_lblName.Font
                EnsureNameAndHintEditWinNames()
                c_tbName.BorderStyle = BorderStyle.None
                Controls.Add(c_tbName)
            End If
            c_tbName.Visible = True
            c_tbName.Text = p_sLabel

            m_bNameEditInProgress = True
            Event_MightNeedResize()
            FocusOn(c_tbName)
            c_tbName.SelectionStart = c_tbName.Text.Length()
            c_tbName.SelectionLength = 0
        End Sub

        ''' <summary>
        ''' Called whenever an edit starts or ends, because the editor's height can differ from the
        ''' label's and the layout may need to grow or shrink.
        ''' </summary>
        Overridable Sub Event_MightNeedResize()
        End Sub

        ''' <summary>
        ''' Reads the editor directly rather than sName. SetLabel fires OnLabelChanged only if the
        ''' text changed.
        ''' </summary>
        Protected Overridable Function Event_NameValidated_val(ByVal sName As String) As EOpenResult
            SetLabel(c_tbName.Text)
            OnNameOrHintChangedByUserEdit()
            Return EOpenResult.OK
        End Function

        ''' <summary>
        ''' As with the hint, a Disconnected result leaves the editor showing and the name edit flag
        ''' set.
        ''' </summary>
        Private Sub c_tbName_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tbName.Validated
            If Event_NameValidated_val(c_tbName.Text) <> EOpenResult.Disconnected Then
                c_tbName.Visible = False
                c_lblName.Visible = True
                m_bNameEditInProgress = False
                Event_MightNeedResize()
            End If
        End Sub

        Protected Overridable Sub Event_c_lblName_Click(ByVal e As System.EventArgs)
        End Sub
        ''' <summary>
        ''' The handlers below only forward label and editor events to overridable hooks. Derived
        ''' classes override the Event_ methods instead of handling the controls themselves.
        ''' </summary>
        Protected Sub c_lblName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lblName.Click
            Event_c_lblName_Click(e)
        End Sub

        Protected Overridable Sub Event_c_lblHint_Click(ByVal e As System.EventArgs)
        End Sub
        Protected Sub c_lblHint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lblHint.Click
            Event_c_lblHint_Click(e)
        End Sub

        Friend Property p_sHint() As String
            Get
                Return c_lblHint.Text
            End Get
            Set(ByVal sHint As String)
                ' Example with p_bHideTopHintWhenEmpty set: going from "" to "Note" compares True
                ' with False, so OnHintVisibilityChanged fires. Going from "A" to "B" compares
                ' False with False, so it does not fire.
                If c_lblHint.Text <> sHint Then
                    Dim bVisibilityChanged As Boolean = False
                    If p_bHideTopHintWhenEmpty Then
                        bVisibilityChanged = (p_sHint = "") <> (sHint = "")
                    End If
                    c_lblHint.Text = sHint
                    OnHintChanged()
                    If bVisibilityChanged Then
                        OnHintVisibilityChanged()
                    End If
                End If
            End Set
        End Property

        Overridable Sub OnHintVisibilityChanged()
        End Sub

        Friend ReadOnly Property p_sLabel() As String Implements INamed.p_sLabel
            Get
                Return c_lblName.Text
            End Get
        End Property

        ''' <summary>
        ''' A setter that repeats the current text is ignored, so OnLabelChanged marks real changes
        ''' only.
        ''' </summary>
        Friend Sub SetLabel(ByVal sLabel As String)
            If c_lblName.Text <> sLabel Then
                c_lblName.Text = sLabel
                OnLabelChanged()
            End If
        End Sub

        'Added this function to preserve the rendering DrawStringA, which antialiases the text
        Sub RenderNameAndHint(ByVal g As Graphics, ByVal offset As EOffset)
            ' With EOffset.Location, the graphics are shifted by this control's position so that
            ' the labels, which render relative to their own location, land correctly. The
            ' matching negative shift afterwards restores the caller's transform.
            If offset = EOffset.Location Then
                g.TranslateTransform(Location.X, Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If

            'Moved here from Draw.
            If p_IsNameVisible Then
                c_lblName.Rennder(g, EOffset.Location)
            End If
            If p_IsHintVisible Then
                c_lblHint.Rennder(g, EOffset.Location)
            End If

            If offset = EOffset.Location Then
                g.TranslateTransform(-Location.X, -Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If
        End Sub

        Friend Overridable Sub OnLabelChanged()
        End Sub

        Friend Overridable Sub OnHintChanged()
        End Sub

        ''' <summary>
        ''' Unlike p_sHint, this setter skips the change check and neither OnHintChanged nor
        ''' OnHintVisibilityChanged fires.
        ''' </summary>
        Friend Property p_Hint() As String
            Get
                Return c_lblHint.Text
            End Get
            Set(ByVal value As String)
                'this is here for backwards compatibility only
                c_lblHint.Text = value
            End Set
        End Property
        ''' <summary>
        ''' Every reformat routine sets m_iTopEdge back to -1 first, so a value set here lasts only
        ''' until the next layout pass.
        ''' </summary>
        Friend Sub SetTopEdge(ByVal iTop As Integer)
            m_iTopEdge = iTop
        End Sub

#Region "Setting Positions / Extents"


#Region "Basic Positions"


        ''' <summary>
        ''' Fills from the top-left free corner down to the bottom edge. With p_TopEdge at 40 and
        ''' p_BottomEdge at 300, the control is 260 high and p_HGap wide.
        ''' </summary>
        Protected Sub SetToRemainingPage(ByVal c As Control)
            SetToTopLeft(c)
            c.Width = p_HGap
            c.Height = p_BottomEdge - c.Top
        End Sub

        Protected Sub SetToTopLeft(ByVal c As Control)
            c.Location = New System.Drawing.Point(p_LeftEdge, p_TopEdge)
        End Sub
#End Region


#End Region

#Region "Structural: I want to work on this"
#Region "Constructor"
        ''' <summary>
        ''' The name font size is CInt(Font.Size * multiplier). With an 8.25 point font and a
        ''' multiplier of 1.5 that is CInt(12.375) = 12, and even with a multiplier of 1 it becomes
        ''' CInt(8.25) = 8.
        ''' </summary>
        Public Sub New(ByVal store As CStore, Optional ByVal NameFontMultiplier As Double = 1, _
            Optional ByVal NameFontStyle As FontStyle = FontStyle.Regular)
            m_store = store
            Controls.Add(c_lblName)
            c_lblName.Font = New System.Drawing.Font(Me.Font.FontFamily, CInt(Font.Size * NameFontMultiplier), NameFontStyle, Font.Unit)
            c_lblHint.Font = New Drawing.Font(Font, Drawing.FontStyle.Regular)
            Controls.Add(c_lblHint)
            c_lblHint.p_bTexdAntiAliased = True
            c_lblName.p_bTexdAntiAliased = True
        End Sub
#End Region

#Region "Configuration"

        ''' <summary>
        ''' OnHintChanged is raised after the font changes so overrides can re-measure the hint. The
        ''' size rounds the same way as the name font in the constructor.
        ''' </summary>
        Public Sub SetHintFont(ByVal dblMultiplier As Double, ByVal HintFontStyle As FontStyle)
            m_HintFontMultiplier = dblMultiplier
            c_lblHint.Font = New System.Drawing.Font(Me.Font.FontFamily, CInt(Font.Size * m_HintFontMultiplier), HintFontStyle, Font.Unit)
            OnHintChanged()
        End Sub

#End Region

#Region "Name Right Limiting"
        Private m_controlNameRightLimit As System.Windows.Forms.Control

        ''' <summary>
        ''' The -1 sentinel lets each layout pass start from the base class top edge before it moves
        ''' the cursor down row by row.
        ''' </summary>
        Public Overrides ReadOnly Property p_TopEdge() As Integer
            Get
                If m_iTopEdge = -1 Then Return MyBase.p_TopEdge
                Return m_iTopEdge
            End Get
        End Property
        Public ReadOnly Property p_bIsNameRightLimited() As Boolean
            Get
                Return Not m_controlNameRightLimit Is Nothing
            End Get
        End Property

        Public Sub SetNameRightLimitControl(ByVal c As Control)
            m_controlNameRightLimit = c
        End Sub

        ''' <summary>
        ''' The name row ends at the left side of the limiting control when one is set, so the name
        ''' stops short of that control. Otherwise it runs to p_RightEdge.
        ''' </summary>
        Public Overridable ReadOnly Property p_iNameRightLimit() As Integer
            Get
                If m_controlNameRightLimit IsNot Nothing Then
                    Return m_controlNameRightLimit.Left
                End If
                Return p_RightEdge
            End Get
        End Property



#End Region


#Region "Icon Size and Size of Controls used in 'Formats'"
        ''' <summary>
        ''' Buttons are placed from right to left, each 4 pixels apart. With a limit of 300 and
        ''' buttons 40 and 30 wide, they land at 256 and 222, leaving the name 218 - p_LeftEdge
        ''' wide. The icon width plus 2 is then taken off. The return value is that width, which the
        ''' hint row reuses.
        ''' </summary>
        Protected Function ReformatNameToTop() As Integer
            m_iTopEdge = -1
            Dim iNameRightAccum As Integer = p_iNameRightLimit - 4

            'Draw and position buttons
            Dim btn As CFlatButton
            For Each btn In m_zButtons
                btn.Top = Me.p_TopEdge + 4
                btn.Left = iNameRightAccum - btn.Width
                iNameRightAccum -= btn.Width + 4
            Next
            Dim iNameWidth_horz As Integer = iNameRightAccum - p_LeftEdge

            'Get width of icon at the left
            m_rectIcon.Height = 0
            m_rectIcon.Width = 0
            m_rectIcon.X = -10000
            If m_bIsNameVisible Then
                If (p_bmiIcon >= 0 And (Not m_ImageList Is Nothing)) Then
                    m_rectIcon.Size = m_sizeIcon
                    iNameWidth_horz -= (m_rectIcon.Width + 2)
                End If

                Dim iTextLeft = p_LeftEdge
                If m_rectIcon.Height <> 0 Then
                    iTextLeft += m_rectIcon.Width + 2
                    m_rectIcon.X = p_LeftEdge 'do this so that we can innvalidate it.
                End If

                If m_bNameEditInProgress Then
                    c_tbName.Location = New System.Drawing.Point(iTextLeft, p_TopEdge)
                    c_tbName.Width = iNameWidth_horz
                    ' Centres the icon on the row. With a row 20 high and a 16-high icon, Y is
                    ' p_TopEdge + 2.
                    m_rectIcon.Y = p_TopEdge + (c_tbName.Height - m_rectIcon.Height) / 2
                    m_iTopEdge = btm(c_tbName) + 2

                Else
                    c_lblName.Location = New System.Drawing.Point(iTextLeft, p_TopEdge)
                    c_lblName.Width = iNameWidth_horz
                    c_lblName.Height = c_lblName.p_iPreferredHeight

                    m_rectIcon.Y = p_TopEdge + (c_lblName.Height - m_rectIcon.Height) / 2
                    ' An empty name does not move the cursor, so the hint or body takes the name's
                    ' row. While editing, the cursor always moves below the editor.
                    If p_sLabel <> "" Then
                        m_iTopEdge = (c_lblName.Bottom + 2)
                        c_lblName.Visible = True
                    Else
                        c_lblName.Visible = False
                    End If
                End If
            End If

            Return iNameWidth_horz
        End Function

        ''' <summary>
        ''' Returns the base top edge and leaves the cursor cleared.
        ''' </summary>
        Protected Function ResetTopEdge() As Integer
            m_iTopEdge = -1
            Return p_TopEdge
        End Function

        Public ReadOnly Property p_bIsHintVisibleInVerticalFormat() As Boolean
            Get
                ' The hint needs a row if it is enabled and either has text or empty hints are not
                ' hidden.
                Return (m_bIsHintVisible And (c_lblHint.Text <> "" Or Not m_bHideTopHintWhenEmpty))
            End Get
        End Property

        ''' <summary>
        ''' The name goes first, so the p_TopEdge read below is already under the name row. The hint
        ''' is indented past the icon whenever an icon is configured, even when the name is hidden,
        ''' and it takes the width returned for the name row.
        ''' </summary>
        Protected Sub ReformatHintAndNameToTop()
            m_iTopEdge = -1
            Dim iNameWidth_horz As Integer = ReformatNameToTop()
            If p_bIsHintVisibleInVerticalFormat Then
                c_lblHint.Visible = True
                Dim iHintLeft As Integer = p_LeftEdge
                If (p_bmiIcon >= 0 And (Not m_ImageList Is Nothing)) Then
                    iHintLeft += m_sizeIcon.Width + 2
                End If
                If m_bHintEditInProgress Then
                    c_rteHint.Location = New System.Drawing.Point(iHintLeft, p_TopEdge)
                    c_rteHint.Width = iNameWidth_horz
                    c_rteHint.Height = c_rteHint.p_iPreferredHeight
                    m_iTopEdge = btm(c_rteHint) + 2
                Else
                    c_lblHint.Location = New System.Drawing.Point(iHintLeft, p_TopEdge)
                    c_lblHint.Width = iNameWidth_horz
                    c_lblHint.Height = c_lblHint.p_iPreferredHeight
                    m_iTopEdge = btm(c_lblHint) + 2
                End If
            Else
                c_lblHint.Visible = False
            End If
        End Sub

#End Region
#End Region


#Region "Name Hint Vertical Reformats"

        ''' <summary>
        ''' The control's height becomes the space above the body, the bottom gap, and the body's
        ''' own height.
        ''' </summary>
        Friend Sub SetHeightToAccomodateVerticallyAllignedBody(ByVal cBody As Control)
            m_iTopEdge = -1
            ReformatHintAndNameToTop()
            Height = p_TopEdge + p_BottomGap + cBody.Height
        End Sub

        ''' <summary>
        ''' Width and WidthOnly share the value 1, and WidthAndHeight is 3, the two flags combined.
        ''' The layout code compares only against WidthAndHeight.
        ''' </summary>
        Enum EBodyResize
            None = 0

            Width = 1
            WidthOnly = 1

            Height = 2

            WidthAndHeight = 3
        End Enum

        '01 34 42 43
        '00 02 22 24
        Protected Function ReformatVerticalNameBodyHint(ByVal cBody As Control, _
                                                        ByVal BodyResize As EBodyResize _
                                                                ) As Integer
            ' The body starts under the name and hint rows and always takes the full p_HGap width.
            ' With WidthAndHeight it fills the remaining height, but never less than one font
            ' line: with Height 200, a bottom gap of 10 and a body top of 60, it is 130 high. The
            ' return is the body bottom plus the bottom gap.
            m_iTopEdge = -1

            ReformatHintAndNameToTop()

            cBody.Top = p_TopEdge
            cBody.Left = p_LeftEdge

            Dim BodyRect As Rectangle
            Dim iBottomGap As Integer
            With BodyRect
                .Width = p_HGap
                .Height = cBody.Height
                iBottomGap = p_BottomGap
                If BodyResize = EBodyResize.WidthAndHeight Then
                    .Height = Height - iBottomGap - cBody.Top
                    If .Height < Font.Height Then .Height = Font.Height
                End If

                cBody.Size = .Size
            End With

            m_iTopEdge = btm(cBody)
            Return btm(cBody) + iBottomGap
        End Function
#End Region

#Region "Name Hint Horizontal Reformats"


        ''' <summary>
        ''' These setters change label visibility at once, but a later reformat can set label
        ''' visibility again from its own rules.
        ''' </summary>
        Friend Property p_IsHintVisible() As Boolean
            Get
                Return m_bIsHintVisible
            End Get
            Set(ByVal Value As Boolean)
                m_bIsHintVisible = Value
                c_lblHint.Visible = Value
            End Set
        End Property

        Friend Property p_IsNameVisible() As Boolean
            Get
                Return m_bIsNameVisible
            End Get
            Set(ByVal Value As Boolean)
                m_bIsNameVisible = Value
                c_lblName.Visible = Value
            End Set
        End Property
        ''' <summary>
        ''' Centres the name in p_VGap. With a gap of 30 and a label 18 high, the label sits 6
        ''' pixels below p_TopEdge.
        ''' </summary>
        Protected Sub VerticallyCentrallizeName()
            'We think that Center will look better in templates than bottom so we changed the code to reflect that.
            c_lblName.Top = p_TopEdge + (p_VGap - c_lblName.Height) / 2
        End Sub

        Public ReadOnly Property p_bIsNameShowing() As Boolean
            Get
                'NOTE: m_bControlsHidden causes Edit box to show up on horizontal formating
                Return m_bIsNameVisible And Not m_bControlsHidden
            End Get
        End Property

        ''' <summary>
        ''' Both showing flags also require the controls not to be hidden, so p_bControlsHidden
        ''' removes the name and the hint from the horizontal layouts.
        ''' </summary>
        Public ReadOnly Property p_bIsHintShowing() As Boolean
            Get
                Return m_bIsHintVisible And Not m_bControlsHidden
            End Get
        End Property

#Region "Horizonatal: Name Hint"

        ''' <summary>
        ''' Returns the free width between the name and the hint. With iNameRight 120 and iHintLeft
        ''' 300, 180 pixels remain for a body.
        ''' </summary>
        Protected Function ReformatHorizontalNameAndHint(ByVal iNameRight As Integer, ByVal iHintLeft As Integer) As Integer
            If p_bIsHintShowing Then
                c_lblHint.Left = iHintLeft
                c_lblHint.Top = p_TopEdge
                c_lblHint.Width = p_RightEdge - iHintLeft

            Else
                'set it off screen
                c_lblHint.Left = -1000
            End If
            If p_bIsNameShowing Then
                c_lblName.Left = p_LeftEdge
                c_lblName.Top = p_TopEdge
                c_lblName.Width = iNameRight - p_LeftEdge
            Else
                'set it off screen
                c_lblName.Left = -1000
            End If
            Return iHintLeft - iNameRight
        End Function

#End Region


#Region "Body Center"


        ''' <summary>
        ''' One row: name up to iMid - 7, body from iMid + 4, hint from iHint plus the left margin.
        ''' With iMid 150 and iHint 400 the body is 239 wide. A showing hint whose iHint is not past
        ''' iMid leaves the body width as it was, unless both values are 0. The return is base top
        ''' plus row height plus bottom gap, because p_TopEdge reads the cursor after it is set.
        ''' </summary>
        Protected Function ReformatHorizontalNameBodyHint( _
                ByVal cBody As Control, _
                ByVal iMid As Integer, _
                ByVal iHint As Integer, _
                ByVal BodyResize As EBodyResize _
            ) As Integer
            m_iTopEdge = -1

            'Get width of icon at the left
            m_rectIcon.Width = 0
            m_rectIcon.Height = 0
            m_rectIcon.X = -10000
            If (p_bmiIcon >= 0) And (Not m_ImageList Is Nothing) Then
                m_rectIcon.Size = m_sizeIcon
            End If

            Dim iHeight As Integer
            Dim rectBody As New Rectangle(cBody.Location, cBody.Size)
            With rectBody
                If p_bIsNameShowing Then
                    If m_rectIcon.Width <> 0 Then
                        c_lblName.Left = p_LeftEdge + m_rectIcon.Width + 2
                        m_rectIcon.X = p_LeftEdge
                    Else
                        c_lblName.Left = p_LeftEdge
                    End If
                Else
                    c_lblName.Left = -10000
                    m_rectIcon.X = -10000
                End If

                c_lblName.Width = iMid - 7 - c_lblName.Left
                c_lblName.Height = c_lblName.p_iPreferredHeight
                .X = iMid + 4
                If p_bIsHintShowing Then
                    If iHint > iMid Or (iHint = 0 And iMid = 0) Then
                        .Width = iHint - 7 - .X
                        c_lblHint.Left = iHint + p_iLeftMargin
                        c_lblHint.Width = p_HGap - c_lblHint.Left
                        c_lblHint.Height = c_lblHint.p_iPreferredHeight
                        If m_bHintEditInProgress Then
                            c_rteHint.Left = iHint + p_iLeftMargin
                            c_rteHint.Top = p_TopEdge
                            c_rteHint.Width = p_RightEdge - 4 - c_rteHint.Left
                            c_rteHint.Height = c_rteHint.p_iPreferredHeight
                        End If
                    End If
                Else
                    .Width = p_HGap - .X
                End If
                If m_bNameEditInProgress Then
                    c_tbName.Left = c_lblName.Left
                    c_tbName.Width = iMid - 4 - c_tbName.Left
                End If

                ' The row height starts at 1.2 font lines plus 3, so with a 13-pixel font it is
                ' 19. It is then raised to the tallest of the name or its editor, the body, and
                ' the hint or its editor.
                iHeight = (Font.Height * 1.2) + 3
                If m_bNameEditInProgress Then
                    If iHeight < c_tbName.Height Then
                        iHeight = c_tbName.Height
                    End If
                Else
                    If iHeight < c_lblName.Height Then
                        iHeight = c_lblName.Height
                    End If
                End If
                If BodyResize = EBodyResize.WidthAndHeight Then
                    .Height = p_VGap
                End If
                If iHeight < .Height Then
                    iHeight = .Height
                End If
                If p_bIsHintShowing Then
                    If m_bHintEditInProgress Then
                        If iHeight < c_rteHint.Height Then
                            iHeight = c_rteHint.Height
                        End If
                    Else
                        If iHeight < c_lblHint.Height Then
                            iHeight = c_lblHint.Height
                        End If
                    End If
                End If
                ' Each item is centred in the row. A 15-high label in a 25-high row sits 5 below
                ' p_TopEdge.
                c_lblName.Top = p_TopEdge + (iHeight - c_lblName.Height) / 2
                m_rectIcon.Y = p_TopEdge + (iHeight - m_rectIcon.Height) / 2
                .Y = p_TopEdge + (iHeight - .Height) / 2
                If p_bIsHintShowing Then
                    c_lblHint.Top = p_TopEdge + (iHeight - c_lblHint.Height) / 2
                End If
                If m_bNameEditInProgress Then
                    c_tbName.Top = p_TopEdge + (iHeight - c_tbName.Height) / 2
                End If

                ' With the controls hidden, the body is parked far to the left rather than hidden,
                ' so its size is still applied.
                If p_bControlsHidden Then .X = -10000
                cBody.Location = .Location
                cBody.Size = .Size

                m_iTopEdge = p_TopEdge + iHeight
            End With

            Return p_TopEdge + p_BottomGap
        End Function
#End Region

#End Region


#Region "Set Name to the top: name hint above from RepositionAndReformatHintToTopAndBoldyBelow"
        ''' <summary>
        ''' After the vertical layout, the control height is set to the body bottom plus the space
        ''' below the display rectangle. With Height 100, DisplayRectangle.Bottom 96 and a body
        ''' bottom of 80, that gives 84.
        ''' </summary>
        Protected Function RepositionAndReformatHintToTopAndBoldyBelow(ByVal pt As System.Drawing.Point, ByVal iWidth As Integer, ByVal cBody As Control) As Integer
            Me.Location = pt
            Me.Width = iWidth

            ReformatVerticalNameBodyHint(cBody, EBodyResize.WidthOnly)

            Me.Height = cBody.Top + cBody.Height + (Me.Height - Me.DisplayRectangle.Bottom)
            Return Me.Height
        End Function
#End Region


#Region "Strings.. Setting Name and Hint, Asking if the name is coherent and Reformating"

        ''' <summary>
        ''' Both texts are set before one Reformat, so a changed name and hint cost a single layout
        ''' pass. Each setter fires its hook only on a real change.
        ''' </summary>
        Friend Sub SetNameAndHint(ByVal sName As String, ByVal sHint As String)

            SetLabel(sName)
            p_sHint = sHint
            Reformat()
        End Sub

        Friend Overrides Sub Reformat()
            MyBase.Reformat()
        End Sub

#End Region


        'just the name. Used for template label checking.
        Public Overridable Function IsLabelValid(ByVal sLabel As String) As String
            Return ""
        End Function

        ''' <summary>
        ''' Layout runs on resize only once the control is on a form or when printing, so sizing
        ''' during construction does not trigger reformats.
        ''' </summary>
        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            MyBase.OnSizeChanged(e)
            If Me.FindForm() IsNot Nothing Or p_DisplayStyle = EDisplayStyle.Print Then
                Reformat()
            End If
        End Sub


        ''' <summary>
        ''' Forwards link events from the hint label with this control as the sender, so listeners
        ''' subscribe once per named control.
        ''' </summary>
        Friend Sub OnLink(ByVal e As CEventArgs_Link)
            RaiseEvent Event_Link(Me, e)
        End Sub

        Protected Overridable Sub Event_c_lblName_MouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        End Sub
        Protected Sub c_lblName_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles c_lblName.MouseUp
            Event_c_lblName_MouseUp(e)
        End Sub
        Protected Overridable Sub Event_c_lblHint_MouseDown(ByVal e As Windows.Forms.MouseEventArgs)
        End Sub
        Private Sub c_lblHint_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles c_lblHint.MouseDown
            Event_c_lblHint_MouseDown(e)
        End Sub

        Protected Overridable Sub Event_c_lblHint_MouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        End Sub
        Protected Sub c_lblHint_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles c_lblHint.MouseUp
            Event_c_lblHint_MouseUp(e)
        End Sub

        Protected Overridable Sub Event_c_rteHint_Event_PreferredHeightChanged(ByVal e As EventArgs)
        End Sub
        Protected Sub c_rteHint_Event_PreferredHeightChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rteHint.Event_PreferredHeightChanged
            Event_c_rteHint_Event_PreferredHeightChanged(e)
        End Sub


        Protected Overridable Sub Event_c_lblName_MouseDown(ByVal e As Windows.Forms.MouseEventArgs)
        End Sub
        Protected Sub c_lblName_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles c_lblName.MouseDown
            Event_c_lblName_MouseDown(e)
        End Sub

        Private Sub c_lblHint_Event_Link(ByVal sender As Object, ByVal e As CEventArgs_Link) Handles c_lblHint.Event_Link
            OnLink(e)
        End Sub


        Protected Overridable Sub Event_Name_DoubleClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lblName.DoubleClick
        End Sub

    End Class

End Namespace
