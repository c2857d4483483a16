' A composite control shows a single-line label with a small drop-down button at its right edge.
' Clicking the button, if focus can be taken, opens a separately held drop-down list at the
' button's screen position. Clicking an item in the list hides it, stores that item as the
' selected item and raises Event_OnSelectedItemChanged. The list is never added to Controls, so
' naming and teardown handle it explicitly, and after DoTearDown it is Nothing. Rennder draws the
' label into a given Graphics, shifted by this control's location when asked.
Option Strict On
Imports System.Drawing.Drawing2D
Imports IXTETO.Macro
Imports System.Runtime.InteropServices
Imports TestScript
Imports IXTETO.general

Namespace UI_General
    Friend Class CLabelAndDropDown
        Inherits UI_Page.CMargined


        Protected WithEvents c_label As New IXTETO.general.WLabel
        Private WithEvents c_btnCmdMenu As New CBtn_DropDown
        Protected WithEvents m_DropDown As IXTETO.general.WDropDown
        ''' <summary>
        ''' Holds the item last clicked in the list or assigned through p_SelectedItem; it is
        ''' Nothing until either happens.
        ''' </summary>
        Private m_SelectedItem As Object
        ''' <summary>
        ''' Set when the list is opened and cleared when it reports it is no longer visible, except
        ''' during macro playback.
        ''' </summary>
        Private m_bBrowseInProgress As Boolean = False
        Private m_store As Store.CStore
        Public Event Event_OnSelectedItemChanged As IXTETO.general.EventType_NoArgs
        Public Function MakeCheckState() As CCheckState
            ' Builds a check state named "LabelAndDropDown" with one sub-state keyed by the
            ' label's current text.
            MakeCheckState = New CCheckState("LabelAndDropDown", Nothing)
            MakeCheckState.AddSubState(c_label.Text, 0)
        End Function

        Public Property p_SelectedItem() As Object
            Get
                Return m_SelectedItem
            End Get
            Set(ByVal Value As Object)
                m_SelectedItem = Value
            End Set
        End Property
        Public Property p_sText() As String
            Get
                Return c_label.Text
            End Get
            Set(ByVal Value As String)
                c_label.Text = Value
            End Set
        End Property
        Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
            MyBase.OnFontChanged(e)
            ' These checks let the font be passed on even when either field is Nothing, as
            ' m_DropDown is after teardown.
            If Not (m_DropDown Is Nothing) Then
                m_DropDown.Font = Font
            End If
            If Not (c_label Is Nothing) Then
                c_label.Font = Font
            End If
            ReviewFontRelatedDimentions()
        End Sub

        Public Overrides Sub DoTearDown()
            MyBase.DoTearDown()
            ' The drop-down is released after the base teardown because it is not part of
            ' Controls.
            EnsureDropDownCleared()
        End Sub
        Public ReadOnly Property p_sCheckStateText() As String
            Get
                Return c_label.p_sStraightText
            End Get
        End Property
        Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As general.EOffset)
            MyBase.Rennder(g, offset)
            ' The label lays itself out relative to this control, so g is shifted by Location
            ' first; e.g. Location (20, 5) moves the label's drawing by 20 and 5, and the negated
            ' shift afterwards returns g's transform to what the caller passed in.
            If offset = EOffset.Location Then
                g.TranslateTransform(Me.Location.X, Me.Location.Y, MatrixOrder.Prepend)
            End If
            c_label.Rennder(g, offset)

            If offset = EOffset.Location Then
                g.TranslateTransform(-Me.Location.X, -Me.Location.Y, MatrixOrder.Prepend)
            End If

        End Sub
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_label.SetWinName(sWinName & ".label")
            c_btnCmdMenu.SetWinName(sWinName & ".bnt")
            m_DropDown.SetWinName(p_sWinName & ".dropdown")
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_label.ClearWinName()
            c_btnCmdMenu.ClearWinName()
            If Not (m_DropDown Is Nothing) Then
                m_DropDown.ClearWinName()
            End If

        End Sub
        Public Sub New(ByVal store As Store.CStore)
            MyBase.New()
            m_store = store
            SetAllMargins(0)
            c_label.p_bSingleLine = True
            Controls.Add(c_label)

            c_btnCmdMenu.Width = 10
            c_btnCmdMenu.Height = 10
            Controls.Add(c_btnCmdMenu)
            ReviewFontRelatedDimentions()

            ' The list is created last and kept out of Controls; it is shown in screen coordinates
            ' instead.
            m_DropDown = New IXTETO.general.WDropDown
        End Sub
        Public Sub ReviewFontRelatedDimentions()
        End Sub
        Private Sub Cmd_Clear()
        End Sub
        Private Sub c_btnCmdMenu_Evant_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnCmdMenu.Evant_Clicked
            ' Nothing opens unless FocusOn succeeds; the list is anchored at the button's top-left
            ' corner, converted to screen coordinates.
            If modGeneral.FocusOn(Me) Then
                m_bBrowseInProgress = True
                m_DropDown.ShowSelf(PointToScreen(c_btnCmdMenu.Location), 100)
            End If
        End Sub
        Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
            MyBase.OnResize(e)
            Dim rect As System.Drawing.Rectangle = p_rectMargin
            ' With a margin rectangle of Left 0, Right 200, Top 0 and Height 21, the button's Left
            ' becomes 200 - 13 = 187, and its Top becomes CInt(11 / 2) = 6, since CInt rounds 5.5
            ' to even. The label then spans 0 to 185, leaving a 2-pixel gap before the button.
            c_btnCmdMenu.Left = rect.Right - (c_btnCmdMenu.Width + 3)
            c_btnCmdMenu.Top = rect.Top + CInt((rect.Height - c_btnCmdMenu.Height) / 2)

            c_label.Left = rect.Left
            c_label.Top = rect.Top
            c_label.Width = c_btnCmdMenu.Left - rect.Left - 2
            c_label.Height = c_label.p_iPreferredHeight
        End Sub

        Private Sub EnsureDropDownCleared()
            If Not (m_DropDown Is Nothing) Then
                ' The list's control tree is torn down and its names cleared before the reference
                ' is dropped, so later Nothing checks skip it.
                modGenerlPublic.TearDown_ControlTree(m_DropDown)
                m_DropDown.ClearWinName()
                m_DropDown = Nothing
            End If
        End Sub
        Public Sub OnSelectedItemChanged()
            RaiseEvent Event_OnSelectedItemChanged(Me, New System.EventArgs)
        End Sub
        Private Sub m_DropDown_Event_ItemClicked(ByVal sender As Object, ByVal e As IXTETO.general.CEventArgs_SelectedItem) Handles m_DropDown.Event_ItemClicked
            If Not (m_DropDown Is Nothing) Then
                m_DropDown.Hide()
            End If
            m_SelectedItem = e.m_SelectedItem
            OnSelectedItemChanged()
        End Sub
        ''' <summary>
        ''' Reporting these keys as input keys sends them to this control's key handling, so the
        ''' form does not use them for focus or dialog navigation.
        ''' </summary>
        Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
            Select Case keyData
                Case Keys.Up, Keys.Down, Keys.Tab, Keys.Return, Keys.Escape
                    Return True
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function
        Friend Overrides Function DoAct( _
            ByVal idAct As String _
            , ByVal arg As CActArg _
            , ByRef bufferAck() As Byte _
        ) As String
            Dim idActReturned As String = ""
            ' Every action id is passed to the base implementation.
            Select Case (idAct)
                Case Else
                    idActReturned = MyBase.DoAct(idAct, arg, bufferAck)
                    Return idActReturned
            End Select
        End Function
        Private Sub m_DropDown_Event_NoLongerVisible(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_DropDown.Event_NoLongerVisible
            ' During macro playback the browse flag stays set when the list hides.
            If Not Macro.g_MacroManager.p_mode = CMacroManager.EMode.Playback Then
                m_bBrowseInProgress = False
            End If
        End Sub
    End Class
End Namespace
