' Hosts one content control above a separator line and up to four buttons (OK, Cancel, Other,
' Other2) below it, placing the buttons right to left in the order held in the m_Btns slots. A
' button click raises the matching event, whose handlers write a result into the event args.
' ProcessBtnResult maps that result to a stored dialog result and raises Event_RequestClose.
' Navigation through the Enter key is recorded with g_MacroManager and can be replayed through
' DoAct. Reorganize recomputes the whole layout and runs again after size, label, hint, panel or
' button changes.
Option Strict Off

Imports System.ComponentModel
Imports System.Windows.Forms
Imports IXTETO.general
Imports IXTETO.Macro
Imports TestScript

Namespace UI_General
    Friend Class WOkCancel
        Inherits IXTETO.UI_Page.CNamed

        ''' <summary>
        ''' Raised by OnNavigate, only after the navigation has been recorded as a macro act.
        ''' </summary>
        Public Event Event_Navigate(sender As Object, e As CEventArgs_Navigate)

        Friend Event Event_Other_Click As IXTETO.general.EventType_NoArgs

        ''' <summary>
        ''' Raised only through CloseWithResult, after m_GenericDlgResult has been set, so listeners
        ''' can read p_Result when it fires.
        ''' </summary>
        Friend Event Event_RequestClose As IXTETO.general.EventType_NoArgs

        ''' <summary>
        ''' Each of these four events is raised by its OnXxx function; handlers write e.m_Result,
        ''' and ProcessBtnResult acts on that value.
        ''' </summary>
        Friend Event Event_Cancel As EventType_Cancel

        Friend Event Event_OK As EventType_OK

        Friend Event Event_Other As EventType_Other

        Friend Event Event_Other2 As EventType_Other

        ''' <summary>
        ''' Content control installed by SetPanel; DoTab returns at once while it is Nothing, and
        ''' Reorganize skips content placement.
        ''' </summary>
        Private WithEvents c_Data As Control

        ''' <summary>
        ''' Set when the panel passed to SetPanel implements IOkable; its Event_OK runs the same
        ''' OnOk path as the OK button.
        ''' </summary>
        Private WithEvents c_Okable As IOkable

        Friend WithEvents c_btnCancel As CButton
        Friend WithEvents c_btnOK As CButton
        Friend WithEvents c_lblSeparator As Label
        Friend WithEvents c_btnOther As CButton
        Friend WithEvents c_btnOther2 As CButton

        ''' <summary>
        ''' Created on the first AddHelpLink and removed again by ClearHelpLinks.
        ''' </summary>
        Private c_HelpLinksPanel As IXTETO.UI_Help.WHelpLinksPanel
        ''' <summary>
        ''' Placement mode handed to DoAutoPosition for c_Data in Reorganize.
        ''' </summary>
        Private m_AutoPosition As EAutoPosition
        ''' <summary>
        ''' Four slots (indices 0 to 3) in layout order: slot 0 is placed at the right edge, and the
        ''' first None slot ends the list.
        ''' </summary>
        Private m_Btns(3) As EGenericBtn

        ''' <summary>
        ''' Moves focus inside c_Data to the next control that has TabStop set, in TabIndex order,
        ''' wrapping from the last control to the first. If no child control has focus, nothing
        ''' happens.
        ''' </summary>
        Public Sub DoTab()

            If Me.c_Data Is Nothing Then
                Return
            End If

            Dim bf As Integer
            Dim ctl As Control
            Dim sorted As Control() = Array.CreateInstance(GetType(Control), Me.c_Data.Controls.Count)
            Dim cnt As Integer = 0
            Dim at As Integer
            Dim ifn As Integer
            Dim j, j1, k As Integer
            Dim ctlFocus As Control = Nothing

            ' Insertion sort by TabIndex: each control goes before the first already-sorted entry
            ' whose TabIndex is larger, and later entries shift up one place. Example: TabIndex
            ' values arriving as 2, 0, 1 end up ordered 0, 1, 2.
            For Each ctl In Me.c_Data.Controls
                at = cnt
                For j = 0 To (cnt - 1)
                    ' The strict comparison keeps controls with equal TabIndex in the order
                    ' Controls enumerates them.
                    If (sorted(j).TabIndex > ctl.TabIndex) Then
                        at = j
                        ' Shifts entries from the end down to the insertion point; slot cnt is
                        ' free because the array holds Count entries.
                        For j1 = cnt To (at + 1) Step -1
                            sorted(j1) = sorted(j1 - 1)
                        Next
                        Exit For
                    End If
                Next
                sorted(at) = ctl
                If IsFocused(ctl) Then
                    ctlFocus = ctl
                End If
                cnt += 1
            Next

            If (Not (ctlFocus Is Nothing)) Then
                For k = 0 To (cnt - 1)
                    If (sorted(k) Is ctlFocus) Then
                        ifn = k
                        ' Steps at most cnt times, so the search can come back to the focused
                        ' control itself. Example: with cnt = 3 and focus at index 2, the search
                        ' tries 0, 1, then 2.
                        For bf = 1 To cnt
                            ifn += 1
                            If (ifn = cnt) Then
                                ifn = 0
                            End If
                            If sorted(ifn).TabStop Then
                                FocusOn(sorted(ifn))
                                Exit For
                            End If
                        Next
                        Exit For
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Read by DoOkClicked, so a disabled OK button also blocks OK handling from that path.
        ''' </summary>
        Public ReadOnly Property p_bOkEnabled As Boolean
            Get
                Return Me.c_btnOK.Enabled
            End Get
        End Property

        ''' <summary>
        ''' The act is recorded under the window name before the event is raised, so a replay
        ''' through DoAct with "Navigate" runs this same path.
        ''' </summary>
        Protected Overridable Sub OnNavigate(ByVal NavType As ENavType)
            g_MacroManager.AddActorAct(Me.p_sWinName, "Navigate", New CActArg_Navigate(New Navigation(NavType, EQualifiers.None, Nothing)))
            RaiseEvent Event_Navigate(Me, New CEventArgs_Navigate(NavType))
        End Sub

        ''' <summary>
        ''' When True (the default), an Enter key that the base class did not consume becomes Ret
        ''' navigation.
        ''' </summary>
        Public Property p_bReturnIsOK As Boolean
            Get
                Return (Me.m_bReturnIsOK)
            End Get
            Set(value As Boolean)
                Me.m_bReturnIsOK = value
            End Set
        End Property
        Private m_bReturnIsOK As Boolean = True

        ''' <summary>
        ''' The base class gets the key first; only keys it leaves unhandled reach the Enter check
        ''' below.
        ''' </summary>
        Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
            If MyBase.ProcessDialogKey(keyData) Then
                Return True
            End If

            Dim k As Keys = keyData
            Select Case k
                Case Keys.Enter
                    If (Me.p_bReturnIsOK) Then
                        OnNavigate(ENavType.Ret)
                        Return True
                    End If

            End Select

            Return False
        End Function

        ''' <summary>
        ''' Replays recorded acts. "Navigate" casts arg with DirectCast, so an argument of another
        ''' type throws; it returns an empty acknowledgement. Any other id goes to the base class.
        ''' </summary>
        Friend Overrides Function DoAct(ByVal idAct As String, arg As CActArg, ByRef bufferAck() As Byte) As String
            Dim sAck As String = ""

            Select Case idAct
                Case "Navigate"
                    With DirectCast(arg, CActArg_Navigate)
                        OnNavigate(.m_NavType)
                    End With
                Case Else
                    sAck = MyBase.DoAct(idAct, arg, bufferAck)
            End Select

            Return sAck
        End Function

        ''' <summary>
        ''' The buttons get names derived from the window name, for example "Dlg" gives "Dlg.OK" and
        ''' "Dlg.Other2", so their acts are addressed separately.
        ''' </summary>
        Public Overrides Sub SetWinName(sWinName As String)
            MyBase.SetWinName(sWinName)
            c_btnOK.SetWinName(sWinName + ".OK")
            c_btnCancel.SetWinName(sWinName + ".Cancel")
            c_btnOther.SetWinName(sWinName + ".Other")
            c_btnOther2.SetWinName(sWinName + ".Other2")
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_btnOK.ClearWinName()
            c_btnCancel.ClearWinName()
            c_btnOther.ClearWinName()
            c_btnOther2.ClearWinName()
        End Sub

        Protected Sub OnRequestClose()
            RaiseEvent Event_RequestClose(Me, New EventArgs)
        End Sub

        ''' <summary>
        ''' A change to the hint or label can change the height of the top area, so the content and
        ''' buttons are laid out again.
        ''' </summary>
        Friend Overrides Sub OnHintChanged()
            MyBase.OnHintChanged()
            Reorganize()
        End Sub

        Friend Overrides Sub OnLabelChanged()
            MyBase.OnLabelChanged()
            Reorganize()
        End Sub


        ''' <summary>
        ''' Returns whatever m_Result holds after all Event_Cancel handlers have run; with no
        ''' handler attached it stays at the value the new args start with.
        ''' </summary>
        Friend Function OnCancel() As EEventBtnResult
            Dim e As New CEventArgs_BtnResult

            RaiseEvent Event_Cancel(Me, e)

            Return e.m_Result
        End Function

        Friend Function OnOk() As EEventBtnResult
            Dim e As New CEventArgs_BtnResult

            RaiseEvent Event_OK(Me, e)

            Return e.m_Result
        End Function

        Friend Function OnOther() As EEventBtnResult
            Dim e As New CEventArgs_BtnResult

            RaiseEvent Event_Other(Me, e)

            Return e.m_Result
        End Function

        Friend Function OnOther2() As EEventBtnResult
            Dim e As New CEventArgs_BtnResult

            RaiseEvent Event_Other2(Me, e)

            Return e.m_Result
        End Function

        ''' <summary>
        ''' Returns the same field as p_Result; it stays Cancel until CloseWithResult sets it.
        ''' </summary>
        Friend ReadOnly Property p_GenericDlgResult As EGenericDlgResult
            Get
                Return Me.m_GenericDlgResult
            End Get
        End Property
        Private m_GenericDlgResult As EGenericDlgResult = EGenericDlgResult.Cancel

        ''' <summary>
        ''' BackFinishCancel puts Finish on the OK button, Cancel on Cancel and Back on Other;
        ''' OKCancel shows OK and Cancel. Any other package goes to gStop.
        ''' </summary>
        Public Sub SetButtonPackage(ByVal ButtonPackage As IXTETO.UI_Page.EButtonPackage)
            Select Case ButtonPackage
                Case IXTETO.UI_Page.EButtonPackage.BackFinishCancel
                    SetButtons(IXTETO.UI_Page.EButtons.FinishWizard, IXTETO.UI_Page.EButtons.Cancel, IXTETO.UI_Page.EButtons.BackWizard)

                Case IXTETO.UI_Page.EButtonPackage.OKCancel
                    SetButtons(IXTETO.UI_Page.EButtons.OK, IXTETO.UI_Page.EButtons.Cancel)

                Case Else
                    gStop()
            End Select
        End Sub

        Friend ReadOnly Property p_Result As EGenericDlgResult
            Get
                Return Me.m_GenericDlgResult
            End Get
        End Property

        ''' <summary>
        ''' Builds the separator and four buttons at fixed coordinates for a 592 x 542 client area.
        ''' It then hides every button through ClearButtons, so no button shows until SetButtons or
        ''' AddButton fills a slot, and Reorganize moves everything to its real place. Each of the
        ''' two SuspendLayout calls is matched by a ResumeLayout.
        ''' </summary>
        Friend Sub New(ByVal store As IXTETO.Store.CStore, ByVal sText As String, ByVal sHint As String)
            MyBase.New(store, 1, FontStyle.Regular)

            SuspendLayout()
            Text = sText
            Dim lHeight As Integer = Font.Height
            c_lblSeparator = New System.Windows.Forms.Label
            c_btnCancel = New CButton
            c_btnOK = New CButton
            c_btnOther = New CButton
            c_btnOther2 = New CButton
            SuspendLayout()

            'c_lblSeparator
            '
            Me.c_lblSeparator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.c_lblSeparator.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            Me.c_lblSeparator.Location = New System.Drawing.Point(8, 503)
            Me.c_lblSeparator.Name = "c_lblSeparator"
            Me.c_lblSeparator.Size = New System.Drawing.Size(576, 3)
            Me.c_lblSeparator.TabIndex = 16
            Me.c_lblSeparator.Text = "Label1"
            '
            'c_btnCancel
            '
            Me.c_btnCancel.Location = New System.Drawing.Point(504, 511)
            Me.c_btnCancel.Name = "c_btnCancel"
            Me.c_btnCancel.Size = New System.Drawing.Size(80, 24)
            Me.c_btnCancel.TabIndex = 13
            Me.c_btnCancel.Text = "Cancel"
            '
            'c_btnOK
            '
            Me.c_btnOK.Location = New System.Drawing.Point(416, 511)
            Me.c_btnOK.Name = "c_btnOK"
            Me.c_btnOK.Size = New System.Drawing.Size(80, 24)
            Me.c_btnOK.TabIndex = 14
            Me.c_btnOK.Text = "OK"
            ' The OK button alone gets a bold copy of its font.
            Me.c_btnOK.Font = New System.Drawing.Font(Me.c_btnOK.Font, System.Drawing.FontStyle.Bold)

            'Me.c_btnOther
            '
            Me.c_btnOther.Location = New System.Drawing.Point(328, 512)
            Me.c_btnOther.Name = "c_btnOther"
            Me.c_btnOther.Size = New System.Drawing.Size(80, 24)
            Me.c_btnOther.TabIndex = 14
            ' This caption is only a placeholder; AddButton replaces it through SetButtonText when
            ' the button is given a slot.
            Me.c_btnOther.Text = "OK"

            'Me.c_btnOther2
            '
            Me.c_btnOther2.Location = New System.Drawing.Point(328, 512)
            Me.c_btnOther2.Name = "c_btnOther2"
            Me.c_btnOther2.Size = New System.Drawing.Size(80, 24)
            Me.c_btnOther2.TabIndex = 15
            Me.c_btnOther2.Text = "Other2"
            '
            'WGenericDlg
            '
            Me.ClientSize = New System.Drawing.Size(592, 542)
            Me.Controls.Add(Me.c_lblSeparator)
            Me.Controls.Add(Me.c_btnCancel)
            Me.Controls.Add(Me.c_btnOK)
            Me.Controls.Add(Me.c_btnOther)
            Me.Controls.Add(Me.c_btnOther2)
            Me.Name = "WGenericDlg"
            Me.Text = "WGenericManagement"
            ResumeLayout(False)

            ' Sets the caption back to sText, since the block above wrote a fixed Text.
            Text = sText
            BackColor = Global.System.Drawing.Color.Empty


            ' Passes an empty name and only the hint; the hint's visibility later decides where
            ' the content starts in Reorganize.
            SetNameAndHint("", sHint)

            ResumeLayout(False)

            Me.p_iBottomMargin = Nothing



            ' All slots are emptied and all buttons hidden before the first layout.
            ClearButtons()

            Reorganize()
        End Sub

        ''' <summary>
        ''' Creates the panel once and lays out again, so the new panel is placed under the
        ''' separator.
        ''' </summary>
        Private Sub EnsureHelpLinksPanel()
            If (Me.c_HelpLinksPanel Is Nothing) Then
                Me.c_HelpLinksPanel = New IXTETO.UI_Help.WHelpLinksPanel(Me.m_store)
                Controls.Add(c_HelpLinksPanel)
                Reorganize()
            End If
        End Sub

        Friend Sub AddHelpLink(ByVal ld As CLinkDesc)
            AddHelpLink(ld.m_sText, ld.m_sLink)
        End Sub

        Friend Sub AddHelpLink(ByVal sText As String, ByVal sLink As String)
            EnsureHelpLinksPanel()
            Me.c_HelpLinksPanel.AddHelpLink(sText, sLink)
        End Sub

        ''' <summary>
        ''' Removes the panel and drops the reference, so the next AddHelpLink creates a new, empty
        ''' panel.
        ''' </summary>
        Friend Sub ClearHelpLinks()
            If (Not (Me.c_HelpLinksPanel) Is Nothing) Then
                Controls.Remove(Me.c_HelpLinksPanel)
                Me.c_HelpLinksPanel = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Only the Enabled flags change here; slots and visibility stay as they are.
        ''' </summary>
        Friend Sub SetButtonEnableState(ByVal enabledOK As Boolean, ByVal enabledCancel As Boolean, ByVal enabledOther As Boolean, ByVal enabledOther2 As Boolean)
            Me.c_btnOK.Enabled = enabledOK
            Me.c_btnCancel.Enabled = enabledCancel
            Me.c_btnOther.Enabled = enabledOther
            Me.c_btnOther2.Enabled = enabledOther2
            Reorganize()
        End Sub


        ''' <summary>
        ''' Clears all slots, then adds Other, Cancel and OK in that order, so the slot order places
        ''' Other at the right, Cancel next and OK leftmost. Example: SetButtons(OK, Cancel) gives
        ''' m_Btns = {Cancel, OK, None, None}; Cancel sits at the right edge and OK 10 pixels to its
        ''' left.
        ''' </summary>
        Friend Sub SetButtons(ByVal eOK As IXTETO.UI_Page.EButtons, ByVal eCancel As IXTETO.UI_Page.EButtons, Optional ByVal eOther As IXTETO.UI_Page.EButtons = IXTETO.UI_Page.EButtons.Hide)
            ClearButtons()

            Dim sText As String

            sText = ""
            ' Values not listed here, including the default Hide, leave sText empty, and no Other
            ' button is added.
            Select Case eOther
                Case IXTETO.UI_Page.EButtons.OK
                    sText = "OK"

                Case IXTETO.UI_Page.EButtons.BackWizard
                    sText = "Back"

                Case IXTETO.UI_Page.EButtons.Close
                    sText = "Close"

                Case IXTETO.UI_Page.EButtons.Commit
                    sText = "Freeze"

                Case IXTETO.UI_Page.EButtons.CreateNewUser
                    sText = "New User"

                Case IXTETO.UI_Page.EButtons.ClearAll
                    sText = "Clear All"

                Case IXTETO.UI_Page.EButtons.Cancel
                    sText = "Cancel"
            End Select
            If (sText <> "") Then
                AddButton(EGenericBtn.Other, sText)
            End If


            sText = ""
            Select Case eCancel
                Case IXTETO.UI_Page.EButtons.Cancel
                    sText = "Cancel"

                Case IXTETO.UI_Page.EButtons.No
                    sText = "No"

                ' Edit, Fields, Open and Hide leave sText empty, so no Cancel button is added for
                ' them.
                Case IXTETO.UI_Page.EButtons.Edit

                Case IXTETO.UI_Page.EButtons.Fields

                Case IXTETO.UI_Page.EButtons.Open

                Case IXTETO.UI_Page.EButtons.Hide

            End Select
            If (sText <> "") Then
                AddButton(EGenericBtn.Cancel, sText)
            End If

            sText = ""
            ' Only the listed values give the OK button a caption; any other value adds no OK
            ' button.
            Select Case eOK
                Case IXTETO.UI_Page.EButtons.Yes
                    sText = "Yes"

                Case IXTETO.UI_Page.EButtons.No
                    sText = "No"

                Case IXTETO.UI_Page.EButtons.OK
                    sText = "OK"

                Case IXTETO.UI_Page.EButtons.Close
                    sText = "Close"

                Case IXTETO.UI_Page.EButtons.Commit
                    sText = "Freeze"

                Case IXTETO.UI_Page.EButtons.NextWizard
                    sText = "Next"

                Case IXTETO.UI_Page.EButtons.FinishWizard
                    sText = "Finish"

                Case IXTETO.UI_Page.EButtons.Save
                    sText = "Save"

                Case IXTETO.UI_Page.EButtons.Logon
                    sText = "Logon"
            End Select
            If (sText <> "") Then
                AddButton(EGenericBtn.OK, sText)
            End If

            Reorganize()
        End Sub

        ''' <summary>
        ''' Empties every slot and hides all four buttons; hiding Other or Other2 raises
        ''' VisibleChanged, which calls Reorganize with the slots already empty.
        ''' </summary>
        Public Sub ClearButtons()
            Me.m_Btns(0) = EGenericBtn.None
            Me.m_Btns(1) = EGenericBtn.None
            Me.m_Btns(2) = EGenericBtn.None
            Me.m_Btns(3) = EGenericBtn.None

            Me.c_btnCancel.Visible = False
            Me.c_btnOK.Visible = False
            Me.c_btnOther.Visible = False
            Me.c_btnOther2.Visible = False
        End Sub

        ''' <summary>
        ''' EGenericBtn.None matches no case, so nothing changes for it.
        ''' </summary>
        Public Sub MakeButtonVisible(ByVal GenericBtn As EGenericBtn)

            Select Case GenericBtn
                Case EGenericBtn.Cancel
                    Me.c_btnCancel.Visible = True

                Case EGenericBtn.OK
                    Me.c_btnOK.Visible = True

                Case EGenericBtn.Other
                    Me.c_btnOther.Visible = True

                Case EGenericBtn.Other2
                    Me.c_btnOther2.Visible = True
            End Select
        End Sub

        ''' <summary>
        ''' Uses the first None slot. When all four slots are full, nothing changes: the button
        ''' keeps its text and visibility.
        ''' </summary>
        Public Sub AddButton(ByVal GenericBtn As EGenericBtn, ByVal sText As String)
            For i As Integer = 0 To 3
                If (Me.m_Btns(i) = EGenericBtn.None) Then
                    Me.m_Btns(i) = GenericBtn
                    SetButtonText(GenericBtn, sText)
                    MakeButtonVisible(GenericBtn)
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes only the slot order; it changes no button's Visible flag and does not call
        ''' Reorganize.
        ''' </summary>
        Public Sub SetButtonVisibility(gb1 As EGenericBtn, Optional gb2 As EGenericBtn = EGenericBtn.None, Optional gb3 As EGenericBtn = EGenericBtn.None, Optional gb4 As EGenericBtn = EGenericBtn.None)
            Me.m_Btns(0) = gb1
            Me.m_Btns(1) = gb2
            Me.m_Btns(2) = gb3
            Me.m_Btns(3) = gb4
        End Sub

        Public Sub SetButtonText(ByVal GenericBtn As EGenericBtn, ByVal sText As String)
            Select Case GenericBtn
                Case EGenericBtn.Cancel
                    Me.c_btnCancel.Text = sText


                Case EGenericBtn.OK
                    Me.c_btnOK.Text = sText

                Case EGenericBtn.Other
                    Me.c_btnOther.Text = sText

                Case EGenericBtn.Other2
                    Me.c_btnOther2.Text = sText
            End Select
        End Sub

        ''' <summary>
        ''' Lays out the top area first, then fits c_Data between the top and 10 pixels above the
        ''' separator. It then places the slotted buttons right to left from p_RightEdge with a 10
        ''' pixel gap between them. Any help panel fills the space under the separator to the left
        ''' of the last button. Example: with p_RightEdge 584 and 80-pixel buttons, the first Left
        ''' is 504, iRight becomes 494, and the second Left is 414.
        ''' </summary>
        Friend Sub Reorganize()
            Dim iTop As Integer
            Dim iBottom As Integer
            Dim iRight As Integer

            ReformatHintAndNameToTop()

            iTop = p_iTopMargin

            If (Not (Me.c_Data Is Nothing)) Then
                If p_IsHintVisible Then
                    ' A visible hint pushes the content down to 4 pixels below the hint label.
                    iTop = Me.c_lblHint.Bottom + 4
                End If
                DoAutoPosition(Me.c_Data, m_AutoPosition, c_lblSeparator.Top - 10, iTop)
            End If

            iBottom = Me.c_lblSeparator.Bottom + 6
            iRight = Me.p_RightEdge

            For i As Integer = 0 To 3
                Select Case Me.m_Btns(i)
                    Case EGenericBtn.None
                        ' The first empty slot ends placement, so later slots are not looked at.
                        Exit For

                    Case EGenericBtn.Cancel
                        Me.c_btnCancel.Top = iBottom
                        Me.c_btnCancel.Left = iRight - c_btnCancel.Width
                        iRight = Me.c_btnCancel.Left - 10

                    Case EGenericBtn.OK
                        Me.c_btnOK.Top = iBottom
                        Me.c_btnOK.Left = iRight - c_btnOK.Width
                        iRight = Me.c_btnOK.Left - 10

                    Case EGenericBtn.Other
                        Me.c_btnOther.Top = iBottom
                        Me.c_btnOther.Left = iRight - c_btnOther.Width
                        iRight = Me.c_btnOther.Left - 10

                    Case EGenericBtn.Other2
                        Me.c_btnOther2.Top = iBottom
                        Me.c_btnOther2.Left = iRight - c_btnOther2.Width
                        iRight = Me.c_btnOther2.Left - 10
                End Select
            Next

            ' The width runs up to iRight, which is 10 pixels left of the leftmost placed button,
            ' or p_RightEdge when no button is slotted.
            If (Not (Me.c_HelpLinksPanel) Is Nothing) Then
                Me.c_HelpLinksPanel.Left = c_lblSeparator.Left
                Me.c_HelpLinksPanel.Top = Me.c_lblSeparator.Bottom + 4
                Me.c_HelpLinksPanel.Height = p_BottomEdge - Me.c_HelpLinksPanel.Top
                Me.c_HelpLinksPanel.Width = iRight - Me.c_HelpLinksPanel.Left
            End If
        End Sub

        ''' <summary>
        ''' OnSizeChanged and OnResize both lay out again, so the buttons stay anchored to the right
        ''' and bottom edges as the control resizes.
        ''' </summary>
        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            Reorganize()
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            Reorganize()
        End Sub

        ''' <summary>
        ''' Sets the same horizontal padding on both sides; this call does not lay out again.
        ''' </summary>
        Friend Sub SetAutoPositionPadding(ByVal iHorizontal As Integer, ByVal iVertical As Integer)
            p_iTopMargin = iVertical
            p_iLeftMargin = iHorizontal
            p_iRightMargin = iHorizontal
        End Sub

        ''' <summary>
        ''' The new control stays hidden while it is added and positioned, and is shown only after
        ''' Reorganize. The previous panel stays in Controls until then and is only removed, not
        ''' disposed, here. SendToBack keeps the separator and buttons above it in z-order.
        ''' </summary>
        Friend Sub SetPanel(c As Control, Optional AutoPosition As EAutoPosition = EAutoPosition.None)
            Dim cLast As Control = Nothing

            If (Not (Me.c_Data Is Nothing)) Then
                cLast = Me.c_Data
            End If

            c.Visible = False
            Me.c_Data = c
            c_Data.SendToBack()


            ' The interface is looked up by its name on the runtime type of the control.
            If (Not (((c.GetType.GetInterface(GetType(IOkable).Name)) Is Nothing))) Then
                Me.c_Okable = DirectCast(c, IOkable)
            End If

            Me.m_AutoPosition = AutoPosition
            Controls.Add(Me.c_Data)

            Reorganize()

            c_Data.Visible = True

            If (Not (cLast Is Nothing)) Then
                Controls.Remove(cLast)
            End If

        End Sub


        ''' <summary>
        ''' The result is stored before the event is raised, so handlers of Event_RequestClose read
        ''' the new value.
        ''' </summary>
        Friend Sub CloseWithResult(ByVal result As EGenericDlgResult)
            Me.m_GenericDlgResult = result
            OnRequestClose()
        End Sub

        ''' <summary>
        ''' OK handlers run only while the OK button is enabled.
        ''' </summary>
        Friend Sub DoOkClicked()
            If (Me.p_bOkEnabled) Then
                ProcessBtnResult(OnOk())
            End If
        End Sub

        ''' <summary>
        ''' DiskAccessError and DbDisconnected both close with DiskAccessError. Any other result,
        ''' such as a value a handler uses to keep the dialog open, leaves it open and raises no
        ''' event.
        ''' </summary>
        Private Sub ProcessBtnResult(ByVal EventBtnResult As EEventBtnResult)
            Select Case EventBtnResult
                Case EEventBtnResult.Cancel
                    CloseWithResult(EGenericDlgResult.Cancel)

                Case EEventBtnResult.OK
                    CloseWithResult(EGenericDlgResult.OK)

                Case (EEventBtnResult.DiskAccessError), (EEventBtnResult.DbDisconnected)
                    CloseWithResult(EGenericDlgResult.DiskAccessError)

            End Select
        End Sub

        Private Sub c_btnOK_Click(sender As Object, e As EventArgs) Handles c_btnOK.Click
            DoOkClicked()
        End Sub

        Private Sub c_btnCancel_Click(sender As Object, e As EventArgs) Handles c_btnCancel.Click
            ProcessBtnResult(OnCancel())
        End Sub

        Private Sub c_btnOther_Click(sender As Object, e As EventArgs) Handles c_btnOther.Click
            ProcessBtnResult(OnOther())
        End Sub

        Private Sub c_btnOther2_Click(sender As Object, e As EventArgs) Handles c_btnOther2.Click
            ProcessBtnResult(OnOther2())
        End Sub

        ''' <summary>
        ''' Visibility changes of Other and Other2 trigger a fresh layout; OK and Cancel have no
        ''' such handler, so code that toggles them calls Reorganize itself.
        ''' </summary>
        Private Sub c_btnOther_VisibleChanged(sender As Object, e As EventArgs) Handles c_btnOther.VisibleChanged
            Reorganize()
        End Sub

        Private Sub c_btnOther2_VisibleChanged(sender As Object, e As EventArgs) Handles c_btnOther2.VisibleChanged
            Reorganize()
        End Sub

        ''' <summary>
        ''' This path does not check p_bOkEnabled, unlike the OK button click through DoOkClicked.
        ''' </summary>
        Private Sub c_Okable_Event_OK(sender As Object, e As EventArgs) Handles c_Okable.Event_OK
            ProcessBtnResult(OnOk())
        End Sub
    End Class
End Namespace
