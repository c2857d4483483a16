' A generic dialog form hosts one WOkCancel panel that fills its client area, and forwards button
' setup, hints, help links and the final result to that panel. Each button event from the panel
' calls an overridable Event_OK, Event_Cancel, Event_Other or Event_Other2, and its return value
' is written back into the event args; the text-input and message-box subclasses hook in that way.
' Tab and Enter keys, and "Navigate" acts replayed through DoAct, all pass through Navigate, and
' key presses are first recorded with the macro manager under the window name. The constructor
' registers the dialog with the macro manager under a "generic" id, OnClosed reports that id
' closed, and OnClosing tears down the control tree. The ShowDialog overloads centre the form on
' the dialog screen or place it at a given point.
Option Explicit On
Option Strict On

Imports IXTETO.general.modGeneral
Imports IXTETO.general.modGenerlPublic
Imports IXTETO.GenericUI
Imports IXTETO.UI_Page
Imports IXTETO.UI_Page.modUI_Page
Imports IXTETO.UI_General.modUI_General
Imports IXTETO.Macro
Imports TestScript

Namespace UI_General
#Region "Event Classes"
''' <summary>
''' A handler sets m_Result; if none does, the result stays OK.
''' </summary>
Friend Class CEventArgs_BtnResult

    Friend m_Result As EEventBtnResult = EEventBtnResult.OK

End Class
#End Region 'Event Classes

''' <summary>
''' Each construction raises a counter in modElement; no code here lowers it.
''' </summary>
Friend Class CCounter_GenDlg

    Sub New()
        Element.modElement.m_iNumberOfGenDlgs += 1
    End Sub
End Class

Partial Friend Class WGenericDlg
    Implements IWinName
    Implements TestScript.IActor

    ''' <summary>
    ''' Nothing until SetWinName, which asserts it is still Nothing so that a dialog is named only
    ''' once.
    ''' </summary>
    Protected m_sWinName As String = Nothing
    Friend m_store As Store.CStore

    ReadOnly Property p_store() As Store.CStore
        Get
            Return m_store
        End Get
    End Property

#Region "Connecting to c_OkCancel"
    Public Sub AddButton(ByVal GenericBtn As EGenericBtn, ByVal sText As String)
        c_OkCancel.AddButton(GenericBtn, sText)
    End Sub
    ''' <summary>
    ''' ProcessDialogKey reads this flag to decide whether Enter acts as the OK button.
    ''' </summary>
    Public Property p_bReturnIsOK() As Boolean
        Get
            Return c_OkCancel.p_bReturnIsOK
        End Get
        Set(ByVal Value As Boolean)
            c_OkCancel.p_bReturnIsOK = Value
        End Set
    End Property

    Private Sub c_OkCancel_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles c_OkCancel.Event_Navigate
        Me.Navigate(e.m_NavType)
    End Sub
#End Region 'Connecting to c_OkCancel

    ''' <summary>
    ''' The base gets the first chance at the key. Only Tab is handled here: it is recorded as a
    ''' Navigate act and then performed, and True stops further processing. Any other key returns
    ''' False so normal handling continues.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If MyBase.ProcessCmdKey(msg, keyData) Then
            Return True
        End If

        Select Case keyData
            Case Keys.Tab

                g_MacroManager.AddActorAct(Me.m_sWinName, "Navigate", New CActArg_Navigate(New Navigation(ENavType.Tab, EQualifiers.None, 0)))

                Me.Navigate(ENavType.Tab)

                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Enter is taken over only when p_bReturnIsOK is set; otherwise False is returned and the key
    ''' is left to the focused control.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If MyBase.ProcessDialogKey(keyData) Then
            Return True
        End If
        Select Case keyData
            Case Keys.Enter
                If p_bReturnIsOK Then
                    g_MacroManager.AddActorAct(Me.m_sWinName, "Navigate", New CActArg_Navigate(New Navigation(ENavType.Ret, EQualifiers.None, 0)))
                    Me.Navigate(ENavType.Ret)
                    Return True
                End If
        End Select
        Return False
    End Function

#Region "IWinName etc"
    ''' <summary>
    ''' Replays a recorded act by calling Navigate directly, so the replay is not logged again the
    ''' way key presses are. DirectCast throws if arg is not a CActArg_Navigate. Unknown acts return
    ''' a message, and success returns an empty string.
    ''' </summary>
    Public Overridable Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck() As Byte) As String Implements TestScript.IActor.DoAct
        Dim sErr As String = ""
        Select Case idAct
            Case "Navigate"
                With DirectCast(arg, CActArg_Navigate)
                    Me.Navigate(.m_NavType)
                End With
            Case Else
                sErr = "Act not regognized '" & idAct & "'"
        End Select

        Return sErr
    End Function

    ''' <summary>
    ''' Ret clicks OK only while OK is enabled, Tab asks the panel to move focus, and every other
    ''' navigation type is ignored.
    ''' </summary>
    Public Sub Navigate(ByVal NavType As ENavType)
        Select Case NavType
            Case ENavType.Ret
                If c_OkCancel.p_bOkEnabled Then

                    c_OkCancel.DoOkClicked()
                End If
            Case ENavType.Tab
                If (Not c_OkCancel Is Nothing) Then
                    c_OkCancel.DoTab()
                End If
        End Select
    End Sub

    Public Sub DoOkClicked()
        If c_OkCancel.p_bOkEnabled Then
            c_OkCancel.DoOkClicked()
        End If
    End Sub
    ''' <summary>
    ''' Set in the constructor and passed to DialogClosed, so the macro manager can match the close
    ''' to the open.
    ''' </summary>
    Dim m_sIdOpened As String = ""
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
        g_MacroManager.DialogClosed(m_sIdOpened)
    End Sub
    ''' <summary>
    ''' The base runs first, so Closing handlers still see the whole control tree before
    ''' TearDown_ControlTree runs.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)

        TearDown_ControlTree(Me)
    End Sub


    ''' <summary>
    ''' Mirrors SetWinName by unregistering both the dialog and its panel.
    ''' </summary>
    Friend Overridable Sub ClearWinName() Implements IWinName.ClearWinName
        Macro.g_MacroManager.UnRegisterWindow(m_sWinName)
        c_OkCancel.ClearWinName()
    End Sub

    ''' <summary>
    ''' The panel is registered under the dialog name plus ".OKCancel"; for example "MsgBox" gives
    ''' "MsgBox.OKCancel", so the panel's acts are addressed separately.
    ''' </summary>
    Friend Overridable Sub SetWinName(ByVal sWinName As String) Implements IWinName.SetWinName
        gAssert(m_sWinName Is Nothing, "")
        m_sWinName = sWinName
        g_MacroManager.RegisterWindow(Me, m_sWinName)
        c_OkCancel.SetWinName(sWinName & ".OKCancel")
    End Sub
#End Region 'IWinName etc

#Region "Added for compatibility with WGenericDlg_New"
    ''' <summary>
    ''' Both setters call Reorganize so that the panel's layout reflects the change at once.
    ''' </summary>
    Protected Property p_IsHintVisible() As Boolean
        Get
            Return c_OkCancel.p_IsHintVisible
        End Get
        Set(ByVal Value As Boolean)
            c_OkCancel.p_IsHintVisible = Value
            c_OkCancel.Reorganize()
        End Set
    End Property
    Protected Property p_IsNameVisible() As Boolean
        Get
            Return c_OkCancel.p_IsNameVisible
        End Get
        Set(ByVal Value As Boolean)
            c_OkCancel.p_IsNameVisible = Value
            c_OkCancel.Reorganize()
        End Set
    End Property
    Friend Sub SetHintVisibility(ByVal bState As Boolean)
        c_OkCancel.p_IsHintVisible = bState
        c_OkCancel.Reorganize()
    End Sub


    ''' <summary>
    ''' The current size is used only when both iWidthNow and iHeightNow are positive; because
    ''' iHeightNow defaults to -1, a call that passes only a width gets the minimum size. For
    ''' example, (300, 150, FixedSize, 0) gives a 300x150 form. FixedSize then caps MaximumSize at
    ''' that size, so the user cannot resize it.
    ''' </summary>
    Friend Sub SetDlgSizeAndPosition(ByVal iMinWidth As Integer _
                                     , ByVal iMinHeight As Integer _
                                     , ByVal SizingPolicy As ESizingPolicy _
                                     , Optional ByVal iWidthNow As Integer = 0 _
                                     , Optional ByVal iHeightNow As Integer = -1)
        If iWidthNow > 0 And iHeightNow > 0 Then
            Me.Size = New Size(iWidthNow, iHeightNow)
        Else
            Me.Size = New Size(iMinWidth, iMinHeight)
        End If
        Me.MinimumSize = New Size(iMinWidth, iMinHeight)
        If SizingPolicy = ESizingPolicy.FixedSize Then
            Me.MaximumSize = New Size(MyBase.Width, MyBase.Height)
        End If
    End Sub

    Overloads Function ShowDialog(ByVal formParent As IWin32Window) As DialogResult
        LocateToCentreOfDialogScreen()
        Return MyBase.ShowDialog(formParent)
    End Function
    ''' <summary>
    ''' The point is used as given; the Manual start position set in the constructor makes the form
    ''' honour it.
    ''' </summary>
    Overloads Function ShowDialog(ByVal formParent As IWin32Window _
                                  , ByVal pointAt As Point) As DialogResult

        Me.Location = pointAt
        Return MyBase.ShowDialog(formParent)
    End Function

    ''' <summary>
    ''' The pending acknowledgement to the macro master is answered only after the form has loaded.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        g_MacroManager.ReplyToPendingAckToMaster()
    End Sub

    ''' <summary>
    ''' Shows the form modally and ignores its DialogResult; the answer comes from the panel's
    ''' p_GenericDlgResult after the form closes.
    ''' </summary>
    Function GetResult(ByVal formParent As IWin32Window) As EGenericDlgResult
        ShowDialog(formParent)
        Return p_Result
    End Function

    ''' <summary>
    ''' A disposed form cannot be shown, so Ignore is returned instead; the Disposed handler below
    ''' sets m_bDisposed.
    ''' </summary>
    Overloads Function ShowDialog() As DialogResult
        LocateToCentreOfDialogScreen()

        If m_bDisposed = False Then
            Return MyBase.ShowDialog()
        Else
            Return DialogResult.Ignore
        End If

    End Function
    Dim m_bDisposed As Boolean = False
    Private Sub WGenericDlg_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_bDisposed = True
    End Sub

    ''' <summary>
    ''' Leaves Location unchanged when no dialog screen is set. For example, screen bounds of
    ''' 0,0,1920,1080 and a 500x150 form give a location of (710, 465).
    ''' </summary>
    Sub LocateToCentreOfDialogScreen()
        If (g_DialogScreen Is Nothing) Then Exit Sub

        Dim bounds As Rectangle = g_DialogScreen.Bounds
        Me.Location = New Point(bounds.Left + CInt((bounds.Width - Me.Width) / 2) _
                                , bounds.Top + CInt(((bounds.Height - Me.Height) / 2)))

    End Sub

    Friend Sub AddHelpLink(ByVal ld As CLinkDesc)
        c_OkCancel.AddHelpLink(ld)
    End Sub


#End Region 'Added for compatibility with WGenericDlg_New

    Friend Sub AddHelpLink(ByVal sText As String, ByVal sLink As String)
        c_OkCancel.AddHelpLink(sText, sLink)
    End Sub

    Friend Sub ClearHelpLinks()
        c_OkCancel.ClearHelpLinks()
    End Sub
    ''' <summary>
    ''' Pins both minimum and maximum to the current size, which fixes the size from then on.
    ''' </summary>
    Friend Sub FixSize()
        Me.MinimumSize = New System.Drawing.Size(Me.Width, Me.Height)

        Me.MaximumSize = New System.Drawing.Size(Me.Width, Me.Height)
    End Sub

    ''' <summary>
    ''' Overridable so that a subclass can report its own result instead of the panel's.
    ''' </summary>
    Friend Overridable ReadOnly Property p_Result() As EGenericDlgResult
        Get
            Return c_OkCancel.p_GenericDlgResult
        End Get
    End Property

    Sub SetHintFont(ByVal dblMultiplier As Double, ByVal HintFontStyle As FontStyle)
        c_OkCancel.SetHintFont(dblMultiplier, HintFontStyle)
    End Sub

    ''' <summary>
    ''' The panel is created with an empty name and the given hint, and sText becomes the form
    ''' title. The macro id is "generic" followed by the current m_idOpened, which is then
    ''' incremented. The Manual start position lets the centring and the point passed to ShowDialog
    ''' take effect.
    ''' </summary>
    Friend Sub New(ByVal store As Store.CStore _
              , Optional ByVal sText As String = "" _
              , Optional ByVal sHint As String = "")
        m_store = store
        MyBase.Text = sText
        c_OkCancel = New WOkCancel(store, "", sHint)
        MyBase.Controls.Add(c_OkCancel)
        c_OkCancel.Dock = DockStyle.Fill

        MyBase.Width = 450
        MyBase.Height = 400

        m_sIdOpened = "generic" & CStr(m_idOpened)
        m_idOpened += 1
        g_MacroManager.DialogOpended(m_sIdOpened, Me)
        MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual


    End Sub

    ''' <summary>
    ''' The name goes to the form title while the panel gets an empty name; the hint is shown only
    ''' when it is not empty.
    ''' </summary>
    Friend Sub SetNameAndHint(ByVal sName As String, ByVal sHint As String)
        MyBase.Text = sName
        c_OkCancel.SetNameAndHint("", sHint)
        Me.p_IsHintVisible = (sHint <> "")
    End Sub

    Friend Sub SetButtonEnableState(ByVal enabledOK As Boolean _
                            , ByVal enabledCancel As Boolean _
                            , ByVal enabledOther As Boolean _
                            , Optional ByVal enabledOther2 As Boolean = False)
        c_OkCancel.SetButtonEnableState(enabledOK, enabledCancel, enabledOther, enabledOther2)
    End Sub

    Friend Sub SetButtons(ByVal eOK As EButtons _
                       , ByVal eCancel As EButtons _
                       , Optional ByVal eOther As EButtons = EButtons.Hide)

        c_OkCancel.SetButtons(eOK, eCancel, eOther)
    End Sub

    Friend Sub SetAutoPositionPadding(ByVal iHorizontal As Integer _
                            , ByVal iVertical As Integer)
        c_OkCancel.SetAutoPositionPadding(iHorizontal, iVertical)
    End Sub

    Friend Sub SetPanel(ByVal c As Control _
                        , ByVal AutoPosition As EAutoPosition)
        c_OkCancel.SetPanel(c, AutoPosition)
    End Sub

    ''' <summary>
    ''' Default results: OK gives OK, Other and Other2 give Retry, and Cancel gives Cancel.
    ''' Subclasses override these to react to their buttons.
    ''' </summary>
    Protected Overridable Function Event_OK() As EEventBtnResult
        Return EEventBtnResult.OK
    End Function
    Protected Overridable Function Event_Other() As EEventBtnResult
        Return EEventBtnResult.Retry
    End Function
    Protected Overridable Function Event_Other2() As EEventBtnResult
        Return EEventBtnResult.Retry
    End Function
    Protected Overridable Function Event_Cancel() As EEventBtnResult
        Return EEventBtnResult.Cancel
    End Function
    Sub SetButtonPackage(ByVal ButtonPackage As EButtonPackage)
        c_OkCancel.SetButtonPackage(ButtonPackage)
    End Sub
    ''' <summary>
    ''' Each of these handlers passes the overridable method's result back to the panel through
    ''' e.m_Result.
    ''' </summary>
    Private Sub c_OkCancel_Event_Cancel(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_BtnResult) Handles c_OkCancel.Event_Cancel
        e.m_Result = Event_Cancel()
    End Sub
    Private Sub c_OkCancel_Event_OK(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_BtnResult) Handles c_OkCancel.Event_OK
        e.m_Result = Event_OK()
    End Sub
    Private Sub c_OkCancel_Event_Other(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_BtnResult) Handles c_OkCancel.Event_Other
        e.m_Result = Event_Other()
    End Sub
    Private Sub c_OkCancel_Event_Other2(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_BtnResult) Handles c_OkCancel.Event_Other2
        e.m_Result = Event_Other2()
    End Sub

    ''' <summary>
    ''' The panel asks for the close, and the form closes itself.
    ''' </summary>
    Private Sub c_OkCancel_Event_RequestClose(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_OkCancel.Event_RequestClose
        Me.Close()
    End Sub
    Friend Sub CloseWithResult(ByVal result As EGenericDlgResult)
        c_OkCancel.CloseWithResult(result)
    End Sub

End Class

''' <summary>
''' Shows a centred single-line text box with OK and Cancel in a fixed 300x150 dialog named
''' "TextInput"; the caller reads p_sText after the dialog closes. m_text is built by its field
''' initializer after MyBase.New and before the rest of the constructor, so SetWinName can already
''' name it.
''' </summary>
Friend Class WGenericDlg_TextInput
    Inherits WGenericDlg
    Private m_text As New CText
    ''' <summary>
    ''' The text box is named with a ".text" suffix, for example "TextInput.text".
    ''' </summary>
    Friend Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        m_text.SetWinName(sWinName & ".text")
    End Sub
    Friend Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        m_text.ClearWinName()
    End Sub

    Sub New(ByVal store As Store.CStore _
            , ByVal sTitle As String)
        MyBase.New(store)

        p_IsHintVisible = False
        p_IsNameVisible = False
        m_text.Width = 250

        m_text.BorderStyle = BorderStyle.FixedSingle

        SetPanel(m_text, EAutoPosition.Centre)
        SetButtons(EButtons.OK, EButtons.Cancel, EButtons.Hide)
        SetHintVisibility(False)

        SetDlgSizeAndPosition(300, 150, ESizingPolicy.FixedSize, 0)
        MyBase.Text = sTitle
        SetWinName("TextInput")
    End Sub
    ''' <summary>
    ''' Unregisters the dialog, panel and text box names once the base close handling has run.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
        ClearWinName()
    End Sub
    ReadOnly Property p_sText() As String
        Get
            Return m_text.Text
        End Get
    End Property
End Class

Friend Class WGenericDlg_MsgBox
    Inherits WGenericDlg

    Private m_buttons As MsgBoxStyle = MsgBoxStyle.OkOnly
    Private m_MsgBoxResult As MsgBoxResult = MsgBoxResult.Ok
    ''' <summary>
    ''' Counts the message boxes open at the same time. The first one is named "MsgBox" and nested
    ''' ones "MsgBox1", "MsgBox2" and so on, so names stay unique while boxes are stacked; OnClosed
    ''' lowers the count.
    ''' </summary>
    Private Shared m_iNumShowing As Integer = 0
    Sub New(ByVal store As Store.CStore _
            , ByVal sTitle As String _
            , ByVal sMsg As String _
            , ByVal Buttons As MsgBoxStyle _
            , Optional ByVal imageType As System.Drawing.Image = Nothing)
        MyBase.New(store, sTitle)

        If m_iNumShowing = 0 Then
            SetWinName("MsgBox")
        Else
            SetWinName("MsgBox" & CStr(m_iNumShowing))
        End If
        m_iNumShowing += 1

        m_buttons = Buttons

        ' Exclamation is treated like OkOnly. Any other value, including combined flags such as
        ' OkCancel with Exclamation, matches no case and reaches gStop.
        Select Case Buttons
            Case MsgBoxStyle.OkOnly, MsgBoxStyle.Exclamation
                SetButtons(EButtons.OK, EButtons.Hide, EButtons.Hide)
            Case MsgBoxStyle.OkCancel
                SetButtons(EButtons.OK, EButtons.Cancel, EButtons.Hide)
            Case MsgBoxStyle.YesNo
                SetButtons(EButtons.Yes, EButtons.No, EButtons.Hide)
            Case MsgBoxStyle.YesNoCancel
                SetButtons(EButtons.Yes, EButtons.No, EButtons.Cancel)

            Case Else
                gStop()

        End Select


        Dim mo As New Label
        mo.AutoSize = False
        mo.TextAlign = ContentAlignment.MiddleCenter
        ' The message font is 1.3 times the label's default size.
        mo.Font = New Font(mo.Font.FontFamily, CSng(mo.Font.Size * 1.3), FontStyle.Regular, mo.Font.Unit)
        mo.Width = 450
        mo.Text = sMsg
        'Work out what the height of the message info should be
        Dim iNum As Integer = 0
        Dim sAll As String = sMsg
        Dim i1 As Integer
        While sAll.Length > 0
            Dim iLenLine As Double
            Dim sLine As String = ""
            Dim i2 As Integer = sAll.IndexOf(CType(Chr(13), Char))
            If i2 >= 0 Then
                sLine = sAll.Substring(0, i2)

                i1 = i2 + 1
            Else

                i1 = sAll.Length
                sLine = sAll
                i2 = -1

            End If

            iLenLine = sLine.Length * mo.Font.Height * 0.4 / mo.Width
            iNum += CInt(System.Math.Truncate(iLenLine) + 1)

            ' i1 is never negative. When the carriage return is the last character, i1 equals the
            ' length, so sAll becomes empty and no extra line is counted.
            If i1 >= 0 And i1 < sAll.Length Then
                sAll = sAll.Substring(i1)
            Else
                sAll = ""
            End If

        End While

        ' Adds one spare line and 20 pixels; for example, 2 lines at font height 20 give
        ' (2+1)*20+20 = 80.
        mo.Height = (iNum + 1) * mo.Font.Height + 20
        'End work out what the height of the message info should be
        Dim pnlMsg As Panel = New Panel
        pnlMsg.BorderStyle = BorderStyle.None
        ' Without an image the panel matches the label. With an image, the image is centred above
        ' the label with a 20-pixel gap.
        If (imageType Is Nothing) Then
            mo.Location = New Point(0, 0)
            pnlMsg.Width = mo.Width
            pnlMsg.Height = mo.Height
            pnlMsg.Controls.Add(mo)
        Else

            Dim iSepar As Integer = 20
            Dim pc As Windows.Forms.PictureBox = New PictureBox

            pc.Image = imageType
            pc.Size = imageType.Size
            pc.Location = New Point(CInt((mo.Width - imageType.Width) / 2), 0)
            pnlMsg.Controls.Add(pc)

            mo.Location = New Point(0, imageType.Height + iSepar)
            pnlMsg.Controls.Add(mo)
            pnlMsg.Size = New Size(mo.Width, mo.Height + imageType.Height + iSepar)

        End If


        Me.p_IsNameVisible = False
        Me.p_IsHintVisible = False
        ' The extra 150 pixels of dialog height make room for the buttons below the panel, and the
        ' width is fixed at 500.
        Dim iHeight As Integer = pnlMsg.Height + 150
        SetPanel(pnlMsg, EAutoPosition.Centre)
        SetDlgSizeAndPosition(500, iHeight, ESizingPolicy.FixedSize, 0)



    End Sub

    ''' <summary>
    ''' Starts as Ok and stays Ok if none of the three button handlers runs before this is read.
    ''' </summary>
    ReadOnly Property p_MsgBoxResult() As MsgBoxResult
        Get

            Return m_MsgBoxResult
        End Get
    End Property

    ''' <summary>
    ''' The first button is OK or Yes depending on the style. All three handlers return OK and keep
    ''' the user's answer in m_MsgBoxResult.
    ''' </summary>
    Protected Overrides Function Event_OK() As EEventBtnResult
        Select Case m_buttons
            Case MsgBoxStyle.OkOnly, MsgBoxStyle.Exclamation
                m_MsgBoxResult = MsgBoxResult.Ok
            Case MsgBoxStyle.OkCancel
                m_MsgBoxResult = MsgBoxResult.Ok
            Case MsgBoxStyle.YesNo
                m_MsgBoxResult = MsgBoxResult.Yes
            Case MsgBoxStyle.YesNoCancel
                m_MsgBoxResult = MsgBoxResult.Yes
        End Select

        Return EEventBtnResult.OK
    End Function
    ''' <summary>
    ''' In the Yes/No styles the Cancel slot holds the No button, so it maps to No.
    ''' </summary>
    Protected Overrides Function Event_Cancel() As EEventBtnResult
        Select Case m_buttons
            Case MsgBoxStyle.OkOnly, MsgBoxStyle.Exclamation
                m_MsgBoxResult = MsgBoxResult.Cancel
            Case MsgBoxStyle.OkCancel
                m_MsgBoxResult = MsgBoxResult.Cancel
            Case MsgBoxStyle.YesNo
                m_MsgBoxResult = MsgBoxResult.No
            Case MsgBoxStyle.YesNoCancel
                m_MsgBoxResult = MsgBoxResult.No
        End Select
        Return EEventBtnResult.OK
    End Function
    ''' <summary>
    ''' Only YesNoCancel shows this third button, and it means Cancel.
    ''' </summary>
    Protected Overrides Function Event_Other() As EEventBtnResult
        Select Case m_buttons
            Case MsgBoxStyle.OkOnly, MsgBoxStyle.Exclamation
                m_MsgBoxResult = MsgBoxResult.Cancel
            Case MsgBoxStyle.OkCancel
                m_MsgBoxResult = MsgBoxResult.Cancel
            Case MsgBoxStyle.YesNo
                m_MsgBoxResult = MsgBoxResult.Cancel
            Case MsgBoxStyle.YesNoCancel
                m_MsgBoxResult = MsgBoxResult.Cancel
        End Select
        Return EEventBtnResult.OK

    End Function

    ''' <summary>
    ''' Unregisters the names and frees this box's slot in the shared count; the assert checks that
    ''' the count never goes below zero.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
        ClearWinName()
        m_iNumShowing -= 1
        gAssert(m_iNumShowing >= 0, "")
    End Sub
End Class

End Namespace
