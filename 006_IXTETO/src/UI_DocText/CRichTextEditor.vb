' Wraps a rich text editor control in a bordered container, passing the editor's content to the
' host as a byte array and passing its focus, URL and action events back out. When the inner
' editor is entered, the shared command managers for formatting, insertion, clearing, editing and
' undo are enabled, and their enable and toggle states are refreshed from the editor's selection
' report; on leave they are disabled and the selection is cleared. Commands arrive through
' DoCommand_Val, keyed by manager name and command number, and are sent to the editor while store
' garbage collection is suspended. An edit is handed on through OnEditFinished only when the
' binary differs from the last accepted snapshot in m_OldBinary and m_iOldBinaryTrueLen: first as
' a Validating request that can roll the editor back, then as a Final one that replaces the
' snapshot. Printing renders the editor one page at a time, keeping the resume position in the
' print position object between calls.
Imports IXTETO.general
Imports IXTETO.MyRtf_NodeView
Imports IXTETO.Myrtf_NoteTree
Imports IXTETO.General.modGeneral
Imports IXTETO.UI_Commands
Imports IXTETO.FileAccess
Imports IXTETO.TheDialogStuff

Namespace UI_DocText
''' <summary>
''' Class that wraps a Rich Text Box in order to contain it.
''' </summary>
''' <remarks></remarks>
Friend Class CRichTextEditor
    Inherits IXTETO.GenericUI.CMyControl
    Implements ICmdHandler
    Implements IFocusable

    ''' <summary>
    ''' The inner editor. WithEvents binds the Enter, Leave, Validating, focus, URL and action
    ''' handlers below. ClearTe sets it to Nothing, and only the members that test it for Nothing
    ''' stay usable after that.
    ''' </summary>
    Private WithEvents c_te As IXTETO.MyRtf.WMyRtf
    Public Event Event_UrlClicked As IXTETO.MyRtf_NodeView.Eventtype_UrlClicked

    ''' <summary>
    ''' Re-raises the URL event with this wrapper as sender, so listeners see the container rather
    ''' than the inner editor.
    ''' </summary>
    Public Sub OnUrlClicked(ByVal e As IXTETO.MyRtf_NodeView.CEventArgs_URL)
        RaiseEvent Event_UrlClicked(Me, e)
    End Sub

    ''' <summary>
    ''' Forwards to the editor. iTrueLen is ByRef and receives the length the editor reports; the
    ''' saving logic compares that length together with the bytes.
    ''' </summary>
    Public Function GetBinary(ByRef iTrueLen As Integer) As Byte()
        Return c_te.GetBinary(iTrueLen)
    End Function

    ''' <summary>
    ''' Loads content into the editor without touching m_OldBinary, so later validation still
    ''' compares against the last accepted snapshot.
    ''' </summary>
    Public Sub SetBinary(ByVal buffer() As Byte)
        c_te.SetBinary(buffer)
    End Sub

#Region "Housekeeping (construct, destruct, relativity,Container, ClearTearDown,TearDown)"

    Public Overrides Sub ClearHost()
        'Do nothing at the moment
    End Sub

    Public Overrides Property p_font() As System.Drawing.Font
        Get
            Return Me.Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            Me.Font = Value
        End Set
    End Property

    Private m_store As IXTETO.Store.CStore

    ''' <summary>
    ''' The editor is placed at 1,1 with size 98x98 inside a 100x100 container, leaving a one-pixel
    ''' band on every side for the light grey border. Anchoring on all four sides makes it follow
    ''' later container resizes.
    ''' </summary>
    Public Sub New(ByVal store As IXTETO.Store.CStore, _
        Optional ByVal RteInitialization As ERteInitialization = Nothing)

        MyBase.New(BorderStyle.None)
        Me.Tag = CInt(Rnd() * 1000)
        Me.m_store = store

        'Rich Text Editor
        Me.c_te = New IXTETO.MyRtf.WMyRtf()
        Me.Controls.Add(Me.c_te)
        Me.Size = New System.Drawing.Size(100, 100)
        Me.SetAllMargins(0)

        'CRichTextEditor
        Me.c_te.Name = "c_te"
        Me.c_te.TabIndex = 0
        Me.c_te.Size = New System.Drawing.Size(98, 98)
        Me.c_te.Location = New System.Drawing.Point(1, 1)
        Me.SetBorder(1, Color.LightGray)
        Me.c_te.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or _
            AnchorStyles.Right Or AnchorStyles.Top
        Me.c_te.BackColor = System.Drawing.Color.Red

    End Sub

    ''' <summary>
    ''' Starts at 120 and is replaced when the p_PlainText setter reports the editor's preferred
    ''' height; p_iPreferredHeight returns it.
    ''' </summary>
    Protected m_iPreferredHeight As Integer = 120
    ''' <summary>
    ''' Snapshot of the last accepted content and its reported length. Both validation handlers
    ''' compare against it, and it is loaded back into the editor when a Validating edit is
    ''' rejected. m_OldBinary is Nothing until p_PlainText is set or an edit is accepted.
    ''' </summary>
    Protected m_iOldBinaryTrueLen As Integer = 0
    Protected m_OldBinary As Byte()

#End Region 'Housekeeping

#Region "TheDBConnection"
    ''' <summary>
    ''' When True, DoReviewCmdEnabling disables the formatting and insertion commands; cut, copy,
    ''' paste, undo, redo and clear are not affected.
    ''' </summary>
    Protected m_bWLabelMode As Boolean = False
#End Region 'TheDBConnection

#Region "Boring Properties"

#Region "IHTMLText"

    ''' <summary>
    ''' The setter loads the text and then takes the resulting binary as the new baseline, also
    ''' stored in m_valueOld. Text loaded by code therefore matches the snapshot at the next
    ''' validation and is not reported as an edit. Last, it publishes the editor's preferred height.
    ''' </summary>
    Friend Property p_PlainText() As String
        Get
            Return Me.c_te.p_PlainText
        End Get
        Set(ByVal Value As String)
            c_te.p_PlainText = Value
            m_OldBinary = Me.c_te.GetBinary(Me.m_iOldBinaryTrueLen)
            m_valueOld = m_OldBinary
            Me.PreferedHeightChanged(Me.c_te.p_iPreferedHeight)
        End Set
    End Property

    ''' <summary>
    ''' Stores the height before raising the notification, so a handler that reads
    ''' p_iPreferredHeight already gets the new value.
    ''' </summary>
    Private Sub PreferedHeightChanged(ByVal px As Integer)
        m_iPreferredHeight = px
        OnPreferredHeightChanged(New System.EventArgs)
    End Sub

    '-------------------------------

    Protected Overrides Sub DoSetValue(ByVal value As Object)

        ' The value must be a Byte array or Nothing; any other type makes CType throw. The
        ' baseline snapshot is not reset here.
        Me.SetBinary(CType(value, Byte()))
    End Sub

    ''' <summary>
    ''' Returns the full editor binary; the literal 0 fills the ByRef length argument, so the
    ''' reported length is thrown away.
    ''' </summary>
    Public Overrides ReadOnly Property p_Value() As Object
        Get
            Return Me.GetBinary(0)
        End Get
    End Property

#End Region 'IHTMLText

    Public Overrides ReadOnly Property p_bIsResizeAvailable() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property p_iPreferredHeight() As Integer
        Get
            Return Me.m_iPreferredHeight
        End Get
    End Property

    Friend Property p_ReadOnly() As Boolean
        Get
            Return c_te.p_ReadOnly
        End Get
        Set(ByVal Value As Boolean)
            c_te.p_ReadOnly = Value
        End Set
    End Property

    Public Overrides ReadOnly Property p_FieldSize() As IXTETO.General.EFormatterSize
        Get
            Return EFormatterSize.SingleLine
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the editor's plain text. The setter only calls gStop and changes nothing,
    ''' so content has to be set through p_PlainText, SetBinary or DoSetValue.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Return p_PlainText
        End Get
        Set(ByVal Value As String)
            IXTETO.General.modGeneral.gStop()
        End Set
    End Property

#End Region 'Boring Properties

#Region "Input"

#Region "Command Management"

    ''' <summary>
    ''' Filled by name in Event_CmdManamgerReposotoryChanged. They stay Nothing until a repository
    ''' is present, which is why every use checks them first.
    ''' </summary>
    Private m_cmRTF1 As IXTETO.UI_Commands.CCmdManager
    Private m_cmRTF2 As IXTETO.UI_Commands.CCmdManager
    Private m_cmRTF3 As IXTETO.UI_Commands.CCmdManager
    Private m_cmEdit As IXTETO.UI_Commands.CCmdManager
    Private m_cmUndoRedo As IXTETO.UI_Commands.CCmdManager

    ''' <summary>
    ''' Raises edit-started first, enables the four command managers for this handler and takes over
    ''' the undo manager. ReviewCmdEnabling runs last, so the states it writes land on managers that
    ''' are already bound to this control.
    ''' </summary>
    Private Sub c_te_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_te.Enter

        Me.OnEditStarted(New System.EventArgs)

        If (Not m_cmRTF1 Is Nothing) Then m_cmRTF1.Enable(Me)
        If (Not m_cmRTF2 Is Nothing) Then m_cmRTF2.Enable(Me)
        If (Not m_cmRTF3 Is Nothing) Then m_cmRTF3.Enable(Me)
        If (Not Me.m_cmEdit Is Nothing) Then m_cmEdit.Enable(Me)
        If (Not Me.m_cmUndoRedo Is Nothing) Then m_cmUndoRedo.Takeover(Me)
        MyBase.OnEnter(e)
        ReviewCmdEnabling()

    End Sub

    ''' <summary>
    ''' Reverses the enter sequence: disables the managers, gives up the undo manager and clears the
    ''' selection before the base leave runs.
    ''' </summary>
    Private Sub c_te_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_te.Leave

        If (Not m_cmRTF1 Is Nothing) Then m_cmRTF1.Dissable(Me)
        If (Not m_cmRTF2 Is Nothing) Then m_cmRTF2.Dissable(Me)
        If (Not m_cmRTF3 Is Nothing) Then m_cmRTF3.Dissable(Me)
        If (Not Me.m_cmEdit Is Nothing) Then m_cmEdit.Dissable(Me)
        If (Not Me.m_cmUndoRedo Is Nothing) Then m_cmUndoRedo.SurrenderTakeover(Me)
        c_te.ClearSelection()
        MyBase.OnLeave(e)

    End Sub
    ''' <summary>
    ''' Starts only http, https and mailto URLs through the shell. Any exception thrown while
    ''' starting the process is caught and ignored, so a failed launch does not leave the click
    ''' handler.
    ''' </summary>
    Private Sub c_te_Event_UrlClicked(ByVal sender As Object, ByVal e As IXTETO.MyRtf_NodeView.CEventArgs_URL) Handles c_te.Event_UrlClicked
        Try
            If IsBrowsableUrl(e.m_sURL) Then
                System.Diagnostics.Process.Start(e.m_sURL)
            End If
        Catch exception As System.Exception
        End Try
    End Sub
    ''' <summary>
    ''' The text is trimmed and must parse as an absolute URI. A relative path fails TryCreate and
    ''' returns False. An absolute URI with another scheme, such as file, parses but is rejected by
    ''' the scheme test.
    ''' </summary>
    Private Shared Function IsBrowsableUrl(ByVal sUrl As String) As Boolean
        Dim uri As System.Uri = Nothing
        If String.IsNullOrEmpty(sUrl) OrElse Not System.Uri.TryCreate(sUrl.Trim(), System.UriKind.Absolute, uri) Then
            Return False
        End If
        Return uri.Scheme = System.Uri.UriSchemeHttp OrElse _
            uri.Scheme = System.Uri.UriSchemeHttps OrElse _
            uri.Scheme = System.Uri.UriSchemeMailto
    End Function
    Protected Overloads Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
        MyBase.OnHandleCreated(e)
    End Sub
#End Region 'Command Management


#Region "Commands"

    ''' <summary>
    ''' Focuses the control first so the selection that is read belongs to this editor. The dialog
    ''' is prefilled with the selected text; only an OK result inserts the link at the selection,
    ''' and the dialog is disposed in every case.
    ''' </summary>
    Friend Sub Cmd_InsertHyperText()

        modGeneral.FocusOn(Me)

        Dim dlg As UI_General.WGenericDlg_HyperLinkPicker
        dlg = New UI_General.WGenericDlg_HyperLinkPicker(Me.m_store)
        dlg.p_Text = c_te.GetSelectedText()
        dlg.ShowDialog(Me.FindForm())

        If dlg.p_Result = UI_General.EGenericDlgResult.OK Then
            c_te.InsertHyperlinkAtSelection(dlg.p_Text, dlg.p_Code)
        End If
        dlg.Dispose()

    End Sub

#End Region 'Commands

#Region "Commands Implementation"
#End Region 'Commands Implementation

#Region "Input Preperation"
#End Region 'Input Preperation

#End Region 'Input

#Region "Output"

#Region "Printing"

    ''' <summary>
    ''' PrintPos.m_iSubPara holds where rendering resumes; 0 means the start of the content. If
    ''' printing starts fresh on a page that is not at its top and the first line is taller than the
    ''' space left, nothing is drawn, the rest of the page is used up and OffPage is returned.
    ''' Otherwise one page is rendered from the resume position.
    ''' </summary>
    Friend Function PrintPage(ByVal PageContext As CPageContext, ByVal PrintPos As CPrintPos) As IXTETO.General.EPrintPrepState

        'This method assumes that the container is positioned at PageContext.m_MarginedPageBounds.Top
        Dim iBottomOfLastLine As Integer
        Dim iLeadingLineWidth As Integer
        Dim iHeightOfNextLine As Integer

        ' Moves the origin to this control's location for drawing; the matching translation at the
        ' end restores the transform the caller passed in.
        PageContext.m_graphics.TranslateTransform(Me.Location.X, CSng(Me.Location.Y), Drawing2D.MatrixOrder.Prepend)

        Dim iOffsetX As Integer = CType(PageContext.m_graphics.Transform.OffsetX, Integer)
        Dim iOffsetY As Integer = CType(PageContext.m_graphics.Transform.OffsetY, Integer)

        Dim iGap As Integer = Me.p_HGap


        Dim iSpaceAvailavle As Integer = PageContext.p_iPageHeightRemaining
        Dim bSubStartIsTooBig As Boolean = False
        If Not (PrintPos.m_iSubPara <> 0 Or PageContext.m_PageTop <> EPageTop.No) Then
            iHeightOfNextLine = -1
            If Me.c_te.GetLineInfo(0, 0, 0, iHeightOfNextLine) Then
                If iHeightOfNextLine > 0 Then
                    bSubStartIsTooBig = iHeightOfNextLine > PageContext.p_iPageHeightRemaining
                End If
            End If
        End If

        ' OffPage stays the result only in the too-big case; both render branches replace it.
        Dim eRt As EPrintPrepState = EPrintPrepState.OffPage
        If bSubStartIsTooBig Then
        Else
            iHeightOfNextLine = -1
            ' The editor renders what fits into the remaining height and returns the bottom of its
            ' last drawn line. A positive value in iHeightOfNextLine means content is left over.
            iBottomOfLastLine = Me.c_te.RenderOnePage(PrintPos.m_iSubPara, PageContext.p_iPageHeightRemaining, PageContext.m_graphics, iHeightOfNextLine)
            If iHeightOfNextLine > 0 Then
                ' The leftover value becomes the resume position for the next call, and
                ' LastVisible tells the caller this block continues on a later page.
                PrintPos.m_iSubPara = iHeightOfNextLine
                PageContext.MoveNextPrintY(iBottomOfLastLine)
                eRt = EPrintPrepState.LastVisible
            Else
                ' -1 marks the content as fully printed, so the block reports Visible.
                PrintPos.m_iSubPara = -1
                PageContext.MoveNextPrintY(iBottomOfLastLine)
                eRt = EPrintPrepState.Visible
            End If
        End If

        If bSubStartIsTooBig Then
            ' Uses up the whole remaining height so the caller moves to a new page before retrying
            ' this block.
            PageContext.MoveNextPrintY(PageContext.p_iPageHeightRemaining)
            eRt = EPrintPrepState.OffPage
        End If

        PageContext.m_graphics.TranslateTransform(-Me.Location.X, CSng(-Me.Location.Y), Drawing2D.MatrixOrder.Prepend)

        Return eRt
    End Function

    ''' <summary>
    ''' After the base render, optionally moves the origin to this control's location, measures the
    ''' lines from m_iPrintStartLine to m_iPrintFinishLine and builds a clip rectangle. The saved
    ''' clip region and transform are put back before returning, so the Graphics object leaves in
    ''' the state it arrived in.
    ''' </summary>
    Friend Overloads Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As General.EOffset)

        MyBase.Rennder(g, offset)

        If offset = General.EOffset.Location Then
            g.TranslateTransform(Me.Location.X, CSng(Me.Location.Y), Drawing2D.MatrixOrder.Prepend)
        End If

        Dim iBottomY As Integer

        Dim matOriginal As Drawing2D.Matrix
        matOriginal = g.Transform
        Dim iMysteryDeltaY As Integer = 10
        If c_te.GetLineInfo(Me.m_iPrintStartLine, iBottomY, 0, 0) Then
            Dim iBottomTest As Integer
            If c_te.GetLineInfo(Me.m_iPrintFinishLine, 0, iBottomTest, 0) Then
                ' Span from the top of the start line to the bottom of the finish line plus
                ' iMysteryDeltaY. Example: top 100 and bottom 400 give 310.
                Dim iHeight As Integer = iBottomTest - iBottomY + iMysteryDeltaY

                Dim iGClipX As Integer = -6 + CType(g.Transform.OffsetX, Integer)
                Dim iGClipY As Integer = -iMysteryDeltaY + -CType(g.Transform.OffsetY, Integer)
                Dim iGClipW As Integer = Me.p_HGap - 30
                Dim iGClipH As Integer = iHeight
                Dim rectGClip As New Rectangle(-iGClipX, -iGClipY, -iGClipW, -iGClipH)
                Dim regClip As Region
                regClip = g.Clip
                g.SetClip(rectGClip, Drawing2D.CombineMode.Intersect)
                g.Clip = regClip

            End If
        End If
        g.Transform = matOriginal

        If offset = General.EOffset.Location Then
            g.TranslateTransform(-Me.Location.X, CSng(-Me.Location.Y), Drawing2D.MatrixOrder.Prepend)
        End If

    End Sub

    ''' <summary>
    ''' Returns only the top and bottom of a line; the literal 0 discards the line height.
    ''' </summary>
    Friend Function GetLineYs(ByVal iLine As Integer, ByRef iTop As Integer, ByRef iBottom As Integer) As Boolean
        Return Me.GetLineInfo(iLine, iTop, iBottom, 0)
    End Function

    ''' <summary>
    ''' Delegates to the editor. Callers in this class treat False as "no information for this line"
    ''' and skip their measurement.
    ''' </summary>
    Friend Function GetLineInfo(ByVal iLineNo As Integer, ByRef iTop As Integer, ByRef iBottom As Integer, _
        ByRef iLineHeight As Integer) As Boolean

        Return c_te.GetLineInfo(iLineNo, iTop, iBottom, iLineHeight)

    End Function

#End Region 'Printing

#Region "Save Load"

    ''' <summary>
    ''' The editor's name is this container's name with ".tern" appended, so it follows every rename
    ''' of the container.
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_te.SetWinName(MyBase.p_sWinName + ".tern")
    End Sub

    ''' <summary>
    ''' Clears the editor's name before dropping the reference. After this, only members that test
    ''' c_te for Nothing remain usable; the others use c_te directly and must not be called after
    ''' teardown.
    ''' </summary>
    Public Sub ClearTe()
        Me.ClearWinName_Te()
        Me.c_te = Nothing
    End Sub
    Public Sub ClearWinName_Te()
        If Not Me.c_te Is Nothing Then c_te.ClearWinName()
    End Sub

    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        Me.ClearWinName_Te()
    End Sub

    Public ReadOnly Property p_sWinName() As String Implements ICmdHandler.p_sWinName
        Get
            Return MyBase.p_sWinName
        End Get
    End Property

#End Region 'Save Load

#End Region 'Output

#Region "Others"

    ''' <summary>
    ''' Focus requests aimed at this control go to the inner editor.
    ''' </summary>
    Public Overrides ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control
        Get
            Return Me.c_te
        End Get
    End Property
    Public Overrides Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs)

    End Sub

    ''' <summary>
    ''' Copies every background change of the container onto the editor, replacing the colour set in
    ''' the constructor.
    ''' </summary>
    Protected Overrides Sub OnBackColorChanged(ByVal e As System.EventArgs)
        Me.c_te.BackColor = Me.BackColor
        MyBase.OnBackColorChanged(e)
    End Sub
    Public Property p_backcolor() As System.Drawing.Color
        Get
            Return Me.c_te.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Me.BackColor = Value
            Me.c_te.BackColor = Value

        End Set
    End Property

#End Region 'Others

    ''' <summary>
    ''' The setter refreshes the command states at once, so label mode takes effect while the
    ''' control is entered.
    ''' </summary>
    Friend Property p_WLabelMode() As Boolean
        Get
            Return m_bWLabelMode
        End Get
        Set(ByVal Value As Boolean)
            m_bWLabelMode = Value
            ReviewCmdEnabling()
        End Set
    End Property

    ''' <summary>
    ''' Fetches each manager by name from the repository. If the repository is Nothing, the
    ''' previously fetched managers are kept.
    ''' </summary>
    Protected Overrides Sub Event_CmdManamgerReposotoryChanged()
        MyBase.Event_CmdManamgerReposotoryChanged()
        If Not m_CmdManagerRepository Is Nothing Then
            Me.m_cmRTF1 = m_CmdManagerRepository.GetCmdManager("RTF1")
            Me.m_cmRTF2 = m_CmdManagerRepository.GetCmdManager("RTF2")
            Me.m_cmRTF3 = m_CmdManagerRepository.GetCmdManager("RTF3")
            Me.m_cmEdit = m_CmdManagerRepository.GetCmdManager("Edit")
            Me.m_cmUndoRedo = m_CmdManagerRepository.GetCmdManager("ActionQue")
        End If
    End Sub

    Private Sub c_te_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_te.Click

    End Sub

    ''' <summary>
    ''' Fits the editor inside the container's margins after the base layout. OnResize calls this
    ''' before the base resize handling, so the layout is already updated when Resize listeners run.
    ''' </summary>
    Friend Overrides Sub Reformat()
        MyBase.Reformat()
        Me.PositionInsideMargins(Me.c_te)
    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        Me.Reformat()
        MyBase.OnResize(e)
    End Sub


    ''' <summary>
    ''' Sends the display style to the editor as well, so both render the same way.
    ''' </summary>
    Friend Overrides Property p_DisplayStyle() As IXTETO.UI_General.EDisplayStyle
        Get
            Return MyBase.p_DisplayStyle
        End Get
        Set(ByVal value As IXTETO.UI_General.EDisplayStyle)
            MyBase.p_DisplayStyle = value
            Me.c_te.p_DisplayStyle = value
        End Set
    End Property

    ''' <summary>
    ''' Suspends store garbage collection and resumes it with the same returned value at the end. A
    ''' fresh property collection is built for each call, and command states are reviewed after
    ''' every command.
    ''' </summary>
    Public Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements ICmdHandler.DoCommand_Val
        Dim iDelay As Integer = m_store.SuspendGarbageCollection()
        Dim ColProperties As New System.Collections.ObjectModel.Collection(Of IXTETO.Myrtf_NoteTree.CPropertyValue)
        Select Case sID
            Case "ActionQue"

                Select Case CmdId
                    Case 1
                        ' ActionQue numbering: 1 is redo, 0 is undo.
                        c_te.Cmd_Redo()
                    Case 0
                        c_te.Cmd_Undo()

                End Select

            Case "RTF1"

                Select Case CmdId
                    Case 11
                        c_te.Cmd_Properties()
                    Case 8

                        ' Bold, Italics and Underlined send the manager's current toggle state for
                        ' the same command number. That state is the one DoReviewCmdEnabling last
                        ' wrote from the selection report.
                        ColProperties.Add(New CPropertyValue("Bold", CType(Me.m_cmRTF1.p_CmdToggledState(8), Object)))
                        c_te.AlterSelectionPropertiesWithRecord(ColProperties)

                    Case 7
                        c_te.Cmd_SetSelectionFontFromUserWithRecord()
                    Case 9
                        ColProperties.Add(New CPropertyValue("Italics", CType(Me.m_cmRTF1.p_CmdToggledState(9), Object)))
                        c_te.AlterSelectionPropertiesWithRecord(ColProperties)
                    Case 10
                        ColProperties.Add(New CPropertyValue("Underlined", CType(Me.m_cmRTF1.p_CmdToggledState(10), Object)))
                        c_te.AlterSelectionPropertiesWithRecord(ColProperties)

                    ' Alignment commands: 0 is Mid, 1 is Left, 4 is Right. These match the toggle
                    ' states set in DoReviewCmdEnabling.
                    Case 0
                        ColProperties.Add(New CPropertyValue("Allign", EParaAligh.Mid))
                        c_te.AlterSelectionPropertiesWithRecord(ColProperties)
                    Case 1
                        ColProperties.Add(New CPropertyValue("Allign", EParaAligh.Left))
                        c_te.AlterSelectionPropertiesWithRecord(ColProperties)
                    Case 4
                        ColProperties.Add(New CPropertyValue("Allign", EParaAligh.Right))
                        c_te.AlterSelectionPropertiesWithRecord(ColProperties)

                    ' Commands 2 and 3 change the first indent delta by +1 and -1, and commands 5
                    ' and 6 change the second by +1 and -1. They are enabled by the "Indent" and
                    ' "Hang" report entries respectively.
                    Case 2

                        c_te.ApplyIndentDeltasToSelectionWithRecord(1, 0)
                    Case 3

                        c_te.ApplyIndentDeltasToSelectionWithRecord(-1, 0)
                    Case 5
                        c_te.ApplyIndentDeltasToSelectionWithRecord(0, 1)
                    Case 6
                        c_te.ApplyIndentDeltasToSelectionWithRecord(0, -1)
                        c_te.AlterSelectionPropertiesWithRecord(ColProperties)

                End Select
            ' RTF2: 0 inserts a picture chosen by the user, 1 opens the hyperlink dialog.
            Case "RTF2"

                Select Case CmdId
                    Case 0

                        c_te.InsertPictureFromUserWithRecord()

                    Case 1
                        Cmd_InsertHyperText()
                End Select
            Case "RTF3"
                Select Case CType(CmdId, UI_General.ECmdsRTF3)
                    Case UI_General.ECmdsRTF3.Clear
                        ' Setting the editor's text drops its undo records, so leaving would not
                        ' count the clear as an edit. It is handed on here as a final edit, and an
                        ' accepted clear becomes the new m_OldBinary, as in OnValidated.
                        If UI_General.modUI_General.MyMsgBox("This action will clear everything in the text control and can not be undone.  Do you want to proceed?", MsgBoxStyle.YesNo, "Warning", Nothing) = MsgBoxResult.Yes Then
                            c_te.p_PlainText = ""
                            Dim iTrueLen As Integer = 0
                            Dim buf As Byte() = Me.c_te.GetBinary(iTrueLen)
                            Dim ea As New UI_General.CEventArgs_EditFinished(UI_General.EFinality.Final, buf)
                            Me.OnEditFinished(ea)
                            If ea.m_bOK Then
                                Me.m_OldBinary = buf
                                Me.m_iOldBinaryTrueLen = iTrueLen
                            End If
                        End If
                End Select
            ' Edit numbering: 0 is cut, 1 is copy, 2 is paste. The same numbers are gated by the
            ' Cut, Copy and Paste flags in DoReviewCmdEnabling.
            Case "Edit"
                Select Case CmdId
                    Case 1
                        c_te.Cmd_Copy()
                    Case 0
                        c_te.Cmd_Cut()
                    Case 2
                        c_te.Cmd_Paste()
                End Select

        End Select
        m_store.ResumeGarbageCollection(iDelay)
        ReviewCmdEnabling()

    End Sub

    Private Sub ReviewCmdEnabling()
        DoReviewCmdEnabling()

    End Sub

    ''' <summary>
    ''' Does nothing unless p_bIsEntered. It reads the editor's command flags and selection report
    ''' once. Each formatting command is enabled when the report contains its property and label
    ''' mode is off, and the toggle states come from IsValue on that report.
    ''' </summary>
    Private Sub DoReviewCmdEnabling()
        If Me.p_bIsEntered Then
            Dim rf As IXTETO.MyRtf.CPropertiesReport
            Dim eFlags As IXTETO.MyRtf_NodeView.ERtfCmdFlags = c_te.GetCmdReview()
            rf = c_te.GetSelectionReport()

            If Not (Me.m_cmRTF1 Is Nothing) Then
                Me.m_cmRTF1.SetCmdEnableState(11, (rf.Contains("PropertiesDialog")) And Not (Me.m_bWLabelMode))

                Me.m_cmRTF1.SetCmdEnableState(0, (rf.Contains("Allign")) And Not (Me.m_bWLabelMode))
                Me.m_cmRTF1.SetCmdEnableState(1, (rf.Contains("Allign")) And Not (Me.m_bWLabelMode))
                Me.m_cmRTF1.SetCmdEnableState(4, (rf.Contains("Allign")) And Not (Me.m_bWLabelMode))

                Me.m_cmRTF1.p_CmdToggledState(0) = rf.IsValue("Allign", EParaAligh.Mid)
                Me.m_cmRTF1.p_CmdToggledState(1) = rf.IsValue("Allign", EParaAligh.Left)
                Me.m_cmRTF1.p_CmdToggledState(4) = rf.IsValue("Allign", EParaAligh.Right)

                Me.m_cmRTF1.SetCmdEnableState(2, (rf.Contains("Indent")) And Not (Me.m_bWLabelMode))
                Me.m_cmRTF1.SetCmdEnableState(3, (rf.Contains("Indent")) And Not (Me.m_bWLabelMode))
                Me.m_cmRTF1.SetCmdEnableState(7, (1 And Not (Me.m_bWLabelMode)))

                Me.m_cmRTF1.SetCmdEnableState(8, (rf.Contains("Bold")) And Not (Me.m_bWLabelMode))
                Me.m_cmRTF1.SetCmdEnableState(9, (rf.Contains("Italics")) And Not (Me.m_bWLabelMode))
                Me.m_cmRTF1.SetCmdEnableState(10, (rf.Contains("Underlined")) And Not (Me.m_bWLabelMode))

                Me.m_cmRTF1.p_CmdToggledState(8) = rf.IsValue("Bold", True)
                Me.m_cmRTF1.p_CmdToggledState(9) = rf.IsValue("Italics", True)
                Me.m_cmRTF1.p_CmdToggledState(10) = rf.IsValue("Underlined", True)

                Me.m_cmRTF1.SetCmdEnableState(5, (rf.Contains("Hang")) And Not (Me.m_bWLabelMode))
                Me.m_cmRTF1.SetCmdEnableState(6, (rf.Contains("Hang")) And Not (Me.m_bWLabelMode))
            End If

            If Not (Me.m_cmRTF2 Is Nothing) Then
                Me.m_cmRTF2.SetCmdEnableState(0, (1 And Not (Me.m_bWLabelMode)))
                Me.m_cmRTF2.SetCmdEnableState(1, Not (Me.m_bWLabelMode))
            End If
            If Not (Me.m_cmEdit Is Nothing) Then
                ' Each Edit command follows one bit of the flags. Example: flags holding Copy but
                ' not Cut enable copy and disable cut.
                m_cmEdit.SetCmdEnableState(0, (Not (eFlags And ERtfCmdFlags.Cut) = 0))
                m_cmEdit.SetCmdEnableState(1, (Not (eFlags And ERtfCmdFlags.Copy) = 0))
                m_cmEdit.SetCmdEnableState(2, (Not (eFlags And ERtfCmdFlags.Paste) = 0))
            End If
            If Not (Me.m_cmUndoRedo Is Nothing) Then
                ' Only while this control holds the undo manager after Takeover. The two True
                ' calls are overwritten right away, so the final states are the editor's undo and
                ' redo availability.
                If (Me.m_cmUndoRedo.p_CmdHandler Is Me) Then
                    Me.m_cmUndoRedo.SetCmdEnableState(0, True)
                    Me.m_cmUndoRedo.SetCmdEnableState(1, True)
                    Me.m_cmUndoRedo.SetCmdEnableState(0, Me.c_te.p_bUndoAvailable)
                    Me.m_cmUndoRedo.SetCmdEnableState(1, Me.c_te.p_bRedoAvailable)
                End If
            End If
            ' RTF3 command 1 is enabled whenever the control is entered, regardless of label mode.
            If Not (Me.m_cmRTF3 Is Nothing) Then
                Me.m_cmRTF3.SetCmdEnableState(1, True)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Every editor action triggers a review, so toggles and enable states follow the selection as
    ''' it moves.
    ''' </summary>
    Private Sub c_te_Action(ByVal Sender As Object, ByVal e As System.EventArgs) Handles c_te.Event_Action
        Me.ReviewCmdEnabling()
    End Sub

#Region "Saving logic"
    ''' <summary>
    ''' Compares lengths first, then walks b2 with an enumerator in step with b1 and stops at the
    ''' first mismatch. Example: {1,2,3} against {1,2,4} returns False at the third byte; two empty
    ''' arrays return True.
    ''' </summary>
    Public Function CompareBinaries(ByVal b1() As Byte, ByVal b2() As Byte) As Boolean
        If b1.Length <> b2.Length Then
            Return False
        Else

            Dim ie As IEnumerator = b2.GetEnumerator
            For Each b As Byte In b1
                ie.MoveNext()
                If b <> CType(ie.Current, Byte) Then
                    Return False
                End If
            Next
            Return True
        End If
    End Function
    ''' <summary>
    ''' An edit is reported only if its length differs from the snapshot, or a snapshot exists and
    ''' the bytes differ, and the editor says the user edited it. A rejected edit reloads the
    ''' snapshot. e.Cancel is never set, so this handler never keeps focus in the editor.
    ''' </summary>
    Private Sub c_te_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles c_te.Validating
        Dim iTrueLen As Integer = 0
        Dim buf As Byte() = Me.c_te.GetBinary(iTrueLen)
        ' Only text that differs from the last accepted binary, in length or in bytes, is handed on.
        If iTrueLen <> Me.m_iOldBinaryTrueLen OrElse (Me.m_OldBinary IsNot Nothing AndAlso Not CompareBinaries(buf, Me.m_OldBinary)) Then
            If Me.c_te.HasBeenEditedByUser Then
                Dim ea As New UI_General.CEventArgs_EditFinished(UI_General.EFinality.Validating, buf)
                Me.OnEditFinished(ea)
                If Not ea.m_bOK Then
                    Me.c_te.SetBinary(Me.m_OldBinary)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same change test as in c_te_Validating, but reported as Final. An accepted edit becomes the
    ''' new snapshot, so the same content is not reported again.
    ''' </summary>
    Protected Overrides Sub OnValidated(ByVal e As System.EventArgs)
        MyBase.OnValidated(e)
        Dim iTrueLen As Integer = 0
        Dim buf As Byte() = Me.c_te.GetBinary(iTrueLen)
        If iTrueLen <> Me.m_iOldBinaryTrueLen OrElse (Me.m_OldBinary IsNot Nothing AndAlso Not CompareBinaries(buf, Me.m_OldBinary)) Then
            If Me.c_te.HasBeenEditedByUser Then
                Dim ea As New UI_General.CEventArgs_EditFinished(UI_General.EFinality.Final, buf)
                Me.OnEditFinished(ea)
                If ea.m_bOK Then
                    Me.m_OldBinary = buf
                    Me.m_iOldBinaryTrueLen = iTrueLen
                Else
                End If
            End If
        End If

    End Sub
#End Region 'Saving logic

    ''' <summary>
    ''' Passes the editor's focus changes on as the container's own GotFocus and LostFocus.
    ''' </summary>
    Private Sub c_te_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_te.GotFocus
        Me.OnGotFocus(e)
    End Sub

    Private Sub c_te_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_te.LostFocus
        Me.OnLostFocus(e)
    End Sub

    Private Sub c_te_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_te.SizeChanged
        Dim i As Integer
        i = 9
    End Sub

    ''' <summary>
    ''' Set by OnEnter and cleared by OnLeave; p_bIsOkToUpdate and p_bIsUserEditing read it. The
    ''' print start and finish lines are read only by Rennder and default to 0.
    ''' </summary>
    Protected m_bEntered As Boolean = False
    Protected m_iPrintStartLine As Integer = 0
    Protected m_iPrintFinishLine As Integer = 0

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        m_bEntered = True
        MyBase.OnEnter(e)
    End Sub

    ''' <summary>
    ''' The flag is cleared only after the base leave, so handlers that run during it still see the
    ''' control as entered.
    ''' </summary>
    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)
        m_bEntered = False
    End Sub

    ''' <summary>
    ''' Reports False while the user is inside the control and True otherwise.
    ''' </summary>
    Public Overrides ReadOnly Property p_bIsOkToUpdate() As Boolean
        Get
            Return Not Me.m_bEntered
        End Get
    End Property

#Region "IFocusable"
    Public ReadOnly Property Focused() As Boolean
        Get
            Return p_Focused
        End Get
    End Property

    ''' <summary>
    ''' Runs the base teardown first and then drops the inner editor through ClearTe.
    ''' </summary>
    Public Overrides Sub DoTearDown()
        MyBase.DoTearDown()
        ClearTe()
    End Sub
    ''' <summary>
    ''' False once the editor has been dropped; otherwise it reflects whether the editor itself has
    ''' focus.
    ''' </summary>
    Public ReadOnly Property p_Focused() As Boolean Implements IFocusable.p_Focused
        Get
            Return (Not Me.c_te Is Nothing) AndAlso modGeneral.IsFocused(Me.c_te)
        End Get
    End Property
    Public Function MyFocus() As Boolean Implements IFocusable.MyFocus
        Return (Not Me.c_te Is Nothing) AndAlso modGeneral.FocusOn(Me.c_te)
    End Function
    ''' <summary>
    ''' Sends focus requests through MyFocus, so focusing the container lands on the editor and
    ''' fails once the editor is dropped.
    ''' </summary>
    Public Function Focus() As Boolean
        Return MyFocus()
    End Function

    Public Function ContainsFocus() As Boolean
        Return Not (Me.c_te Is Nothing) AndAlso Me.c_te.ContainsFocus
    End Function
#End Region

    Friend ReadOnly Property p_bIsUserEditing() As Boolean
        Get
            Return m_bEntered
        End Get
    End Property

    ''' <summary>
    ''' The text used for the check state is the editor's plain text.
    ''' </summary>
    Public Overrides ReadOnly Property p_sCheckStateText() As String
        Get
            Return Me.p_PlainText
        End Get
    End Property
End Class
End Namespace
