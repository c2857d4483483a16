' Implements a combo box built from a borderless text box, a 10-pixel drop-down button and a
' separate drop-down list window, all hosted in a custom control base. A button click moves focus
' into the text, disables the button and shows the list below the control. When the list hides,
' the dropped-down flag is reset and the button is enabled again. Picking an item sets the
' selection, text, tooltip and colour, then runs a validating-then-interim edit-finished round
' that can reject the pick and roll it back. Leaving the control or validating the text box
' compares the text with the value saved when Text was last set.
Imports IXTETO.general
Imports IXTETO.calc
Imports System.ComponentModel
Imports IXTETO.Macro.Macro
Imports TestScript

Namespace UI_General
    Friend Class CComboBox
        Inherits GenericUI.CMyControl

        ''' <summary>
        ''' Holds the value last given to p_Visible, kept apart from Visible, which in WinForms also
        ''' reads false while a parent is hidden.
        ''' </summary>
        Private m_bVisible As Boolean = True
        ''' <summary>
        ''' The list window is created with no owner argument and is never added to Controls, so
        ''' DoTearDown has to tear it down and dispose it explicitly.
        ''' </summary>
        Private WithEvents m_menu As WDropDown = New WDropDown(Nothing)
        ''' <summary>
        ''' Holds the shown text; Text, p_Value, the check states and all edit-finished comparisons
        ''' read it.
        ''' </summary>
        Private WithEvents m_textbox As New CText
        Friend Event Event_ReturnPressed As EventType_NoArgs
        Friend Event SelectedValueChanged As EventHandler
        Private m_ComboBoxStyle As System.Windows.Forms.ComboBoxStyle = ComboBoxStyle.DropDown
        Friend Event DropDown As EventHandler
        ''' <summary>
        ''' Set by a button click that shows the list, and cleared only by the list's VisibleChanged
        ''' handler when it hides; while set, text-box validation skips its edit-finished checks.
        ''' </summary>
        Private m_bDroppedDown As Boolean = False
        ''' <summary>
        ''' Passed to the list's default property by p_sDropDownPath.
        ''' </summary>
        Private m_sSeparator As String = ""
        Private WithEvents m_btn As CBtn10
        Private m_bAutoHeight As Boolean = True
        Friend Event Event_DropDownClosed As EventHandler
        ''' <summary>
        ''' -1 means no selection; written by SelectedIndex, item clicks and ClearSelection.
        ''' </summary>
        Private m_iSelectedIndex As Integer = -1
        Private m_oldText As String = ""
        ''' <summary>
        ''' Set by ReviewInterimChange when the edit-finished handler rejects a pick; the item-click
        ''' handler reads it afterwards to undo the index and item change.
        ''' </summary>
        Private m_bInterimRejected As Boolean = False
        ''' <summary>
        ''' Remembers that BackColor was set to Color.Empty, meaning the control takes its parent's
        ''' colour and follows later changes to it.
        ''' </summary>
        Private m_bBackColorEmpty As Boolean = False
        ''' <summary>
        ''' Declared WithEvents so the parent's BackColorChanged reaches this control; assigning a
        ''' new parent moves that handler to it.
        ''' </summary>
        Private WithEvents c_parent As System.Windows.Forms.Control

        Public Overrides Sub ClearHost()

        End Sub

        Public Overrides Property p_font() As Font
            Get
                Return Font
            End Get
            Set(ByVal Value As Font)
                Font = Value
            End Set
        End Property

        ''' <summary>
        ''' Raised when the list window reports it has closed.
        ''' </summary>
        Protected Sub OnDropDownClosed()
            RaiseEvent Event_DropDownClosed(Me, New EventArgs)
        End Sub

        ''' <summary>
        ''' Called by CItems when the list is cleared or its last item removed; only the stored
        ''' selection is reset, not the text.
        ''' </summary>
        Public Sub Event_ItemsCleared()
            ClearSelection()
        End Sub

        ''' <summary>
        ''' The list's name is cleared before teardown, and the field is set to Nothing so later
        ''' checks such as ClearWinName skip it.
        ''' </summary>
        Public Overrides Sub DoTearDown()
            MyBase.DoTearDown()

            If m_menu IsNot Nothing Then
                m_menu.ClearWinName()
                modGenerlPublic.TearDownAndDispose_ControlTree(m_menu)
                m_menu = Nothing
            End If

        End Sub

        Public Overrides Property BackColor() As Drawing.Color
            Get
                Return m_textbox.BackColor
            End Get
            Set(ByVal value As Drawing.Color)
                ' Empty stands for "inherit from the parent"; the colour is applied by
                ' UpatedEmptyBackColor, which does nothing until a parent is set.
                If value = Color.Empty Then
                    m_bBackColorEmpty = True
                    UpatedEmptyBackColor()
                Else
                    m_bBackColorEmpty = False
                    MyBase.BackColor = value
                    If m_textbox IsNot Nothing Then
                        m_textbox.BackColor = value
                    End If
                    If m_btn IsNot Nothing Then
                        m_btn.BackColor = value
                    End If
                End If
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
            MyBase.OnParentChanged(e)
            ' Assigning a WithEvents field detaches the handler from the old parent and attaches
            ' it to the new one, then the inherited colour is applied again.
            c_parent = Parent
            UpatedEmptyBackColor()
        End Sub

        Private Sub UpatedEmptyBackColor()
            ' Acts only in inherit mode; once an explicit colour is set, parent colour changes are
            ' ignored.
            If c_parent IsNot Nothing And m_bBackColorEmpty = True Then
                MyBase.BackColor = c_parent.BackColor
                If m_textbox IsNot Nothing Then
                    m_textbox.BackColor = c_parent.BackColor
                End If
                If m_btn IsNot Nothing Then
                    m_btn.BackColor = c_parent.BackColor
                End If
            End If
        End Sub

        Private Sub c_parent_BackColorChanged(ByVal sender As System.Object, _
                                              ByVal e As System.EventArgs) _
                                              Handles c_parent.BackColorChanged
            UpatedEmptyBackColor()
        End Sub

        Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
            MyBase.OnVisibleChanged(e)
            ' The list is a separate window, so hiding this control does not hide it; it is hidden
            ' here, and its VisibleChanged handler then resets the dropped-down state.
            If Me.Visible = False AndAlso m_bDroppedDown = True Then
                m_menu.Hide()
            End If
        End Sub

        Protected Sub RecordCheckState()
            ' Triggered by F8 in the list; records the text plus every dropped-down list under the
            ' combo check-state type, for macro replay.
            g_MacroManager.AddActorAct(p_sWinName, "CheckState", _
                                       New CActArg_CheckState(k_sCheckStateType_Combo_textAndMainList, _
                                       MakeCheckState(EComboCheckStatePart.TextAndAllLists)))
        End Sub

        Public ReadOnly Property p_bDroppedDown() As Boolean
            Get
                Return m_bDroppedDown
            End Get
        End Property

        Public Overrides ReadOnly Property p_bIsOkToUpdate() As Boolean
            Get
                ' Outside updates are allowed only while the user is not editing the text, so they
                ' cannot overwrite typing.
                Return m_textbox.p_bIsTextBeingEditedByUser = False
            End Get
        End Property

        Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
            MyBase.OnEnabledChanged(e)
            If Enabled = True Then
                ' Assigning a non-empty colour here also leaves inherit-from-parent mode, because
                ' the BackColor setter clears m_bBackColorEmpty.
                Me.BackColor = Drawing.Color.White
                p_colorBorder = Drawing.Color.Black
            Else
                Me.BackColor = Drawing.Color.FromKnownColor(Drawing.KnownColor.Control)
                p_colorBorder = Drawing.Color.LightGray
            End If
        End Sub

        Public Overrides ReadOnly Property p_sCheckStateText() As String
            Get
                Return Text
            End Get
        End Property

        Friend Enum EComboCheckStatePart
            TextAndMainList
            TextAndAllLists
            TextOnly
        End Enum

        Friend Function MakeCheckState(ByVal ComboCheckStatePart As EComboCheckStatePart) As TestScript.CCheckState
            ' The text is always sub-state 0; list entries follow according to the part requested,
            ' and TextOnly adds nothing more.
            MakeCheckState = New TestScript.CCheckState("ComboBox", Nothing)

            MakeCheckState.AddSubState(m_textbox.Text, 0)
            If ComboCheckStatePart = EComboCheckStatePart.TextAndMainList Then
                m_menu.AddSubCheckStateFromDirectListOnly(MakeCheckState)
            ElseIf ComboCheckStatePart = EComboCheckStatePart.TextAndAllLists Then
                m_menu.AddSubCheckStateFromAllDroppedDownMenus(MakeCheckState)
            End If

        End Function
        Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As IXTETO.general.EOffset)
            MyBase.Rennder(g, offset)

            If offset = EOffset.Location Then
                ' With a Location offset, the graphics is shifted by this control's position
                ' before drawing the text box and shifted back afterwards, so the caller's
                ' transform is restored; the button is not drawn here.
                g.TranslateTransform(Location.X, Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If

            m_textbox.Rennder(g, offset)

            If offset = EOffset.Location Then
                g.TranslateTransform(-Location.X, -Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If

        End Sub

        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            ' Child names are built from this control's name plus a field suffix, so each child
            ' can be addressed on its own by macros.
            m_textbox.SetWinName(p_sWinName & ".m_textbox")
            m_menu.SetWinName(p_sWinName & ".m_menu")
            m_btn.SetWinName(p_sWinName & ".m_btn")
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            m_textbox.ClearWinName()
            ' m_menu may already be Nothing after DoTearDown.
            If m_menu IsNot Nothing Then
                m_menu.ClearWinName()
            End If
            m_btn.ClearWinName()
        End Sub

        Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
            Dim argCS As TestScript.CActArg_Text
            DoAct = ""

            Select Case idAct
                Case "CheckState"
                    ' The argument is converted implicitly to a text argument; its first text
                    ' holds the check-state type.
                    argCS = arg

                    Select Case argCS.p_sText0
                        Case k_sCheckStateType_Combo_textAndMainList
                            ' Answers with text plus all dropped-down lists, the same part
                            ' RecordCheckState records under this type tag.
                            bufferAck = MakeCheckState(EComboCheckStatePart.TextAndAllLists).MakeBuffer
                        Case Else
                            ' A non-empty return is an error message; the empty default means the
                            ' act succeeded, and other act ids go to the base.
                            DoAct = "check state type not recognized '" & argCS.p_sText0 & "'"
                    End Select
                Case Else
                    DoAct = MyBase.DoAct(idAct, arg, bufferAck)
            End Select
        End Function

        Friend Property p_TextAllign() As System.Windows.Forms.HorizontalAlignment
            Get
                Return m_textbox.TextAlign
            End Get
            Set(ByVal value As System.Windows.Forms.HorizontalAlignment)
                m_textbox.TextAlign = value
            End Set
        End Property

        Friend Sub ClearSelection()
            m_SelectedItem = Nothing
            m_iSelectedIndex = -1
        End Sub

        Friend Sub ClearTextSelection()
            m_textbox.SelectionLength = 0
        End Sub

        Public Overrides ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control
            Get
                Return m_textbox
            End Get
        End Property

        Friend Property p_bIsTextEditable() As Boolean
            Get
                ' The text box stores the inverse flag, so editable means p_bNoUserChange is
                ' False.
                Return m_textbox.p_bNoUserChange = False
            End Get
            Set(ByVal value As Boolean)
                m_textbox.p_bNoUserChange = (value = False)
            End Set
        End Property

        Friend Property p_imagelist() As System.Windows.Forms.ImageList
            Get
                Return m_menu.p_imagelist
            End Get
            Set(ByVal value As System.Windows.Forms.ImageList)
                m_menu.p_imagelist = value
            End Set
        End Property

        Protected Overridable Sub OnReturnPressed(ByVal e As EventArgs)
            RaiseEvent Event_ReturnPressed(Me, e)
        End Sub

        Public Overrides Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs)
        End Sub

        Friend Property p_LeftMargin() As Integer
            Get
                Return m_menu.p_LeftMargin
            End Get
            Set(ByVal value As Integer)
                m_menu.p_LeftMargin = value
            End Set
        End Property

        Friend Property p_HeightMultiplier() As Double
            Get
                Return m_menu.p_HeightMultiplier
            End Get
            Set(ByVal value As Double)
                m_menu.p_HeightMultiplier = value
            End Set
        End Property

        Public Sub New()
            ' Starts the base with no border; FixedSingle is switched on at the end, after the
            ' children are added and the height is set.
            MyBase.New(BorderStyle.None)

            BackColor = System.Drawing.Color.White
            m_textbox.BorderStyle = BorderStyle.None
            m_textbox.BackColor = Color.Empty
            m_textbox.Multiline = False
            Controls.Add(m_textbox)
            SetAllMargins(1)

            BackColor = System.Drawing.Color.White
            m_menu.BackColor = System.Drawing.Color.White

            ' The button is created here, not at declaration, so Reformat skips layout until this
            ' line has run.
            m_btn = New CBtn10
            m_btn.p_BitmapList = modUI_General.g_bmlDropDownBtn
            m_btn.p_ImageIndex = modUI_General.g_iImgIndex_DropDownBtn_DropDown
            m_btn.p_style = FlatStyle.Popup
            m_btn.BackColor = Color.Empty
            Controls.Add(m_btn)

            ' The height comes from the text box font; see p_iPreferredHeight.
            Height = p_iPreferredHeight

            p_BorderStyle = BorderStyle.FixedSingle
            p_bPaintBackground = True
        End Sub

        Friend Property p_GridColor() As Color
            Get
                Return m_menu.p_GridColor
            End Get
            Set(ByVal value As Color)
                m_menu.p_GridColor = value
            End Set
        End Property

        ''' <summary>
        ''' The wrapper keeps a reference to this combo, so it can reach m_menu and report clears.
        ''' </summary>
        Private m_items As CItems = New CItems(Me)
        Public ReadOnly Property Items() As CItems
            Get
                Return m_items
            End Get
        End Property

        Public Property DropDownStyle() As System.Windows.Forms.ComboBoxStyle
            Get
                Return m_ComboBoxStyle
            End Get
            Set(ByVal value As System.Windows.Forms.ComboBoxStyle)
                m_ComboBoxStyle = value
                ' DropDownList makes the text read-only for the user; code can still set it
                ' through SelectedIndex or SelectedItem.
                m_textbox.ReadOnly = (value = ComboBoxStyle.DropDownList)
            End Set
        End Property

        Friend Property p_bGrid() As Boolean
            Get
                Return m_menu.p_bGrid
            End Get
            Set(ByVal value As Boolean)
                m_menu.p_bGrid = value
            End Set
        End Property

        Friend Property p_Visible() As Boolean
            Get
                Return m_bVisible
            End Get
            Set(ByVal value As Boolean)
                m_bVisible = value
                Visible = value
            End Set
        End Property

        Protected Overrides Sub OnMarginsChanged()
            MyBase.OnMarginsChanged()
            ' Margins change the vertical overhead, so the height is computed again.
            Height = p_iPreferredHeight
        End Sub

        ''' <summary>
        ''' Forwards to the list window's Items collection. When m_menu is Nothing after teardown,
        ''' members fall through to default values (0 or Nothing) and changes do nothing.
        ''' </summary>
        Public Class CItems
            Friend Function Add(ByVal item As Object) As Integer
                If p_menu IsNot Nothing Then
                    Dim i As Integer = p_menu.Items.Count
                    p_menu.Items.Add(item)
                    ' The new item's index is the count after appending minus one; with 3 items,
                    ' Add returns 3.
                    Return p_menu.Items.Count - 1
                End If
            End Function

            Friend Sub clear()
                If p_menu IsNot Nothing Then
                    p_menu.Items.Clear()
                    If m_parent IsNot Nothing Then
                        ' A clear also resets the combo's stored selection, so it cannot point at
                        ' a removed item.
                        m_parent.Event_ItemsCleared()
                    End If
                End If
            End Sub

            Private ReadOnly Property p_menu() As WDropDown
                Get
                    ' A nested class can read the parent's private field directly.
                    Return m_parent.m_menu
                End Get
            End Property

            Private m_parent As CComboBox
            Public Sub New(ByVal cb As CComboBox)
                m_parent = cb
            End Sub

            Public ReadOnly Property Count() As Integer
                Get
                    If p_menu IsNot Nothing Then
                        Return p_menu.Items.Count
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Exposes the list's own collection object, so enumerating it sees the live items.
            ''' </summary>
            Public ReadOnly Property Itterator() As Items
                Get
                    If p_menu IsNot Nothing Then
                        Return p_menu.Items
                    End If
                End Get
            End Property

            Default Public ReadOnly Property p_item(ByVal index As Integer) As Object
                Get
                    If p_menu IsNot Nothing Then
                        Return p_menu.Items(index)
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Each element goes through Add, one at a time.
            ''' </summary>
            Friend Sub AddRange(ByVal ao() As Object)
                Dim i As Integer
                For i = 0 To ao.Length - 1
                    Add(ao(i))
                Next i
            End Sub

            Friend Sub Remove(ByVal item As Object)
                If p_menu IsNot Nothing Then
                    p_menu.Items.Remove(item)
                    ' Removing the last item is treated like a clear.
                    If p_menu.Items.Count = 0 AndAlso m_parent IsNot Nothing Then
                        m_parent.Event_ItemsCleared()
                    End If
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Matches by reference with Is, not by Equals, so an equal but distinct object, such as
        ''' another string instance with the same characters, gives -1.
        ''' </summary>
        Public Function GetItemIndex(ByVal item As Object) As Integer
            Dim i As Integer = 0
            For Each o As Object In m_menu.Items
                If o Is item Then
                    Return i
                End If
                i = i + 1
            Next
            Return -1
        End Function

        Public Property SelectedIndex() As Integer
            Get
                Return m_iSelectedIndex
            End Get
            Set(ByVal value As Integer)
                ' Only -1 through Count-1 are accepted, and other values are ignored; with 3
                ' items, 2 is taken, while 3 and -2 change nothing. The text is set on the text
                ' box directly, so m_valueOld keeps its old value, and a later leave still sees
                ' the change as an edit.
                If value > -2 And value < m_menu.Items.Count Then
                    Dim bChanged As Boolean = m_iSelectedIndex <> value
                    m_iSelectedIndex = value

                    If value = -1 Then
                        m_textbox.Text = ""
                        m_SelectedItem = Nothing
                    Else
                        m_textbox.Text = m_menu.Items.Item(value).ToString
                        m_SelectedItem = m_menu.Items.Item(value)
                    End If
                End If
            End Set
        End Property

        Protected Overrides Sub DoSetValue(ByVal value As Object)
            ' Goes through Text, so the new value also becomes the baseline m_valueOld.
            Text = value.ToString
        End Sub

        Public Overrides ReadOnly Property p_Value() As Object
            Get
                Return m_textbox.Text
            End Get
        End Property

        Public Overrides ReadOnly Property p_bIsResizeAvailable() As Boolean
            Get
                Return False
            End Get
        End Property


        Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
            MyBase.OnFontChanged(e)
            Height = p_iPreferredHeight
        End Sub

        Public Overrides ReadOnly Property p_iPreferredHeight() As Integer
            Get
                If m_textbox IsNot Nothing Then
                    If m_textbox.Font IsNot Nothing Then
                        ' For example, font height 13 with a vertical overhead of 4 gives 19; with
                        ' no text box or font, the Integer default 0 is returned.
                        Return m_textbox.Font.Height + 2 + p_VOverhead
                    End If
                End If
            End Get
        End Property


        Public Overrides ReadOnly Property p_FieldSize() As IXTETO.general.EFormatterSize
            Get
                Return IXTETO.general.EFormatterSize.SingleLine
            End Get
        End Property

        ''' <summary>
        ''' Runs two edit-finished rounds on the same args: Validating, then Interim if it was
        ''' accepted. If it is rejected, the error is shown, the text goes back to m_valueOld and
        ''' m_bInterimRejected is set. With no change, nothing is raised.
        ''' </summary>
        Private Sub ReviewInterimChange()
            m_bInterimRejected = False
            ' VB string comparison treats Nothing like an empty string, so a Nothing baseline and
            ' empty text count as unchanged.
            If CStr(p_Value) <> CStr(m_valueOld) Then

                Dim args As CEventArgs_EditFinished = New CEventArgs_EditFinished(EFinality.Validating, p_Value)
                OnEditFinished(args)

                If args.m_bOK Then
                    args.m_Finality = EFinality.Interimn
                    OnEditFinished(args)
                Else
                    modUI_General.MyMsgBox(args.m_sError, MsgBoxStyle.OkOnly, "Error", Nothing)
                    Text = m_valueOld
                    m_bInterimRejected = True
                End If

            End If
        End Sub

        Private Sub m_textbox_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles m_textbox.Event_Navigate
            OnNavigate(e)
        End Sub

        Private Sub m_textbox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_textbox.Validating
            ' Checks only while the base reports the control is not active, the list is hidden and
            ' the text differs from the baseline; a rejection cancels the focus change.
            If m_bActive = False And (m_bDroppedDown = False) And CStr(p_Value) <> CStr(m_valueOld) Then

                Dim args As CEventArgs_EditFinished = New CEventArgs_EditFinished(EFinality.Validating, p_Value)
                OnEditFinished(args)

                If args.m_bOK = False Then
                    e.Cancel = True
                End If

            End If

        End Sub

        Private Sub m_textbox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_textbox.Validated
            ' Same condition as Validating, and it sends Final with no value; m_valueOld is not
            ' updated here.
            If m_bActive = False And (m_bDroppedDown = False) And CStr(p_Value) <> CStr(m_valueOld) Then
                OnEditFinished(New CEventArgs_EditFinished(EFinality.Final, Nothing))
            End If
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            ' Focus given to the composite control is passed on to the text box.
            FocusOn(m_textbox)
        End Sub

        Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
            ' Edit-started is raised before the base Enter processing.
            OnEditStarted(e)
            MyBase.OnEnter(e)
        End Sub

        Protected Overridable Sub OnSelectionChangeCommitted(ByVal e As System.EventArgs)

        End Sub

        Protected Overridable Sub OnSelectedItemChanged(ByVal e As EventArgs)
            OnSelectedValueChanged(e)
        End Sub

        Protected Overridable Sub OnSelectedValueChanged(ByVal e As System.EventArgs)
            ' A rejected pick stops both SelectedValueChanged and the commit hook.
            ReviewInterimChange()
            If m_bInterimRejected Then
                Return
            End If
            RaiseEvent SelectedValueChanged(Me, e)
            OnSelectionChangeCommitted(e)
        End Sub

        Friend Property p_bAutoHeight() As Boolean
            Get
                Return m_bAutoHeight
            End Get
            Set(ByVal value As Boolean)
                m_bAutoHeight = value
            End Set
        End Property

        Public Enum EButtonAllign
            Right
            Left
        End Enum

        Private m_ButtonAllign As EButtonAllign = EButtonAllign.Right
        Public Property p_BtnAllign() As EButtonAllign
            Get
                Return m_ButtonAllign
            End Get
            Set(ByVal value As EButtonAllign)
                If m_ButtonAllign <> value Then
                    m_ButtonAllign = value
                    Reformat()
                End If
            End Set
        End Property

        Private m_iTextLeftOffset As Integer = 2
        ''' <summary>
        ''' Removes the text indent; m_iTextLeftOffset is read on the next Reformat.
        ''' </summary>
        Friend Sub SetTextAgainstLeftLimit()
            m_iTextLeftOffset = 0
            p_iLeftMargin = 0
        End Sub

        ''' <summary>
        ''' Lays out the 10x10 button and the text box inside the base's edges and gaps. With the
        ''' button on the right, for example HGap 100, text box height 15 and offset 2, the text box
        ''' width is 100 - (15 + 1 + 2) = 82 and the button left is 89.
        ''' </summary>
        Friend Overrides Sub Reformat()
            MyBase.Reformat()
            Dim iTextBoxWidth As Integer = m_textbox.Height

            ' Layout is skipped until the constructor has created the button.
            If m_btn IsNot Nothing Then

                m_btn.Width = 10
                m_btn.Height = 10
                If m_bAutoHeight Then
                    Height = p_iPreferredHeight
                End If

                ' Centres the button in the vertical gap; with TopEdge 1, VGap 17 and button 10,
                ' CInt(3.5) rounds to 4, giving 4, and the later +1 puts the top at 5.
                Dim iBtnTop As Integer = p_TopEdge + CInt((p_VGap - m_btn.Height) / 2) - 1
                ' A text box taller than the gap would give a negative offset, so it is clamped to
                ' 0 and the text box sits at the top edge.
                Dim iTextBoxTop As Integer = (p_VGap - m_textbox.Height) / 2
                If iTextBoxTop < 0 Then iTextBoxTop = 0

                m_textbox.Top = p_TopEdge + iTextBoxTop

                If m_ButtonAllign = EButtonAllign.Right Then
                    m_textbox.Left = p_LeftEdge + m_iTextLeftOffset
                    m_textbox.Width = p_HGap - (iTextBoxWidth + 1 + m_iTextLeftOffset)
                    m_btn.Left = p_HGap - 11
                Else
                    ' With the button on the left, the button is placed 4 pixels in from the left
                    ' edge, and the text box starts 4 pixels after it and runs to the right edge.
                    m_btn.Left = p_LeftEdge + 4
                    m_textbox.Left = m_btn.Right + 4
                    m_textbox.Width = p_RightEdge - (m_btn.Right + 4)
                End If

                m_btn.Top = iBtnTop + 1


                Refresh()
            End If
        End Sub

        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            MyBase.OnSizeChanged(e)
            Reformat()
        End Sub


        Protected Overridable Sub OnDropDown(ByVal e As EventArgs)
            RaiseEvent DropDown(Me, e)
        End Sub

        Public Overrides Property Text() As String
            Get
                Return m_textbox.Text
            End Get
            Set(ByVal value As String)
                ' Setting Text also resets the baseline, so code-set values are not taken as user
                ' edits by the leave and validation checks.
                m_valueOld = value
                m_textbox.Text = value
            End Set
        End Property

        Private Sub m_btn_Evant_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_btn.Evant_Clicked

            ' The list toggles only if focus could move into the text box; focusing also puts the
            ' caret at the end.
            If FocusOnTextBox() = True Then

                If m_bDroppedDown = True Then
                    ' A second click closes the list; the VisibleChanged handler then resets the
                    ' state and enables the button again.
                    m_menu.Hide()
                Else
                    OnDropDown(New EventArgs)

                    m_bDroppedDown = True
                    Dim p2 As Drawing.Point
                    If p_BtnAllign = EButtonAllign.Right Then
                        ' Aligns the list's right edge with the button's right edge; with button
                        ' right 95 and preferred width 120, x is -25 in client coordinates, so the
                        ' list reaches left past the control. Height - 1 overlaps the bottom
                        ' border by one pixel, and screen coordinates are needed because the list
                        ' is its own window.
                        p2 = Me.PointToScreen(New Drawing.Point(m_btn.Right - m_menu.p_iPreferredWidth, Me.Height - 1))
                    Else
                        p2 = Me.PointToScreen(New Drawing.Point(m_btn.Left, Me.Height - 1))
                    End If

                    ' The button takes the mouse on every move over it, so it stays disabled while
                    ' the list is shown, or a press in the list soon after could go to the button.
                    m_btn.Enabled = False
                    m_menu.ShowSelf(p2, Width)

                End If

            End If
        End Sub

        Private Function FocusOnTextBox() As Boolean
            FocusOnTextBox = FocusOn(m_textbox)
            If FocusOnTextBox Then
                m_textbox.SelectionLength = 0
                m_textbox.SelectionStart = m_textbox.Text.Length
            End If

        End Function

        Private Sub m_menu_Event_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_menu.Event_Closed
            OnDropDownClosed()
        End Sub

        Private Sub m_menu_Event_F8(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_menu.Event_F8
            RecordCheckState()
        End Sub

        Private m_SelectedItem As Object
        Private Sub m_menu_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_menu.VisibleChanged
            ' Covers every way the list can hide; the text box gets focus back only while the base
            ' reports the control active.
            If m_menu.Visible = False Then
                m_bDroppedDown = False
                m_btn.Enabled = True
                If m_bActive Then
                    FocusOnTextBox()
                End If
            End If
        End Sub

        Public Property p_SelectedColor() As Color
            Get
                Return m_textbox.BackColor
            End Get
            Set(ByVal value As Color)
                m_textbox.BackColor = value
            End Set
        End Property

        Private Sub m_menu_Event_ItemClicked(ByVal sender As Object, ByVal e As CEventArgs_SelectedItem) Handles m_menu.Event_ItemClicked
            Dim oSelectedItem As Object = e.m_SelectedItem
            ' Items that implement IComboItemClickEvent choose what gets selected; if they return
            ' Nothing, the list just closes and the selection stays as it was.
            If e.m_SelectedItem.GetType().GetInterface(GetType(IComboItemClickEvent).Name) IsNot Nothing Then
                oSelectedItem = CType(e.m_SelectedItem, IComboItemClickEvent).Event_clicked()
            End If

            ' The list is hidden before the selection changes, so handlers see it closed.
            m_menu.Hide()

            If oSelectedItem IsNot Nothing Then
                Dim iOldIndex As Integer = m_iSelectedIndex
                Dim oOldItem As Object = m_SelectedItem
                ' The index comes from the list; the SelectedItem setter below replaces it if the
                ' item is found by reference.
                m_iSelectedIndex = m_menu.SelectedIndex
                Me.SelectedItem = oSelectedItem
                m_bInterimRejected = False
                OnSelectedItemChanged(New EventArgs)
                ' On rejection, the index and item go back to their earlier values; the text was
                ' already restored by ReviewInterimChange.
                If m_bInterimRejected Then
                    m_iSelectedIndex = iOldIndex
                    m_SelectedItem = oOldItem
                End If
            End If
        End Sub


        Friend ReadOnly Property p_sDropDownPath() As String
            Get
                If m_bDroppedDown Then
                    ' While the list is showing, the path comes from the list's default property
                    ' called with the separator; otherwise it is empty.
                    Return m_menu(m_sSeparator)
                End If
                Return ""
            End Get
        End Property

        Public Sub SetToolTip(ByVal sTitle As String, _
                              ByVal sCaption As String)
            p_ToolTip.ToolTipTitle = sTitle
            ' Set on the text box too, because it covers most of the control and would otherwise
            ' hide the tooltip.
            p_ToolTip.SetToolTip(Me, sCaption)
            p_ToolTip.SetToolTip(m_textbox, sCaption)

        End Sub

        Friend Property SelectedItem() As Object
            Get
                Return m_SelectedItem
            End Get
            Set(ByVal value As Object)
                Dim iIndex As Integer

                m_SelectedItem = value
                ' An item not found by reference keeps the previous index.
                iIndex = GetItemIndex(value)
                If iIndex >= 0 Then
                    SelectedIndex = iIndex
                End If

                If value Is Nothing Then
                    m_textbox.Text = ""
                Else
                    ' The text comes from IText when implemented, otherwise from ToString; these
                    ' interface checks look the interface up by name.
                    If value.GetType.GetInterface(GetType(IText).Name) IsNot Nothing Then
                        m_textbox.Text = CType(value, IText).p_sText
                    Else
                        m_textbox.Text = value.ToString
                    End If

                    If value.GetType.GetInterface(GetType(IToolTipProvider).Name) IsNot Nothing Then
                        Dim tp As IToolTipProvider = value
                        ' Items without a tooltip provider clear the tooltip, so an earlier item's
                        ' tip does not remain.
                        SetToolTip(tp.p_ToolTop.m_sTitle, tp.p_ToolTop.m_sToolTip)
                    Else
                        SetToolTip("", "")
                    End If

                    Dim color As Drawing.Color
                    ' Defaults to the current colour, which BackColor reads from the text box; an
                    ' IColored item replaces it. Assigning it to Me.BackColor below also leaves
                    ' inherit-from-parent mode.
                    color = BackColor
                    If value.GetType.GetInterface(GetType(IColored).Name) IsNot Nothing Then
                        color = CType(value, IColored).p_color
                    End If

                    m_textbox.BackColor = color
                    Me.BackColor = color
                    ' Forces a repaint now, so the new colour shows straight away.
                    Me.Update()

                End If
            End Set
        End Property


        Friend Property p_sSeparator() As String
            Get
                Return m_sSeparator
            End Get
            Set(ByVal value As String)
                m_sSeparator = value

            End Set
        End Property

        Private Sub m_textbox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles m_textbox.KeyPress
            Select Case e.KeyChar
                ' Enter raises ReturnPressed, then Ret navigation, and is marked handled so the
                ' text box does not process it further; Tab and Esc navigate but are left
                ' unhandled.
                Case Chr(13)
                    OnReturnPressed(New EventArgs)
                    OnNavigate(New CEventArgs_Navigate(ENavType.Ret, ENavSource.EditControl))
                    e.Handled = True
                Case Chr(9)
                    OnNavigate(New CEventArgs_Navigate(ENavType.Tab, ENavSource.EditControl))
                Case Chr(27)
                    OnNavigate(New CEventArgs_Navigate(ENavType.Esc, ENavSource.EditControl))
            End Select
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As EventArgs)
            MyBase.OnLeave(e)
            ' Any open sub-lists are closed before the list itself is hidden.
            If m_bDroppedDown Then
                m_menu.EnsureSubListsClosed()
                m_menu.Hide()
            End If
            ' Unlike the text-box Validating handler, this ignores the active and dropped-down
            ' flags. It runs Validating and then Final on the same args, shows the error and
            ' restores the baseline on rejection, and sends Abort if nothing changed.
            If CStr(m_valueOld) <> CStr(p_Value) Then

                Dim args As CEventArgs_EditFinished = New CEventArgs_EditFinished(EFinality.Validating, p_Value)
                OnEditFinished(args)

                If args.m_bOK = False Then
                    modUI_General.MyMsgBox(args.m_sError, MsgBoxStyle.OkOnly, "Error", Nothing)
                    Text = m_valueOld
                Else
                    args.m_Finality = EFinality.Final
                    OnEditFinished(args)
                End If

            Else
                OnEditFinished(New CEventArgs_EditFinished(EFinality.Abort, Nothing))
            End If
        End Sub


        Private Sub m_textbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_textbox.TextChanged
            ' Raises this control's TextChanged for text box changes, so listeners on the combo
            ' see typing.
            OnTextChanged(New EventArgs)
        End Sub

    End Class


End Namespace
