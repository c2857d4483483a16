' Edits a rich-text document element that is bound to a field of a host element, by wrapping a
' CRichTextEditor that fills the control. Content comes in through SetTextFromTarget_Try, which
' reads the element's RTF buffer from the store into the editor. Content goes out through
' OnEditFinished, which writes the proposed bytes back inside a store write session and creates or
' deletes the document element as needed. Focus, rendering, printing, window names, font and
' display style are forwarded to or from the inner editor. Entering the control requests a tagged
' delayed update and suspends paragraph-command enabling until the control is left.
Option Strict On
Option Explicit On

Imports System
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.UI_Commands
Imports IXTETO.Store
Imports IXTETO.calc

Namespace UI_DocText
    Friend Class CEditControl_BoundRef_DocText
        Inherits IXTETO.GenericUI.CEditControl_BoundRef_Eiid
        Implements IXTETO.general.IPrintable, IXTETO.general.IFocusable


        ''' <summary>
        ''' Inner editor; created in the constructor and set to Nothing by ClearTextBox during
        ''' tear-down.
        ''' </summary>
        Dim WithEvents c_TextBox As CRichTextEditor

        ''' <summary>
        ''' Token returned by SuspendEnabling in OnEnter and handed back to ResumeEnabling in
        ''' OnLeave.
        ''' </summary>
        Dim m_islParaCmdsEnabling As Integer = 0
        Dim m_CmdManager_paras As CCmdManager
        ''' <summary>
        ''' Snapshot of the editor's binary content taken by ProtectCurrentValue and restored when
        ''' an edit is refused.
        ''' </summary>
        Dim m_sProtectedText As Byte()

        Friend Overrides Property p_DisplayStyle() As IXTETO.UI_General.EDisplayStyle
            Get
                Return MyBase.p_DisplayStyle
            End Get
            Set(ByVal Value As IXTETO.UI_General.EDisplayStyle)
                MyBase.p_DisplayStyle = Value
                Me.c_TextBox.p_DisplayStyle = Value
            End Set
        End Property
        Public Overrides Property p_font() As System.Drawing.Font
            Get
                Return Me.Font
            End Get
            Set(ByVal Value As System.Drawing.Font)
                Me.Font = Value
                Me.c_TextBox.Font = Value
            End Set
        End Property
        ''' <summary>
        ''' False once the editor has been released; otherwise the editor's own answer is returned.
        ''' </summary>
        Public Overrides ReadOnly Property p_bIsOkToUpdate() As Boolean
            Get
                Return Me.c_TextBox IsNot Nothing AndAlso Me.c_TextBox.p_bIsOkToUpdate
            End Get

        End Property

        ''' <summary>
        ''' The base tear-down runs before the editor is released.
        ''' </summary>
        Overrides Sub DoTearDown()
            MyBase.DoTearDown()
            Me.ClearTextBox()
        End Sub

        ''' <summary>
        ''' The tagged delayed update later reaches Update_try(ua), where the tag lets the editor be
        ''' refreshed even though the user is now in it. Paragraph-command enabling is suspended
        ''' only if a paragraph command manager has been obtained.
        ''' </summary>
        Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
            MyBase.OnEnter(e)
            m_store.RequestDelayedUpdate(k_sUpdateTag_DocTextDelayedUpdate_Entry)
            If m_CmdManager_paras IsNot Nothing Then m_islParaCmdsEnabling = m_CmdManager_paras.SuspendEnabling
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
            MyBase.OnLeave(e)
            If m_CmdManager_paras IsNot Nothing Then m_CmdManager_paras.ResumeEnabling(m_islParaCmdsEnabling)
        End Sub


        ''' <summary>
        ''' Keeps the editor on the same command manager repository, and picks up the paragraph
        ''' command manager that OnEnter and OnLeave use.
        ''' </summary>
        Protected Overrides Sub Event_CmdManamgerReposotoryChanged()
            MyBase.Event_CmdManamgerReposotoryChanged()
            Me.c_TextBox.SetCmdManamgerReposotory(Me.m_CmdManagerRepository)
            If Me.m_CmdManagerRepository IsNot Nothing Then m_CmdManager_paras = Me.m_CmdManagerRepository.GetCmdManager("PageParasElement")
        End Sub
        Public Overrides ReadOnly Property p_sCheckStateText() As String
            Get
                Return c_TextBox.Text
            End Get
        End Property

        ''' <summary>
        ''' Prints the editor's content shifted right by this control's X position, and undoes the
        ''' shift before returning so the page's Graphics is left as it was found. Only the first
        ''' sub-paragraph (m_iSubPara 0) advances the print position by the editor's top offset, so
        ''' output continued on later pages does not repeat that gap.
        ''' </summary>
        Public Function Print(ByVal PageContext As CPageContext, ByVal PrintPos As CPrintPos) As EPrintPrepState Implements IXTETO.general.IPrintable.Print
            PageContext.m_graphics.TranslateTransform(Me.Location.X, 0)
            If PrintPos.m_iSubPara = 0 Then
                PageContext.MoveNextPrintY(c_TextBox.Top)
            End If
            Dim epps As EPrintPrepState
            epps = c_TextBox.PrintPage(PageContext, PrintPos)
            PageContext.m_graphics.TranslateTransform(-Me.Location.X, 0)

            Return epps
        End Function

        ''' <summary>
        ''' Handles the translation the same way as the grid's Rennder, but passes the caller's
        ''' offset to the editor unchanged.
        ''' </summary>
        Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As IXTETO.general.EOffset)
            MyBase.Rennder(g, offset)
            If offset = EOffset.Location Then
                g.TranslateTransform(Me.Location.X, Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If

            Me.c_TextBox.Rennder(g, offset)

            If offset = EOffset.Location Then
                g.TranslateTransform(-Me.Location.X, -Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If

        End Sub


        Friend Overrides Function GetPrintableInterface() As IXTETO.general.IPrintable
            Return Me
        End Function
        ''' <summary>
        ''' The editor's window name is derived from this control's, with a .DocText suffix.
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            Me.c_TextBox.SetWinName(sWinName & ".DocText")
        End Sub
        ''' <summary>
        ''' The editor's window name is cleared before the reference is dropped, since the editor
        ''' cannot be reached afterwards.
        ''' </summary>
        Public Sub ClearTextBox()
            ClearWinName_TextBox()
            c_TextBox = Nothing
        End Sub
        Public Sub ClearWinName_TextBox()
            If c_TextBox IsNot Nothing Then c_TextBox.ClearWinName()
        End Sub

        Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            ClearWinName_TextBox()

        End Sub

        Public Overrides ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control
            Get
                Return c_TextBox.p_controlFocusTarget
            End Get
        End Property
        Public ReadOnly Property p_eiidDocText() As CEIID
            Get
                Return p_eiidTarget
            End Get
        End Property

        Public Overrides ReadOnly Property p_sTypeName() As String
            Get
                Return "rtf"
            End Get
        End Property
        ''' <summary>
        ''' Snapshot and restore pair: OnEditFinished calls ReinstateProtectedValue to throw away an
        ''' edit the design does not allow.
        ''' </summary>
        Public Overrides Sub ProtectCurrentValue()

            Me.m_sProtectedText = Me.c_TextBox.GetBinary(0)

        End Sub
        Public Overrides Sub ReinstateProtectedValue()

            Me.c_TextBox.SetBinary(Me.m_sProtectedText)
        End Sub
        Public Overrides Sub Test_Validate(ByVal ua As CUpdateArgs)
            bIsNothingOrEmpty(Me.p_eiidDocText)
            MyBase.Test_Validate(ua)

        End Sub
        ''' <summary>
        ''' Mark this and any sub-elements as non-garbage
        ''' </summary>
        ''' <param name="idGarbageCollectionCycle"></param>
        ''' <remarks>Semantics depend on element type. For example, an element may represent
        ''' a specific instance of a field. This is "obvious" garbage, the question being
        ''' "is the field it is an instance of part of the design?" or else marked as relating to the web?
        ''' But in the context of docs, the element may have sub-elements which represent
        ''' things like annotations, which are judged by criteria that operate not on
        ''' the field, but on the sub-element.</remarks>
        Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As CUpdateArgs)
            CBespokeTypeManager_DocText.DocText_MarkNonGarbage(Me.p_eiidDocText, idGarbageCollectionCycle)

        End Sub
        Friend Overrides Overloads Function p_bIsVallid() As Boolean
            Dim b As Boolean
            b = MyBase.p_bIsVallid()
            Return b

        End Function

        ''' <summary>
        ''' Refreshes the editor from the store unless the user is editing; in that case it returns
        ''' OK without touching the text, unless bAllowNextUpdateEvenIfFocussed is set. The text is
        ''' replaced only when loading the target succeeded and reported it as loaded, so a target
        ''' that could not be fully loaded leaves the editor as it is.
        ''' </summary>
        Private Overloads Function Update_try(ByVal bAllowNextUpdateEvenIfFocussed As Boolean) As ETryOpenResult

            Dim ue As ETryOpenResult = ETryOpenResult.OK
            If Not Me.c_TextBox.p_bIsUserEditing Or bAllowNextUpdateEvenIfFocussed Then
                Dim bLoaded As Boolean = True
                ue = EnsureTargetEiidIsAsLoadedAsItCanBe_try(bLoaded)
                If ue = ETryOpenResult.OK Then

                    If bLoaded Then

                        ue = SetTextFromTarget_Try()
                    End If
                End If
            End If
            Return ue
        End Function
        ''' <summary>
        ''' An invalid control reports Invallid without touching the editor. Otherwise the update is
        ''' forced through only when the update args carry the tag that OnEnter requested.
        ''' </summary>
        Overrides Function Update_try(ByVal ua As CUpdateArgs) As ETryOpenResult
            Dim ue As ETryOpenResult = ETryOpenResult.OK
            If Not Me.p_bIsVallid() Then ue = ETryOpenResult.Invallid
            If ue = ETryOpenResult.OK Then ue = Update_try(ua.IsTaggedWith(k_sUpdateTag_DocTextDelayedUpdate_Entry))
            Return ue
        End Function


#Region "Constructors, AttachChild, etc."
        Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal fdBoundDocText As CFieldDef, ByVal bs As BorderStyle, ByVal AccessMode As EAccessMode)
            MyBase.New(store, fdBoundDocText, bs)
            ' The editor is created with vertical scrolling, fills the control, and is read-only
            ' exactly when AccessMode is AccessReadOnly.
            Me.c_TextBox = New CRichTextEditor(store, ERteInitialization.VScroll)
            Me.c_TextBox.Dock = DockStyle.Fill
            c_TextBox.p_ReadOnly = (AccessMode = EAccessMode.AccessReadOnly)
            Me.Controls.Add(c_TextBox)
        End Sub
#End Region
#Region "Eiids"

        Friend Overrides Overloads Function Event_TargetEiidSetAndOpened_try() As ETryOpenResult
            Return SetTextFromTarget_Try()
        End Function
#End Region

        ''' <summary>
        ''' For an occupied id, the element's RTF buffer is read and passed to SetBinary, or Nothing
        ''' is passed when the buffer is absent. For an empty id, the editor is set to empty plain
        ''' text. When the read fails, the editor keeps its previous content.
        ''' UpdateTargetLocalVersion runs on every path, whatever tor is.
        ''' </summary>
        Private Function SetTextFromTarget_Try() As ETryOpenResult
            Dim tor As ETryOpenResult = ETryOpenResult.OK
            If bIsOccupied(Me.p_eiidDocText) Then
                Dim stb() As Byte

                tor = TryGetMyRtfBuffer(m_store, Me.p_eiidDocText, stb)
                If tor = ETryOpenResult.OK Then
                    If stb IsNot Nothing Then
                        Me.c_TextBox.SetBinary(stb)

                    Else
                        Me.c_TextBox.SetBinary(Nothing)
                    End If
                End If

            Else
                Me.c_TextBox.p_PlainText = ""

            End If

            UpdateTargetLocalVersion()
            Return tor
        End Function
        ''' <summary>
        ''' Boolean wrapper that retries once, inside a read session it opens itself, when the first
        ''' try reports NoReadableSession. A negative session index means no session was opened, and
        ''' the result is False. Validity is checked again inside the session, and failing to end
        ''' the session also counts as failure. Any other non-OK result becomes GeneralFailure, so
        ''' only OK yields True.
        ''' </summary>
        Private Function SetTextFromTarget_Val() As Boolean
            Dim tor As ETryOpenResult
            tor = SetTextFromTarget_Try()
            If tor = ETryOpenResult.NoReadableSession Then
                Dim i As Integer
                i = Me.m_store.m_dbs.StartReadSession_att
                If i >= 0 Then
                    If Me.p_bIsVallid Then
                        tor = SetTextFromTarget_Try()
                    Else
                        tor = ETryOpenResult.GeneralFailure
                    End If
                    If Not Me.m_store.m_dbs.EndReadSession_att(i) Then
                        tor = ETryOpenResult.GeneralFailure
                    End If
                End If
            ElseIf tor <> ETryOpenResult.OK Then
                tor = ETryOpenResult.GeneralFailure

            End If

            Return (tor = ETryOpenResult.OK)
        End Function
        Private ReadOnly Property p_fTarget() As CField
            Get
                Return CType(IFieldToField(Me.p_ifTarget), CField)
            End Get

        End Property

        ''' <summary>
        ''' Writes the proposed RTF bytes back to the store. Validating and unknown finalities skip
        ''' the write, while Interimn and Final both write. The base handler runs only if bGood
        ''' stays true and e.m_bOK is not cleared, so a failed write or a refused edit stops it. A
        ''' skipped write, an invalid control or a missing target field leaves bGood true, so the
        ''' base handler still runs.
        ''' </summary>
        Protected Overrides Sub OnEditFinished(ByVal e As CEventArgs_EditFinished)

            Dim bGood As Boolean = True
            If Me.p_bIsVallid And Not (Me.p_fTarget Is Nothing) Then

                Select Case e.m_Finality
                    Case EFinality.Validating
                        GoTo Finished

                    Case EFinality.Interimn

                    Case EFinality.Final
                    Case Else
                        GoTo Finished

                End Select
                Dim i As Integer
                ' The write needs a session index above zero, and validity is checked again once
                ' the session is open.
                i = m_store.m_dbs.StartWriteSession(True)
                If i > 0 Then
                    If p_bIsVallid() Then
                        If Me.EnsureTargetEiidIsAsLoadedAsItCanBe_try(False) = ETryOpenResult.OK Then
                            Dim sError As String
                            ' An empty string means the design allows the edit; any other text is
                            ' passed back as e.m_sError.
                            sError = Me.CheckEditabilityUnderTheDesign()
                            If sError = "" Then


                                Dim bVal() As Byte
                                bVal = CType(e.m_valueProposed, Byte())
                                Dim eiid As CEIID
                                eiid = Me.p_eiidDocText

                                ' With no document element yet, a Nothing value means there is
                                ' nothing to store. Otherwise a child of the doc-text element type
                                ' is created under the host, named after the target field
                                ' definition, and its id is used for the write. If the field
                                ' definition is Nothing, the id stays empty and the write below is
                                ' skipped with bGood still true.
                                If bIsNothingOrEmpty(eiid) Then
                                    If bVal Is Nothing Then
                                    Else
                                        'create child
                                        Dim etDocText As CElementType
                                        etDocText = Me.m_store.p_dd.GetElementType(2200438839020L)
                                        gAssert(etDocText IsNot Nothing, "")
                                        Dim fd As CFieldDef
                                        fd = Me.p_fTarget.m_pd
                                        If fd IsNot Nothing Then
                                            Dim el As CElement
                                            el = Me.p_eiidHost.p_e.CreateNewChildElement_AW(etDocText, fd.m_sName, -999)
                                            eiid = el.p_Eiid
                                        End If
                                    End If
                                Else
                                    ' An existing element has the children of its Text field
                                    ' cleared first, so the new content replaces the old blobs
                                    ' rather than adding to them; if clearing fails, nothing is
                                    ' written.
                                    bGood = eiid.p_e.p_field("Text").DeleteAllChildren_AR_Att = EOpenResult.OK
                                End If


                                If bGood AndAlso Not bIsNothingOrEmpty(eiid) Then
                                    ' A Nothing value deletes the whole document element;
                                    ' otherwise the bytes are stored as a list of blobs in its
                                    ' Text field. Example: an Interimn edit on a control with no
                                    ' document yet and non-empty bytes creates the child, skips
                                    ' the clear, then stores the bytes.
                                    If bVal Is Nothing Then
                                        i = eiid.p_e.Delete_AW
                                        bGood = i = EOpenResult.OK
                                    Else
                                        i = m_store.PutBufferToListOfBlobsUsingATransaction_AR_Att(bVal, eiid.p_e.p_field("Text"))
                                        bGood = i = EOpenResult.OK
                                    End If
                                End If
                            Else
                                'throw away user's changes
                                ReinstateProtectedValue()
                                e.m_sError = sError
                                e.m_bOK = False
                                bGood = False
                            End If
                        End If
                        ' The undo and redo list is cleared after every write attempt on a valid
                        ' control, including refused edits.
                        m_store.Transaction_ClearUndoRedoList()
                    Else
                        'Not valid - will create invalid link
                        bGood = False
                    End If
                    ' A session that fails to end turns the whole edit into a failure, even when
                    ' the write succeeded.
                    If Not m_store.m_dbs.EndWriteSession(-1) Then
                        bGood = False
                    End If
                Else
                    bGood = False
                End If
            End If
Finished:
            If bGood And e.m_bOK Then
                MyBase.OnEditFinished(e)

            End If

        End Sub

        Public Overrides ReadOnly Property p_FieldSize() As EFormatterSize
            Get
                Return EFormatterSize.MultiLine
            End Get
        End Property
        ReadOnly Property Focused() As Boolean
            Get
                Return Me.p_Focused
            End Get
        End Property

        ''' <summary>
        ''' Focus is judged by the inner editor and is false once the editor has been released.
        ''' </summary>
        ReadOnly Property p_Focused() As Boolean Implements IXTETO.general.IFocusable.p_Focused
            Get
                Return (Me.c_TextBox IsNot Nothing) AndAlso IsFocused(Me.c_TextBox)
            End Get
        End Property
        Function MyFocus() As Boolean Implements IXTETO.general.IFocusable.MyFocus
            Return Me.c_TextBox IsNot Nothing AndAlso FocusOn(Me.c_TextBox)
        End Function
        Function Focus() As Boolean
            Return Me.MyFocus
        End Function

        Public Overrides ReadOnly Property p_bIsResizeAvailable() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Marks the navigation as coming from the edit control before passing it on.
        ''' </summary>
        Private Sub c_TextBox_Event_Navigate(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_Navigate) Handles c_TextBox.Event_Navigate
            e.m_NavSource = ENavSource.EditControl
            Me.OnNavigate(e)
        End Sub

        Private Sub c_TextBox_Event_PreferredHeightChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_TextBox.Event_PreferredHeightChanged
            ' The control's preferred height is the editor's preferred height plus the space
            ' outside the display rectangle. Example: an editor height of 200, a Height of 104 and
            ' a DisplayRectangle height of 100 give 204.
            Me.SetPreferredHeight(Me.c_TextBox.p_iPreferredHeight + (Me.Height - Me.DisplayRectangle.Height))
            Me.OnPreferedHeightChanged(e)
        End Sub
        Private Sub c_TextBox_EditFinished(ByVal sender As Object, ByVal ef As IXTETO.UI_General.CEventArgs_EditFinished) Handles c_TextBox.EditFinished
            Me.OnEditFinished(ef)
        End Sub

        ''' <summary>
        ''' Focus changes of the editor are re-raised as focus changes of this control.
        ''' </summary>
        Private Sub c_TextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_TextBox.GotFocus
            Me.OnGotFocus(e)
        End Sub

        Private Sub c_TextBox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_TextBox.LostFocus
            Me.OnLostFocus(e)
        End Sub
    End Class
End Namespace
