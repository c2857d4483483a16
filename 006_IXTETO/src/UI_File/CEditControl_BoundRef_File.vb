' Edits a reference field that points at a file element in the store, showing it through a
' renderer container (m_rencon) and a small drop-down button that pops up a context menu of
' commands numbered 0 to 7. DoCommand_Val dispatches those numbers to handlers that load a disk
' file's bytes into the element's "Body" field, write copies out to a per-database checkout
' folder, start them with the shell, and record check-out state in the "CheckedOutTo" and
' "CheckOutPath" fields. m_fileInfo is the shared snapshot of the target file; Event_TargetChanged
' refreshes it, and it drives both rendering and ReviewCmdEnabling. Handlers that write open a
' database write session, refresh and re-validate the target inside it, change the fields, clear
' the undo/redo list and end the session before re-rendering.
Imports System.IO
Imports IXTETO.Element
Imports IXTETO.General
Imports IXTETO.GenericUI
Imports IXTETO.Macro
Imports IXTETO.Store
Imports IXTETO.UI_Commands
Imports IXTETO.UI_General
Imports IXTETO.UI_User
Namespace UI_File

Friend Class CEditControl_BoundRef_File
    Inherits CEditControl_BoundRef_Eiid
    Implements ICmdHandler, IFocusable

#Region " Hierarchy"


    ''' <summary>
    ''' Child control that draws and takes focus for the file; focus, rendering, naming and menu
    ''' placement all go through it, and once ClearRenCon sets it to Nothing those paths fall back
    ''' to Nothing-checks.
    ''' </summary>
    Private WithEvents m_rencon As CRencon

    ''' <summary>
    ''' Reused for each "load file" browse, so its settings are reassigned in full every time before
    ''' it is shown.
    ''' </summary>
    Private m_OpenFileDialog As New COpenFileDialog

    ''' <summary>
    ''' Small button placed to the right of m_rencon by Format; clicking it shows the same context
    ''' menu as a right click.
    ''' </summary>
    Private WithEvents c_btnCmdMenu As New CBtn_DropDown

    ''' <summary>
    ''' Filled from a shared menu strip in the constructor and unhooked in DoTearDown; its Opening
    ''' event re-evaluates which commands are enabled.
    ''' </summary>
    Private WithEvents m_ContextMenu As CContextMenuStrip

    ''' <summary>
    ''' True only while a modal open or save dialog from this control is on screen.
    ''' </summary>
    Private m_bBrowseInProgress As Boolean = False

    ''' <summary>
    ''' Snapshot of the target file's name, check-out user and check-out path. Nothing means no file
    ''' is loaded, which p_bFileLoaded and the command enabling both test.
    ''' </summary>
    Private m_fileInfo As CFileInfo
    ''' <summary>
    ''' Starts as the global file command manager and is replaced by the repository's "FileRef"
    ''' manager whenever the repository changes.
    ''' </summary>
    Private m_CmdManager As UI_Commands.CCmdManager

    ''' <summary>
    ''' Keeps the child controls on the same font as this control, so p_font setting Font reaches
    ''' them too.
    ''' </summary>
    Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
        MyBase.OnFontChanged(e)
        c_btnCmdMenu.Font = Font
        m_rencon.Font = Font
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
    ''' Tear-down releases the shared menu reference and the dialog, then clears the rencon's window
    ''' name before dropping it, so nothing keeps pointing back at this control.
    ''' </summary>
    Public Overrides Sub DoTearDown()

        MyBase.DoTearDown()

        CContextMenuStrip.SetGeneralRef(m_ContextMenu, Nothing)
        m_OpenFileDialog = Nothing
        ClearRenCon()
    End Sub

#End Region ' Hierarchy

#Region "Clipboard"


    ''' <summary>
    ''' The base class is told first so that m_CmdManagerRepository is current before the "FileRef"
    ''' manager is looked up; with no repository the previous manager is kept.
    ''' </summary>
    Protected Overrides Sub Event_CmdManamgerReposotoryChanged()
        MyBase.Event_CmdManamgerReposotoryChanged()
        If Not m_CmdManagerRepository Is Nothing Then
            m_CmdManager = m_CmdManagerRepository.GetCmdManager("FileRef")
        End If
    End Sub

#End Region ' Clipboard


#Region "Text"

    Public Overrides ReadOnly Property p_sCheckStateText() As String
        Get
            ' After tear-down there is no rencon to ask, so a fixed text is returned instead of
            ' failing.
            If Not m_rencon Is Nothing Then
                Return m_rencon.p_sCheckStateText
            Else
                Return "Torn Down"
            End If
        End Get
    End Property


#End Region 'Text

#Region "Render"

    Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As EOffset)
        ' With EOffset.Location the child draws in the parent's coordinates, so the graphics is
        ' shifted by this control's location before the rencon renders and shifted back after. The
        ' two translations must match or later drawing on g would be offset; e.g. at Location (30,
        ' 12) it moves by (+30, +12) then (-30, -12).
        MyBase.Rennder(g, offset)

        If offset = EOffset.Location Then
            g.TranslateTransform(Me.Location.X, Me.Location.Y, Drawing.Drawing2D.MatrixOrder.Prepend)
        End If


        m_rencon?.Rennder(g, offset)


        If offset = EOffset.Location Then
            g.TranslateTransform(-Me.Location.X, -Me.Location.Y, Drawing.Drawing2D.MatrixOrder.Prepend)
        End If


    End Sub

#End Region 'Render

#Region " Window Name"

    Public Overrides Sub SetWinName(ByVal sWinName As System.String)
        ' Child names are derived from this control's name, e.g. "form.field" gives
        ' "form.field.btn" and "form.field.rencon", so both children can be found by name.
        MyBase.SetWinName(sWinName)
        c_btnCmdMenu?.SetWinName(sWinName & ".btn")
        m_rencon?.SetWinName(sWinName & ".rencon")
    End Sub

    '''////------------------------------------------------------------------------------- 
    '''////  CEditControl_File.ClearRenCon 
    '''////------------------------------------------------------------------------------- 
    Public Sub ClearRenCon()
        ' The window name is cleared while the rencon still exists; setting it to Nothing first
        ' would make the clear a no-op.
        ClearWinName_rencon()
        m_rencon = Nothing
    End Sub


    '''////------------------------------------------------------------------------------- 
    '''////  CEditControl_File.ClearWinName_rencon 
    '''////------------------------------------------------------------------------------- 
    Public Sub ClearWinName_rencon()
        m_rencon?.ClearWinName()
    End Sub


    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_btnCmdMenu?.ClearWinName()
        ClearWinName_rencon()
    End Sub

#End Region '  Window Name


#Region "General"
    ''' <summary>
    ''' Focus requests aimed at this control are sent to the rencon, which is Nothing after
    ''' tear-down.
    ''' </summary>
    Public Overrides ReadOnly Property p_controlFocusTarget() As Control
        Get
            Return m_rencon
        End Get
    End Property



    Public ReadOnly Property p_eiidTargetFile() As CEIID
        Get
            Return p_eiidTarget
        End Get
    End Property

    Public Overrides ReadOnly Property p_sTypeName() As String
        Get
            Return "file"
        End Get
    End Property

#Region "Protected value"

    ''' <summary>
    ''' No value is saved or restored for this control type; both overrides do nothing.
    ''' </summary>
    Public Overrides Sub ProtectCurrentValue()
    End Sub

    Public Overrides Sub ReinstateProtectedValue()
    End Sub

#End Region  'Protected value




#Region "Val"

    Public Overrides Sub Test_Validate(ua As calc.CUpdateArgs)
        ' An empty or missing target is allowed; only a set target must point at an occupied
        ' element.
        If Not bIsNothingOrEmpty(p_eiidTargetFile) Then
            gAssert(p_eiidTargetFile.p_bIsOccupied, "")
        End If
    End Sub




    Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)

        ' Marking the target keeps the file element alive through this garbage collection cycle
        ' while this control still refers to it.
        If Not bIsNothingOrEmpty(p_eiidTargetFile) Then
            p_eiidTargetFile.MarkAsNonGarbage(idGarbageCollectionCycle)
        End If
    End Sub

#Region "object specific methods"

    '''////------------------------------------------------------------------------------- 
    '''////  CEditControl_File.Update_try 
    '''////  
    '''////  Update the field info and the rencon 
    '''////  
    '''////  @return     ETryOpenResult  . 
    '''////------------------------------------------------------------------------------- 
    Public Overloads Function Update_try() As general.ETryOpenResult
        ' The result of bringing the target into memory is returned as is; only on OK is a change
        ' looked for. When the load reports no change, a change is still inferred from a mismatch
        ' between m_fileInfo and the target: no snapshot but an occupied target means a file
        ' appeared, a snapshot but an unoccupied target means it went away. Either way
        ' Event_TargetChanged rebuilds the snapshot.
        Dim bChanged As Boolean = False
        Update_try = EnsureTargetEiidIsAsLoadedAsItCanBe_try(bChanged)

        If Update_try = general.ETryOpenResult.OK Then
            If Not bChanged Then
                If m_fileInfo Is Nothing Then
                    bChanged = bIsOccupied(p_eiidTarget)
                Else
                    bChanged = Not bIsOccupied(p_eiidTarget)
                End If
            End If

            If bChanged Then
                Event_TargetChanged()
            End If
        End If

    End Function


    '''////------------------------------------------------------------------------------- 
    '''////  CEditControl_File.DoUpdate_try 
    '''////  
    '''////  this function performs the update of the control. 
    '''////  
    '''////  @return     ETryOpenResult  . 
    '''////------------------------------------------------------------------------------- 
    Private Function DoUpdate_try() As general.ETryOpenResult
        ' An invalid control returns Invallid without touching the target; otherwise the result of
        ' Update_try decides.
        DoUpdate_try = general.ETryOpenResult.OK

        If Not p_bIsVallid() Then
            DoUpdate_try = general.ETryOpenResult.Invallid
        End If

        If DoUpdate_try = general.ETryOpenResult.OK Then
            DoUpdate_try = Update_try()
        End If
    End Function

    ''' <summary>
    ''' The update arguments are not used; every update route ends in the same DoUpdate_try.
    ''' </summary>
    Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
        Return DoUpdate_try()
    End Function

#End Region  'object specific methods

#Region "Operating Mode"

    '''////------------------------------------------------------------------------------- 
    '''////  p_AccessMode 
    '''////  
    '''////  gets and sets the access mode of the local user. This determines what commands 
    '''////   are enabled. For example if the user only has read access permissions, the  
    '''////  load file command is disabled. 
    '''////------------------------------------------------------------------------------- 
    Friend Property p_AccessMode() As EAccessMode
        Get
            Return m_AccessMode
        End Get
        Set(ByVal Value As EAccessMode)
            m_AccessMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-write by default, but the constructor always overwrites it with the caller's mode.
    ''' ReviewCmdEnabling reads it to allow loading and clearing only in read-write mode.
    ''' </summary>
    Private m_AccessMode As EAccessMode = EAccessMode.AccessReadWrite

#End Region  'Operating Mode

#End Region 'Val

#End Region 'General



#Region "new methods stufff"


    Public Sub New(ByVal store As Store.CStore, ByVal fdBoundfile As CFieldDef, ByVal bs As BorderStyle, ByVal AccessMode As EAccessMode)
        ' The base class is built first so the store and field definition exist before the
        ' children are created.
        MyBase.New(store, fdBoundfile, bs)

        ' A default manager is set so commands work before any repository change swaps in the
        ' "FileRef" one.
        m_CmdManager = g_cmFile

        m_rencon = New CRencon(New CRenderer_File)
        Me.Controls.Add(m_rencon)
        Me.Controls.Add(c_btnCmdMenu)
        ' The rencon gets the same menu as this control, so a right click on either shows the file
        ' commands.
        CContextMenuStrip.SetGeneralRef(m_ContextMenu, g_contextmenustripEditControl_BoundRef_File)
        If Not m_rencon Is Nothing Then
            m_rencon.p_ContextMenuStrip = m_ContextMenu
        End If

        p_ContextMenuStrip = m_ContextMenu
        ' Height comes from the preferred height, which Format later recomputes from the rencon's
        ' needs.
        Me.Height = p_iPreferredHeight

        p_AccessMode = AccessMode

    End Sub

    ''' <summary>
    ''' With a name, also requires the snapshot to name that same file. Write handlers pass the name
    ''' captured before their write session to detect that another user replaced the file; e.g.
    ''' "a.doc" captured but "b.doc" now loaded gives False.
    ''' </summary>
    Friend Overloads ReadOnly Property p_bFileLoaded(Optional ByVal sName As String = Nothing) As Boolean
        Get
            p_bFileLoaded = Not m_fileInfo Is Nothing

            If p_bFileLoaded Then
                If Not sName Is Nothing Then
                    p_bFileLoaded = m_fileInfo.m_sName = sName
                End If
            End If
        End Get
    End Property

    Friend Overrides Function p_bIsVallid() As Boolean
        p_bIsVallid = MyBase.p_bIsVallid()

    End Function

#End Region 'new methods stufff

#Region "File Management"

#Region "Update"

    Friend Overrides Function Event_TargetEiidSetAndOpened_try() As general.ETryOpenResult
        ' Set to OK first, then overwritten by the update result; only a successful update pushes
        ' data to the renderer and resizes.
        Event_TargetEiidSetAndOpened_try = general.ETryOpenResult.OK

        Event_TargetEiidSetAndOpened_try = DoUpdate_try()

        If Event_TargetEiidSetAndOpened_try = general.ETryOpenResult.OK Then
            SetRenderDataFromTarget()
            Me.Height = p_iPreferredHeight
        End If
    End Function

    Private Sub SetRenderDataFromTarget()
        ' Nothing is rendered for an invalid control; otherwise the rencon gets the current
        ' snapshot (possibly Nothing) and the layout is redone before repainting.
        If p_bIsVallid() Then
            If Not m_rencon Is Nothing Then
                m_rencon.SetData(m_fileInfo)
            End If

            Format()
            Me.Refresh()
            m_rencon.Refresh()
        End If
    End Sub

    Public Overrides ReadOnly Property p_FieldSize() As EFormatterSize
        Get
            Return EFormatterSize.SingleLine
        End Get

    End Property

    Protected Sub Event_TargetChanged()


        ' The snapshot is read from the store first, because both the version update and the
        ' rendering that follow depend on it.
        m_fileInfo = GetFileInfo(m_store, p_eiidTarget)
        UpdateTargetLocalVersion()
        SetRenderDataFromTarget()
    End Sub

#End Region ' Update

#Region "Focus"

    Public Shadows ReadOnly Property Focused() As Boolean
        Get
            ' Hides the base Focused so callers see the rencon's focus, which is where keyboard
            ' focus actually lives.
            Return p_Focused
        End Get
    End Property

    Public ReadOnly Property p_Focused() As Boolean Implements IFocusable.p_Focused
        Get
            Return Not m_rencon Is Nothing AndAlso IsFocused(m_rencon)
        End Get
    End Property

    Public Function MyFocus() As Boolean Implements IFocusable.MyFocus
        ' Fails when torn down, since there is then no child to focus.
        Return Not m_rencon Is Nothing AndAlso FocusOn(m_rencon)
    End Function

    Public Shadows Function focus() As Boolean
        Return MyFocus()
    End Function


#End Region ' Focus

#Region "Cmds"


    Private Sub ReviewCmdEnabling()
        ' Command states are only changed while this control is entered, so one control does not
        ' alter the shared manager while another is using it.
        If p_bIsEntered Then

            ' Loading (6) and clearing (7) need read-write mode; loading also needs a host element
            ' to attach a new file element to.
            Dim bEditInDesign As Boolean = m_AccessMode = EAccessMode.AccessReadWrite
            Dim bOwnerSet As Boolean


            bOwnerSet = Not p_eiidHost Is Nothing

            ' No file loaded: only loading (6) can be allowed, and only under the conditions
            ' above.
            If m_fileInfo Is Nothing Then
                m_CmdManager.SetCmdEnableState(1, False)
                m_CmdManager.SetCmdEnableState(2, False)
                m_CmdManager.SetCmdEnableState(3, False)
                m_CmdManager.SetCmdEnableState(0, False)
                m_CmdManager.SetCmdEnableState(4, False)
                m_CmdManager.SetCmdEnableState(5, False)

                m_CmdManager.SetCmdEnableState(7, False)
                m_CmdManager.SetCmdEnableState(6, bEditInDesign And bOwnerSet)

            Else
                ' With a file present, reading (2) and saving a local copy (3) are always allowed,
                ' whoever has it checked out.
                m_CmdManager.SetCmdEnableState(2, True)

                m_CmdManager.SetCmdEnableState(3, True)


                ' Checked out to another user: everything that changes or locks the file is off,
                ' including a new load.
                If m_fileInfo.p_bIsCheckedOutToOtherUser Then
                    m_CmdManager.SetCmdEnableState(1, False)
                    m_CmdManager.SetCmdEnableState(0, False)
                    m_CmdManager.SetCmdEnableState(4, False)
                    m_CmdManager.SetCmdEnableState(5, False)
                    m_CmdManager.SetCmdEnableState(7, False)

                    m_CmdManager.SetCmdEnableState(6, False)
                ElseIf m_fileInfo.m_bCheckOutToLocalUser Then
                    ' Checked out to this user: edit (1), check in (4) and abandon (5) are on,
                    ' checking out again (0) and loading over it (6) are off.
                    m_CmdManager.SetCmdEnableState(1, True)
                    m_CmdManager.SetCmdEnableState(0, False)
                    m_CmdManager.SetCmdEnableState(4, True)
                    m_CmdManager.SetCmdEnableState(5, True)
                    m_CmdManager.SetCmdEnableState(7, bEditInDesign)

                    m_CmdManager.SetCmdEnableState(6, False)
                Else
                    'not checked out
                    m_CmdManager.SetCmdEnableState(1, True)
                    ' Not checked out: edit (1) and check out (0) are on, check in (4) and abandon
                    ' (5) have nothing to act on.
                    m_CmdManager.SetCmdEnableState(0, True)
                    m_CmdManager.SetCmdEnableState(4, False)
                    m_CmdManager.SetCmdEnableState(5, False)
                    m_CmdManager.SetCmdEnableState(7, bEditInDesign)

                    m_CmdManager.SetCmdEnableState(6, bEditInDesign And bOwnerSet)
                End If
            End If
        End If

    End Sub

    Public Overrides ReadOnly Property p_bIsResizeAvailable() As Boolean
        Get
            Return False
        End Get
    End Property

    Private Sub m_rencon_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles m_rencon.Event_Navigate
        ' The navigation is labelled as coming from the edit control before being passed on,
        ' whatever the rencon set.
        e.m_NavSource = ENavSource.EditControl
        OnNavigate(e)
    End Sub

    Private Sub m_rencon_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_rencon.GotFocus
        If Not m_rencon Is Nothing Then
            ' Italic marks the field as active; OnEditFinished puts it back to regular.
            m_rencon.Font = New Font(m_rencon.Font, FontStyle.Italic)
        End If
        ReviewCmdEnabling()
    End Sub



    Private Sub Cmd_LoadFileIntoDatabase_Validator()
        ' Paths longer than this many characters are rejected after the dialog.
        Const cFilePathMaxLen As Integer = 256

        Dim tor As ETryOpenResult = ETryOpenResult.OK
        ' The user is asked about write permission before anything else; if refused, nothing
        ' happens except the final repaint.
        If m_store.AffirmWritePermissions(EUserPermissions.Data, CStore.EReviewWithUser.Yes) Then
            Dim sMsg As String = ""

            ' A file element can only be created under a host, so a control without one stops
            ' here.
            If p_eiidHost Is Nothing Then
                sMsg = "File is not bound to an element."
                tor = ETryOpenResult.GeneralFailure
            End If

            ' An early check-out test, done before the dialog so the user is not asked to pick a
            ' file that cannot be stored; it is repeated later inside the write session.
            If sMsg = "" AndAlso p_bFileLoaded() Then
                sMsg = CheckFileIsNotCheckedOutToOtherValidUser()
            End If

            'Show the open file dialog
            Dim sPath As String
            Dim drDialogResult As DialogResult
            If sMsg = "" Then

                ' The dialog opens at the last loaded file, read from the user's settings;
                ' CheckFileExists is off, so existence is checked again after the dialog.
                Dim sCurrentFilePath As String = GetSetting(g_sAppName, g_sRegSecGeneral, "ElFile_LastFileLoaded", "")
                m_OpenFileDialog.CheckPathExists = True
                m_OpenFileDialog.CheckFileExists = False
                m_OpenFileDialog.DefaultExt = ""
                m_OpenFileDialog.InitialDirectory = sCurrentFilePath
                m_OpenFileDialog.FileName = sCurrentFilePath
                m_OpenFileDialog.Title = "Load File Into the Database"

                m_OpenFileDialog.Filter = "All(*.*)|*.*"
                m_OpenFileDialog.AddExtension = False
                m_bBrowseInProgress = True
                drDialogResult = m_OpenFileDialog.ShowDialog(Me)
                m_bBrowseInProgress = False
            End If

            ' A cancelled dialog leaves drDialogResult not OK, so the method falls through without
            ' a message.
            If sMsg = "" AndAlso drDialogResult = DialogResult.OK Then


                sPath = m_OpenFileDialog.FileName
                ' The chosen path is saved at once, even if the load then fails, so the next
                ' browse starts there.
                SaveSetting(g_sAppName, g_sRegSecGeneral, "ElFile_LastFileLoaded", sPath)


                Dim sDrive As String = ""
                Dim sDir As String = ""
                Dim sName As String = ""
                Dim sFile As String = ""
                ' The path is split only to get sFile, which becomes the file element's stored
                ' "Path".
                gSplitFilePath(sPath, sDrive, sDir, sName, sFile)

                If sPath.Length > cFilePathMaxLen Then
                    sMsg = "Path is too long. Max path length is " & cFilePathMaxLen.ToString & "."
                    tor = ETryOpenResult.GeneralFailure
                End If

                If tor = ETryOpenResult.OK Then

                    If File.Exists(sPath) Then

                        ' Opened for reading with read sharing, so other programs can still read
                        ' the file but not write it while its bytes are copied.
                        Dim FileStream As FileStream = SafeOpenFileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.Read, sMsg)

                        If sMsg <> "" Then tor = ETryOpenResult.GeneralFailure

                        If tor = ETryOpenResult.OK And Not FileStream Is Nothing Then

                            ' The whole file is read into one byte array, whose length is limited
                            ' to Int32 range; anything at or above Int32.MaxValue bytes is
                            ' rejected with a message.
                            If FileStream.Length < 2147483647 Then

                                ' All database changes for the load happen inside one write
                                ' session, which is ended below whatever the outcome inside it.
                                Dim id As Int32 = Me.m_store.m_dbs.StartWriteSession(True)
                                tor = idSessionToTor(id)
                                If tor = ETryOpenResult.OK Then

                                    ' The target is reloaded inside the session because another
                                    ' machine may have changed it since the dialog was shown.
                                    tor = UpdateAndTestValidity_try()



                                    If tor = ETryOpenResult.OK Then


                                        sMsg = CheckEditabilityUnderTheDesign()

                                        If sMsg = "" Then

                                            ' Repeated inside the session so a check-out by
                                            ' another user made during the dialog still blocks the
                                            ' load.
                                            If p_bFileLoaded Then
                                                sMsg = CheckFileIsNotCheckedOutToOtherValidUser()
                                                If sMsg <> "" Then
                                                    tor = ETryOpenResult.GeneralFailure
                                                End If
                                            End If


                                            If tor = ETryOpenResult.OK Then

                                                Dim eFile As CElement


                                                ' With no file element yet, a new child of the host
                                                ' is created in the target field; otherwise the
                                                ' existing element is reused and must still be
                                                ' occupied.
                                                If bIsNothingOrEmpty(p_eiidTarget) Then
                                                    eFile = p_eiidHost.p_e.CreateNewChildElement_AW(m_store.p_etFile, p_fidTarget, -999)

                                                Else
                                                    gAssert(p_eiidTargetFile.p_bIsOccupied, "")
                                                    If p_eiidTargetFile.p_bIsOccupied Then
                                                        eFile = p_eiidTargetFile.p_e
                                                    Else
                                                        sMsg = "File does not exist."
                                                        tor = ETryOpenResult.GeneralFailure
                                                    End If

                                                End If


                                                If tor = ETryOpenResult.OK And Not eFile Is Nothing Then

                                                    Dim FileDataField As CField = eFile.p_field("Body")

                                                    ' The old content is removed before the new bytes
                                                    ' are written; if that fails, the body is left as is
                                                    ' and nothing else is changed.
                                                    If FileDataField.DeleteAllChildren_AR_Att <> EOpenResult.OK Then
                                                        sMsg = "Disk access Error"
                                                        tor = ETryOpenResult.GeneralFailure
                                                    End If

                                                    If tor = ETryOpenResult.OK Then


                                                        Try


                                                            ' An upper bound of Length - 1 gives exactly Length
                                                            ' bytes; a zero-length file gives an empty array.
                                                            Dim ReadBuffer(FileStream.Length - 1) As Byte

                                                            FileStream.Read(ReadBuffer, 0, FileStream.Length)

                                                            If m_store.PutBufferToListOfBlobsUsingATransaction_AR_Att(ReadBuffer, FileDataField) <> EOpenResult.OK Then
                                                                sMsg = "Disk access error"
                                                            End If

                                                            If sMsg = "" Then

                                                                ' Storing the path, clearing any check-out and
                                                                ' clearing undo/redo only happen after the bytes
                                                                ' were written, so a failed write leaves those
                                                                ' fields untouched.
                                                                eFile.p_fval_str("Path") = sFile


                                                                WriteNullCheckout(eFile)

                                                                Me.m_store.Transaction_ClearUndoRedoList()

                                                                tor = ETryOpenResult.GeneralFailure
                                                            End If
                                                        Catch ex As IOException
                                                            sMsg = "Disk access error."
                                                            tor = ETryOpenResult.GeneralFailure
                                                        End Try


                                                    End If
                                                End If


                                                ' The renderer is refreshed from the target whether
                                                ' or not the load succeeded, so it shows what the
                                                ' database now holds.
                                                SetRenderDataFromTarget()
                                            End If
                                        Else
                                            tor = ETryOpenResult.GeneralFailure
                                        End If
                                    Else
                                        ' A general failure here means the target changed under
                                        ' the session, so the user is told the database may have
                                        ' been altered elsewhere.
                                        If TorToEor(tor) = EOpenResult.GeneralFailure Then
                                            sMsg = "The database may have been altered on another machine."
                                        End If
                                    End If

                                    ' Failing to end the session is reported as a disconnection,
                                    ' which overrides any earlier result.
                                    If Not Me.m_store.m_dbs.EndWriteSession(-1) Then
                                        tor = ETryOpenResult.Disconnected
                                    End If
                                Else 'If we couldn't start a write session    
                                    If TorToEor(tor) = EOpenResult.GeneralFailure Then
                                        sMsg = "Disk access error"
                                    End If
                                End If


                            Else
                                sMsg = "File '" & sPath & "' is too big. Max file size allowed is " & Int32.MaxValue.ToString & "."
                                tor = ETryOpenResult.GeneralFailure
                            End If
                        End If

                        ' The stream is closed on every path that opened it, including failed
                        ' sessions and oversized files.
                        If Not SafeCloseFileStream(FileStream) Then
                            sMsg = "Disk access error."
                        End If
                    Else
                        sMsg = "File '" & sPath & "' does not exist"
                        tor = ETryOpenResult.GeneralFailure
                    End If


                Else
                    If sMsg = "" Then
                        sMsg = "There has been a problem."
                    End If
                    If tor = ETryOpenResult.OK Then
                        tor = ETryOpenResult.GeneralFailure
                    End If
                End If
            End If

            ' A message box only appears for a general failure that has a message; other results
            ' stay silent.
            If sMsg <> "" And TorToEor(tor) = EOpenResult.GeneralFailure Then
                MyMsgBox(sMsg, MsgBoxStyle.OkOnly, "Error loading file.", Nothing)
            End If

        End If

        ' Repainted even when permission was refused, so the display stays current.
        If Not m_rencon Is Nothing Then m_rencon.Refresh()
    End Sub

    Private Sub WriteNullCheckout(ByVal eFile As CElement)
        ' Clearing both the user reference and the local path is what marks a file as not checked
        ' out.
        eFile.p_field("CheckedOutTo").ClearAgrRef()
        eFile.p_fval_str("CheckOutPath") = ""
    End Sub

    Private Function CheckedOutTo() As CUser

        ' Returns Nothing when no file is loaded or when the check-out id is -1, meaning nobody
        ' has it.
        If p_bFileLoaded Then
            If m_fileInfo.m_idCheckOutTo <> -1 Then

                CheckedOutTo = m_store.p_User(m_fileInfo.m_idCheckOutTo)
            End If
        End If

    End Function


    ''' <summary>
    ''' Returns an empty string when the file is free or checked out to the local user; a non-empty
    ''' string is both the error and the failure signal. A missing file also counts as failure.
    ''' </summary>
    Private Function CheckFileIsNotCheckedOutToOtherValidUser() As String
        If p_bFileLoaded() Then


            Dim User As CUser = CheckedOutTo()

            If Not User Is Nothing Then
                If User.p_id <> m_store.p_idLocalUser Then
                    Return "'" & m_fileInfo.m_sName & "' is already checked out to '" & User.p_sName & "'"
                End If
            End If
        Else
            Return "Not connected to a file."
        End If


        Return ""

    End Function

    Private Function EnsureCheckedOutToLocalUser_Val() As EOpenResult
        ' Already checked out to this user counts as success with no dialog and no database
        ' change.
        EnsureCheckedOutToLocalUser_Val = EOpenResult.OK
        gAssert(p_bFileLoaded, "")
        If Me.m_fileInfo.m_idCheckOutTo = m_store.p_idLocalUser Then
            Return EOpenResult.OK
        End If

        Dim sMsg As String = ""
        Dim bSuccess As Boolean = False

        ' A check-out id other than -1 and other than the local user means someone else holds the
        ' file.
        If Me.m_fileInfo.m_idCheckOutTo <> -1 Then 'The file is already checked out to another user.
            EnsureCheckedOutToLocalUser_Val = EOpenResult.GeneralFailure
            sMsg = GetAllreadyCheckOutToError()
        Else 'The file is not already checked out to anybody
            Dim sFileName As String = Me.m_fileInfo.m_sName
            Dim sCheckOutPath As String = Nothing
            ' The file is first written to the local checkout folder under a unique name, with a
            ' save dialog that starts in that folder, before the database is marked; a failed or
            ' cancelled copy leaves the database unchanged.
            EnsureCheckedOutToLocalUser_Val = MakeLocalCopy_Validator(EPathStrategy.UserOverride, EAccess.ReadWrite, ENamingStrategy.Unique, sCheckOutPath)
            If EnsureCheckedOutToLocalUser_Val = EOpenResult.OK And Not sCheckOutPath Is Nothing Then
                Dim ud As ETryOpenResult = ETryOpenResult.OK
                sMsg = CheckFileIsNotCheckedOutToOtherValidUser()
                If sMsg <> "" Then
                    ud = ETryOpenResult.GeneralFailure
                End If

                If ud = ETryOpenResult.OK Then
                    ' Marking the check-out is done inside a write session, after confirming the
                    ' same file is still loaded and still free, so two users cannot both claim it.
                    Dim id As Int32 = m_store.m_dbs.StartWriteSession(True)
                    ud = idSessionToTor(id)


                    If ud = ETryOpenResult.OK Then
                        ud = UpdateAndTestValidityAndLoadednes_try(sFileName)


                        If ud = ETryOpenResult.OK Then

                            sMsg = CheckEditabilityUnderTheDesign()
                            If sMsg = "" Then

                                If sMsg = "" Then
                                    sMsg = CheckFileIsNotCheckedOutToOtherValidUser()
                                End If

                                If sMsg = "" Then
                                    ' The local path is stored with the user so check-in and
                                    ' abandon know which local file to read or delete.
                                    p_eiidTargetFile.p_e.p_fval_str("CheckOutPath") = sCheckOutPath

                                    p_eiidTargetFile.p_e.p_field("CheckedOutTo").p_eiidRef = m_store.p_eiidLocalUser

                                    bSuccess = True
                                Else
                                    ud = ETryOpenResult.GeneralFailure
                                End If
                            Else
                                ud = ETryOpenResult.GeneralFailure
                            End If
                        Else
                            sMsg = "Row changed"
                            ud = ETryOpenResult.GeneralFailure
                        End If

                        ' If the session cannot be ended, the claim is treated as not made.
                        If Not m_store.m_dbs.EndWriteSession(-1) Then
                            bSuccess = False
                        End If
                    End If
                End If

                ' The final result comes from the session steps, converted to the open-result
                ' type.
                EnsureCheckedOutToLocalUser_Val = TorToEor(ud)
            End If


        End If
        ' Errors are shown here, so callers only need to test the returned value.
        If sMsg <> "" And EnsureCheckedOutToLocalUser_Val = EOpenResult.GeneralFailure Then
            MyMsgBox(sMsg, MsgBoxStyle.OkOnly, "Error whilst checking file out.", Nothing)
        End If

    End Function

    Private Function GetAllreadyCheckOutToError() As String
        ' Empty when no file is loaded; otherwise names the holder when the store knows that user,
        ' or gives a generic text when it does not.
        GetAllreadyCheckOutToError = ""

        If p_bFileLoaded Then
            Dim CheckedOutTo As CUser = m_store.p_User(Me.m_fileInfo.m_idCheckOutTo)
            If Not CheckedOutTo Is Nothing Then
                GetAllreadyCheckOutToError = "This file is already checked out to '" & CheckedOutTo.p_sName & "'"
            Else
                GetAllreadyCheckOutToError = "This file is already checked out to another user"
            End If

        End If
    End Function

    Private Function UpdateAndTestValidity_try() As ETryOpenResult
        UpdateAndTestValidity_try = ETryOpenResult.OK
        ' Set to OK first and then replaced by the update result; a successful update is still
        ' downgraded to Invallid if the control is not valid.
        UpdateAndTestValidity_try = Me.DoUpdate_try()

        If UpdateAndTestValidity_try = ETryOpenResult.OK AndAlso Not p_bIsVallid() Then
            UpdateAndTestValidity_try = ETryOpenResult.Invallid
        End If

    End Function

    Private Function UpdateAndTestValidityAndLoadednes_try(ByVal sName As String) As ETryOpenResult
        ' Adds to the validity test a check that the same named file is still loaded, so handlers
        ' can tell that the row was changed under them.
        UpdateAndTestValidityAndLoadednes_try = UpdateAndTestValidity_try()

        If UpdateAndTestValidityAndLoadednes_try = ETryOpenResult.OK AndAlso Not p_bFileLoaded(sName) Then
            UpdateAndTestValidityAndLoadednes_try = ETryOpenResult.Invallid
        End If
    End Function


    Private Sub Cmd_CheckIn_Validator()
        Dim tor As ETryOpenResult = ETryOpenResult.OK
        ' Check-in needs data write permission and only does anything when a file is loaded.
        If m_store.AffirmWritePermissions(EUserPermissions.Data, CStore.EReviewWithUser.Yes) Then
            Dim sMsg As String = ""

            If p_bFileLoaded Then

                ' Only the user who holds the check-out may check in; anyone else gets the name of
                ' the holder.
                If Me.m_fileInfo.m_idCheckOutTo = m_store.p_idLocalUser Then


                    Dim sCheckOutPath As String = Me.m_fileInfo.m_sCheckOutPath
                    Dim bLocalCopyRequired As Boolean = False
                    Dim sFileName As String = Me.m_fileInfo.m_sName
                    ' Opened with no sharing, so check-in fails while an editor still has the
                    ' local copy open instead of storing a half-saved file.
                    Dim FileStream As FileStream = SafeOpenFileStream(sCheckOutPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None, sMsg)

                    If Not FileStream Is Nothing Then

                        Try

                            Dim ReadBuffer(FileStream.Length - 1) As Byte

                            FileStream.Read(ReadBuffer, 0, FileStream.Length)

                            ' The local file is closed before the write session so it can be
                            ' deleted once the session ends.
                            If SafeCloseFileStream(FileStream) Then
                                Dim id As Int32 = Me.m_store.m_dbs.StartWriteSession(True)
                                tor = idSessionToTor(id)
                                If tor = ETryOpenResult.OK Then
                                    tor = UpdateAndTestValidityAndLoadednes_try(sFileName)

                                    If tor = ETryOpenResult.OK Then


                                        sMsg = CheckEditabilityUnderTheDesign()
                                        If sMsg = "" Then


                                            ' The snapshot was refreshed by the update above, so
                                            ' this confirms the check-out was not lost while the
                                            ' file was being read.
                                            If Me.m_fileInfo.m_idCheckOutTo = m_store.p_idLocalUser Then

                                                Dim FileDataField As CField = Me.p_eiidTargetFile.p_e.p_field("Body")

                                                ' The old body is removed and replaced with the
                                                ' local bytes; the check-out is cleared only after
                                                ' the new bytes were stored.
                                                If FileDataField.DeleteAllChildren_AR_Att <> EOpenResult.OK Then
                                                    sMsg = "Disk access error."
                                                    tor = ETryOpenResult.GeneralFailure
                                                End If

                                                If sMsg = "" Then


                                                    If Me.m_store.PutBufferToListOfBlobsUsingATransaction_AR_Att(ReadBuffer, FileDataField) <> EOpenResult.OK Then
                                                        sMsg = "Disk access error"
                                                        tor = ETryOpenResult.GeneralFailure
                                                    End If

                                                    If sMsg = "" Then
                                                        WriteNullCheckout(p_eiidTargetFile.p_e)
                                                    End If


                                                    If sMsg = "" Then
                                                        ' Undo/redo is cleared because these blob writes
                                                        ' cannot be undone by the normal edit history.
                                                        Me.m_store.Transaction_ClearUndoRedoList()
                                                    End If

                                                End If

                                            Else
                                                sMsg = "No longer checked out to local user."
                                                tor = ETryOpenResult.GeneralFailure
                                            End If

                                        Else
                                            tor = ETryOpenResult.GeneralFailure
                                        End If


                                    Else
                                        sMsg = "Target row changed."
                                    End If

                                    If Not Me.m_store.m_dbs.EndWriteSession(-1) Then
                                        tor = ETryOpenResult.Disconnected
                                    Else
                                        Try


                                            ' The local copy is deleted once the session is
                                            ' closed; a failure to delete is ignored.
                                            Kill(sCheckOutPath)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Else
                                    sMsg = "The database may have been altered on another machine."
                                End If


                            Else
                                sMsg = "Disk access error"
                                tor = ETryOpenResult.GeneralFailure
                            End If

                        Catch ex As IOException
                            tor = ETryOpenResult.GeneralFailure
                            sMsg = "Disk access error"
                            ' On a read error the stream is closed here, since the normal close
                            ' inside the Try was skipped.
                            SafeCloseFileStream(FileStream)
                        End Try


                    Else
                        tor = ETryOpenResult.GeneralFailure
                        If sMsg = "" Then
                            sMsg = "Unable to access file."
                        End If
                    End If

                Else
                    'that's it. its important that the user knows there is a problem and that you dont silently not have the latest data
                    sMsg = GetAllreadyCheckOutToError()
                    tor = ETryOpenResult.GeneralFailure
                End If
            End If

            If sMsg <> "" And TorToEor(tor) = EOpenResult.GeneralFailure Then
                MyMsgBox(sMsg, MsgBoxStyle.OkOnly, "Error checking in.", Nothing)
            End If

        End If

        ' Re-rendered in every case so the display shows the current check-out state.
        SetRenderDataFromTarget()
        If Not m_rencon Is Nothing Then m_rencon.Refresh()

    End Sub


    Private Sub Cmd_CheckOut_Validator()
        ' Check-out only runs with a file loaded and write permission; its own errors are reported
        ' by EnsureCheckedOutToLocalUser_Val.
        If p_bFileLoaded() Then
            If m_store.AffirmWritePermissions(EUserPermissions.Data, CStore.EReviewWithUser.Yes) Then

                'If the file is not loaded we dont really have lock on a file for a goddamn along.
                EnsureCheckedOutToLocalUser_Val()
                Me.m_store.Transaction_ClearUndoRedoList()
            End If
        End If
    End Sub



    Private Sub Cmd_AbandonCheckOut_Validator()
        ' Abandoning a check-out does not write the local bytes back: it clears the check-out
        ' fields and deletes the local copy, losing any local edits.
        Dim tor As ETryOpenResult = ETryOpenResult.OK

        Dim sMsg As String = ""

        If p_bFileLoaded() Then


            Dim sFileName As String = Me.m_fileInfo.m_sName

            ' Only the local user's own check-out can be abandoned.
            If Me.m_fileInfo.m_idCheckOutTo = m_store.p_idLocalUser Then

                Dim sCheckOutPath As String = Me.m_fileInfo.m_sCheckOutPath

                Dim id As Int32 = Me.m_store.m_dbs.StartWriteSession(True)
                tor = idSessionToTor(id)
                If tor = ETryOpenResult.OK Then
                    tor = UpdateAndTestValidityAndLoadednes_try(sFileName)
                    If tor = ETryOpenResult.OK Then

                        ' Rechecked after the refresh inside the session, in case the check-out
                        ' changed while the session was being opened.
                        If Me.m_fileInfo.m_idCheckOutTo = m_store.p_idLocalUser Then

                            Me.WriteNullCheckout(p_eiidTargetFile.p_e)
                            Me.m_store.Transaction_ClearUndoRedoList()

                        Else
                            tor = ETryOpenResult.GeneralFailure
                            sMsg = GetAllreadyCheckOutToError()
                        End If
                    Else
                        If TorToEor(tor) = EOpenResult.GeneralFailure Then
                            sMsg = "The database may have been changed by another user."
                        End If
                    End If
                    ' The local copy is deleted only after the session ended properly; a failed
                    ' delete is ignored.
                    If Not Me.m_store.m_dbs.EndWriteSession(id) Then
                        tor = ETryOpenResult.Disconnected
                    Else
                        Try
                            Kill(sCheckOutPath)

                        Catch ex As Exception
                        End Try

                    End If
                Else
                    sMsg = "The database may have been changed by another user."
                End If

            Else
                'that's it. its important that the user knows there is a problem and that you dont silently not have the latest data
                sMsg = GetAllreadyCheckOutToError()
                tor = ETryOpenResult.GeneralFailure
            End If
        End If

        ' As in the other handlers, only general failures with a message are shown to the user.
        If sMsg <> "" And TorToEor(tor) = EOpenResult.GeneralFailure Then
            MyMsgBox(sMsg, MsgBoxStyle.OkOnly, "Can't abandon checkout", Nothing)
        End If

        SetRenderDataFromTarget()
        If Not m_rencon Is Nothing Then m_rencon.Refresh()


    End Sub

    Private Sub Cmd_Edit_Validator()


        ' Editing means checking the file out to this user if needed and then opening the local
        ' copy with the shell.
        If m_store.AffirmWritePermissions(EUserPermissions.Data, CStore.EReviewWithUser.Yes) Then
            If p_bFileLoaded() Then


                If EnsureCheckedOutToLocalUser_Val() = EOpenResult.OK Then
                    ' m_fileInfo has been refreshed by the check-out, so its check-out path is the
                    ' local file that was just written.
                    OpenFile(m_fileInfo.m_sCheckOutPath)
                    m_store.Transaction_ClearUndoRedoList()
                End If
            End If
        End If

    End Sub


#Region "Clear"


    Private Sub Cmd_Clear_Validator()
        ' Clearing removes the stored bytes and path and releases any check-out, but leaves the
        ' file element itself in place.
        Dim tor As ETryOpenResult = ETryOpenResult.OK
        If m_store.AffirmWritePermissions(EUserPermissions.Data, CStore.EReviewWithUser.Yes) Then

            Dim sMsg As String = ""

            If p_bFileLoaded() Then


                Dim sName As String = Me.m_fileInfo.m_sName


                ' Tested once before the session to avoid opening one needlessly, and again inside
                ' it after the refresh.
                If Not m_fileInfo.p_bIsCheckedOutToOtherUser Then


                    Dim id As Int32 = Me.m_store.m_dbs.StartWriteSession(True)
                    tor = idSessionToTor(id)
                    If tor = ETryOpenResult.OK Then
                        tor = UpdateAndTestValidityAndLoadednes_try(sName)
                        If tor = ETryOpenResult.OK Then 'update was successful
                            'recheck permissions
                            sMsg = CheckEditabilityUnderTheDesign()

                            If sMsg = "" Then 'Permissions good

                                If Not m_fileInfo.p_bIsCheckedOutToOtherUser Then 'File is not checked out to
                                    Dim FileDataField As CField = Me.p_eiidTargetFile.p_e.p_field("Body")

                                    ' Path and check-out are only cleared when deleting the body
                                    ' succeeded; otherwise the fields stay as they were.
                                    If FileDataField.DeleteAllChildren_AR_Att() = EOpenResult.OK Then

                                        p_eiidTargetFile.p_e.p_fval_str("Path") = ""

                                        Me.WriteNullCheckout(p_eiidTargetFile.p_e)
                                        Me.m_store.Transaction_ClearUndoRedoList()

                                        SetRenderDataFromTarget()


                                    End If


                                Else 'file is checked out to another user
                                    tor = ETryOpenResult.GeneralFailure
                                    sMsg = "File is checked out to another user."
                                End If
                            Else
                                tor = ETryOpenResult.GeneralFailure
                            End If
                        Else
                            sMsg = "The database may have been altered on another machine."
                        End If
                        Me.m_store.m_dbs.EndWriteSession(id)
                    Else
                        sMsg = "Disk access error."
                    End If
                Else
                    tor = ETryOpenResult.GeneralFailure
                    sMsg = "File is checked out to another user."
                End If

            Else 'file not loaded
                tor = ETryOpenResult.GeneralFailure
                sMsg = "File is not loaded."
            End If


            ' Shown only when a message exists and the result is a general failure.
            If sMsg <> "" And TorToEor(tor) = EOpenResult.GeneralFailure Then
                MyMsgBox(sMsg, MsgBoxStyle.OkOnly, "Can't clear file", Nothing)
            End If

        End If


    End Sub

#End Region 'Clear

#Region "ReadOnlyCmd"
    ''' -----------------------------------------------------------------------------
    ''' Procedure:   CEditControl_BoundRef_File.MakeLocalCopy_Validator
    ''' Description: Will open a file save dialogue as though the target filesystem
    '''              is the local file system. It will then copy this file from the 
    '''              db to there.
    '''------------------------------------------------------------------------------


    Private Function MakeLocalCopy_Validator(ByVal PathStrategy As EPathStrategy, ByVal Access As EAccess, ByVal NamingStrategy As ENamingStrategy, ByRef sFilePath As String) As EOpenResult
        ' Returns OK without writing anything when no file is loaded or the dialog is cancelled;
        ' sFilePath is only set when a path was decided. The checkout folder is the user's local
        ' application data folder plus "\ChkOut" and the database id, created if missing.
        MakeLocalCopy_Validator = EOpenResult.OK
        If p_bFileLoaded() Then

            Dim sElFileName As String = Me.m_fileInfo.m_sName

            g_Log.Log("General", ell.Verbose, "MakeLocalCopy")

            Dim sCheckoutDir As String = g_AppData.LocalUserAppDataPath & "\ChkOut" & m_store.m_sDataBaseID


            ' Dir returns an empty string when the folder does not exist, which triggers its
            ' creation.
            If Dir(sCheckoutDir, FileAttribute.Directory) = "" Then
                MkDir(sCheckoutDir)
            End If

            g_Log.Log("General", ell.Verbose, "Checkout Folder = '" & sCheckoutDir & "'")

            'Name for the file in the context of the windows filesystem
            Dim sLocFileName As String = LocalFileNameOf(Me.m_fileInfo.m_sName)

            ' With Unique naming the element's unique id is put in front, e.g. id 42 and
            ' "report.doc" give "C42_report.doc", so copies of same-named files from different
            ' elements do not overwrite each other.
            If NamingStrategy = ENamingStrategy.Unique Then
                sLocFileName = "C" & Me.p_eiidTargetFile.p_iUniqueID.ToString & "_" & sLocFileName
            End If


            'Default path
            Dim sCheckOutPath As String = sCheckoutDir & "\" & sLocFileName

            g_Log.Log("General", ell.Log, "Checkout Name and Path = '" & sLocFileName & "' - '" & sCheckOutPath & "'")

            g_Log.Log("General", ell.Verbose, "PathStrategy = " & PathStrategy.ToString)

            Dim DialogResult As DialogResult


            DialogResult = DialogResult.OK

            ' Forced skips the dialog and uses the checkout folder path directly; the other
            ' strategies let the user pick the location.
            If PathStrategy <> EPathStrategy.Forced Then

                Dim sPathFromRegistry As String = GetSetting(g_sAppName, g_sRegSecGeneral, "ElFile_LastFileLoaded", "")
                g_Log.Log("General", ell.Verbose, "PathFromRegistry = '" & sPathFromRegistry & "'")

                Dim sDefaultLoadName As String
                Dim sDefaultLoadPath As String

                sDefaultLoadName = sLocFileName

                ' UsersChoice starts at the last path from the settings, UserOverride starts in
                ' the checkout folder; any other strategy is stopped by gStop.
                If PathStrategy = EPathStrategy.UsersChoice Then
                    sDefaultLoadPath = sPathFromRegistry
                ElseIf PathStrategy = EPathStrategy.UserOverride Then
                    sDefaultLoadPath = sCheckoutDir
                Else
                    gStop()
                End If

                g_Log.Log("General", ell.Log, "DefaultPath & name = '" & sDefaultLoadPath & "' - '" & sDefaultLoadName & "'")

                Dim SaveFileDialogExtender As New CSaveFileDialog

                SaveFileDialogExtender.CheckPathExists = True
                SaveFileDialogExtender.CheckFileExists = False
                SaveFileDialogExtender.InitialDirectory = sDefaultLoadPath
                SaveFileDialogExtender.FileName = sDefaultLoadPath & "\" & sDefaultLoadName
                SaveFileDialogExtender.Title = "Save File"
                SaveFileDialogExtender.Filter = "All(*.*)|*.*"
                SaveFileDialogExtender.AddExtension = False

                m_bBrowseInProgress = True
                DialogResult = SaveFileDialogExtender.ShowDialog(Me)
                m_bBrowseInProgress = False
                If DialogResult = DialogResult.OK Then
                    sCheckOutPath = SaveFileDialogExtender.FileName

                    ' Only a free choice of location is remembered for the next browse; check-out
                    ' locations are not saved.
                    If PathStrategy = EPathStrategy.UsersChoice Then
                        SaveSetting(g_sAppName, g_sRegSecGeneral, "ElFile_LastFileLoaded", sCheckOutPath)
                    End If

                    sFilePath = sCheckOutPath

                End If
            Else
                sFilePath = sCheckoutDir & "\" & sLocFileName
                DialogResult = DialogResult.OK
            End If


            If Not sFilePath Is Nothing And DialogResult = DialogResult.OK Then

                Dim sCreateFileErrors As String = ""
                'Value
                Dim eifield As CEIID = Me.p_eiidTargetFile
                Dim ReadBuffer() As Byte

                If Not eifield Is Nothing Then

                    'Get value of the file as a read buffer.
                    MakeLocalCopy_Validator = m_store.GetBufferFromStreamField_Validator(eifield, "Body", ReadBuffer)

                    If MakeLocalCopy_Validator = EOpenResult.OK Then
                        ' The name captured at the start must still be loaded, otherwise the
                        ' buffer may belong to a different file.
                        If Not ReadBuffer Is Nothing And p_bIsVallid() And p_bFileLoaded(sElFileName) Then
                            CreateFileFromBuffer(ReadBuffer, sFilePath, sCreateFileErrors)
                            If sCreateFileErrors <> "" Then
                                MakeLocalCopy_Validator = EOpenResult.GeneralFailure
                            End If
                        Else
                            MakeLocalCopy_Validator = EOpenResult.GeneralFailure
                            sCreateFileErrors = "Database may have been changed by another user."
                        End If
                    ElseIf MakeLocalCopy_Validator = EOpenResult.GeneralFailure Then
                        sCreateFileErrors = "Database may have been changed by another user."
                    End If
                Else
                    sCreateFileErrors = "There is a problem with this row. It may have been deleted by another user"
                End If

                ' On a general failure the user is told and sFilePath is set to Nothing, so
                ' callers that test it do not open or record a path that was not written.
                If sCreateFileErrors <> "" And MakeLocalCopy_Validator = EOpenResult.GeneralFailure Then

                    MyMsgBox(sCreateFileErrors, MsgBoxStyle.OkOnly, "Error creating local file '" & sFilePath & "'", Nothing)
                    sFilePath = Nothing
                End If

            End If
        End If


    End Function

    'Reduces a stored file name to its last path component so it always names a file directly in the folder it is joined to.
    Private Shared Function LocalFileNameOf(ByVal sName As String) As String
        If sName Is Nothing Then Return sName
        ' Any backslash, slash or colon counts as a separator; e.g. "a\b/c:d.txt" gives "d.txt".
        ' With no separator the index is -1 and the whole name is returned; Nothing is returned
        ' unchanged.
        Dim iSep As Integer = sName.LastIndexOfAny(New Char() {"\"c, "/"c, ":"c})
        Return sName.Substring(iSep + 1)
    End Function

    Private Sub Cmd_SaveLocalCopy_Validator()

        ' Saving a copy only needs the lowest permission level and writes, without a dialog, to
        ' the checkout folder under the plain stored name.
        If m_store.AffirmWritePermissions(EUserPermissions.none, CStore.EReviewWithUser.Yes) Then
            Dim sNattyErrorOpeningPathingGoingOn As String = ""
            Me.MakeLocalCopy_Validator(EPathStrategy.Forced, EAccess.None, ENamingStrategy.Forced, sNattyErrorOpeningPathingGoingOn)
        End If

        If p_bIsVallid() Then
            SetRenderDataFromTarget()
            If Not m_rencon Is Nothing Then m_rencon.Refresh()
        End If

    End Sub

    Private Sub OpenFile(ByVal sPath As String)

        ' Macro playback is suspended while the shell starts the file and resumed afterwards.
        Dim iMacroId As Int32 = g_MacroManager.SuspendPlayback

        Try
            g_sLastFileStarted = sPath
            g_LastProcessStarted = Process.Start(sPath)
        Catch ex As Exception
            g_MacroManager.ResumePlayback(iMacroId)
            ' Setting the id to -1 after resuming in the error path stops the resume below from
            ' running a second time.
            iMacroId = -1
            MyMsgBox(SafeExMsg(ex, "Internal Error."), MsgBoxStyle.OkOnly, "Error opening file.", Nothing)
            g_LastProcessStarted = Nothing
        End Try

        If iMacroId <> -1 Then
            g_MacroManager.ResumePlayback(iMacroId)
        End If

        ' During playback the macro waits until the started program has released the file, so
        ' later macro steps read the finished content.
        If Not g_LastProcessStarted Is Nothing And g_MacroManager.p_mode = CMacroManager.EMode.Playback Then
            '''New - if standing macro recordering, we must wait for the file
            '''to close before proceeding, otherwise, some of it's results
            '''may be accessed by the reader (ie subsequent lines) before
            '''the file has been written to
            Dim bFileClosed As Boolean = False
            Dim iFh As Integer
            While Not bFileClosed
                iFh = FreeFile()
                Try
                    ' Opening with a read-write lock only succeeds once no other process holds the
                    ' file; until then the exception is swallowed and the loop tries again.
                    FileOpen(iFh, sPath, OpenMode.Random, OpenAccess.Read, OpenShare.LockReadWrite)
                    CloseFile_io(iFh)
                    bFileClosed = True
                Catch ex As Exception
                End Try
            End While
        End If

    End Sub

    Private Sub Cmd_Read_Validator()


        If p_bFileLoaded() Then
            ' A file checked out to this user is opened through Edit, so the user works on the
            ' checked-out copy rather than a read copy.
            If Me.m_fileInfo.m_bCheckOutToLocalUser Then
                Cmd_Edit_Validator()
            Else

                Dim MkLcRes As EOpenResult
                Dim sFilePath As String = Nothing
                ' Otherwise a uniquely named copy is written to the checkout folder without a
                ' dialog and opened; the database check-out is not changed.
                MkLcRes = Me.MakeLocalCopy_Validator(EPathStrategy.Forced, EAccess.OnlyRead, ENamingStrategy.Unique, sFilePath)

                If MkLcRes = EOpenResult.OK And Not sFilePath Is Nothing Then
                    Me.OpenFile(sFilePath)
                End If
            End If
        End If

        SetRenderDataFromTarget()
        If Not m_rencon Is Nothing Then m_rencon.Refresh()
    End Sub


#End Region 'ReadOnlyCmd


    Public Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements ICmdHandler.DoCommand_Val
        ' The command only runs if this control can take focus, which also brings its parent and
        ' controller into focus.
        If FocusOn(Me) Then 'ensure idirect parent is focused, along with eventually controller


            ' The command ids are the same numbers ReviewCmdEnabling enables and disables; any
            ' other id reaches gStop.
            Select Case CmdId
                Case 2
                    Cmd_Read_Validator()
                Case 3
                    Cmd_SaveLocalCopy_Validator()
                Case 5
                    Cmd_AbandonCheckOut_Validator()
                Case 4
                    Cmd_CheckIn_Validator()
                Case 0
                    Cmd_CheckOut_Validator()
                Case 7
                    Cmd_Clear_Validator()
                Case 1
                    Cmd_Edit_Validator()
                Case 6
                    Cmd_LoadFileIntoDatabase_Validator()
                Case Else
                    gStop()
            End Select

            ' Enabling is reviewed after every command, since each one can change the check-out
            ' state or load or remove the file.
            ReviewCmdEnabling()

        End If

    End Sub



#End Region 'Cmds

#End Region 'File Management

#Region "Rennder"


    Private Sub c_btnCmdMenu_Evant_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnCmdMenu.Evant_Clicked
        ' The menu is only shown if focus reached the rencon, and never during macro playback,
        ' where commands arrive through DoCommand_Val instead.
        If Not m_rencon Is Nothing AndAlso FocusOn(m_rencon) Then
            ReviewCmdEnabling()
            If g_MacroManager.p_mode <> CMacroManager.EMode.Playback Then
                m_rencon.ContextMenuStrip.Show(Me, PointToClient(Cursor.Position))
            End If
        End If
    End Sub


    Private Sub Format()

        ' The layout needs both children, so it does nothing after tear-down or before they exist.
        If Not m_rencon Is Nothing And Not c_btnCmdMenu Is Nothing Then

            ' 14 pixels are kept on the right for the button; e.g. a 200-pixel display area gives
            ' a 186-pixel rencon, and the 10-pixel button starts 2 pixels after it.
            Dim iWidth As Int32 = Me.DisplayRectangle.Width - 14
            m_rencon.Location = Me.DisplayRectangle.Location
            m_rencon.Height = Me.DisplayRectangle.Height
            m_rencon.Width = iWidth

            c_btnCmdMenu.Left = m_rencon.Left + m_rencon.Width + 2
            c_btnCmdMenu.Top = Me.DisplayRectangle.Top + 2
            c_btnCmdMenu.Width = 10
            c_btnCmdMenu.Height = 10
            ' Preferred height is this control's border (Height minus display height) plus what
            ' the rencon needs; e.g. 24 - 20 + 18 = 22.
            Me.SetPreferredHeight(Me.Height - DisplayRectangle.Height + m_rencon.p_iPreferredHeight)
        End If
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        ' The children are laid out again before the base class raises its own size handling.
        Format()
        MyBase.OnSizeChanged(e)
    End Sub

    Protected Overrides Sub OnEditFinished(ByVal e As CEventArgs_EditFinished)
        'The control no longer has focus

        If Not m_rencon Is Nothing Then
            ' Ending an edit takes away the italic style set when the rencon got focus.
            m_rencon.Font = New Font(m_rencon.Font, FontStyle.Regular)
        End If
        MyBase.OnEditFinished(e)

    End Sub


    Private Sub m_rencon_Event_PreferredHeightChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_rencon.Event_PreferredHeightChanged

        If Not m_rencon Is Nothing Then
            ' Uses the same border-plus-content formula as Format, so a change in the rencon's
            ' needs resizes this control.
            SetPreferredHeight(m_rencon.p_iPreferredHeight + (Me.Height - DisplayRectangle.Height))
        End If
    End Sub


    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        ' Leaving counts as an aborted edit, and this control's commands are turned off in the
        ' shared manager.
        OnEditFinished(New CEventArgs_EditFinished(EFinality.Abort, Nothing))

        If Not m_CmdManager Is Nothing Then
            m_CmdManager.Dissable(Me)
        End If

        MyBase.OnLeave(e)
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        ' Commands are attached to this control before the base handling and reviewed afterwards,
        ' once p_bIsEntered is true.
        If Not m_CmdManager Is Nothing Then
            m_CmdManager.Enable(Me)
        End If
        MyBase.OnEnter(e)
        ReviewCmdEnabling()
    End Sub

    'This is called continuously when the window is entered including when changing focus
    Private Sub m_rencon_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles m_rencon.KeyPress
        ' The key is also passed to the base handling, and tab, return and escape become
        ' navigation from this edit control.
        MyBase.OnKeyPress(e)
        Select Case e.KeyChar
            Case Chr(Keys.Tab)
                OnNavigate(New CEventArgs_Navigate(ENavType.Tab, UI_General.ENavSource.EditControl))
            Case Chr(Keys.Return)
                OnNavigate(New CEventArgs_Navigate(ENavType.Ret, UI_General.ENavSource.EditControl))
            Case Chr(Keys.Escape)
                OnNavigate(New CEventArgs_Navigate(ENavType.Esc, UI_General.ENavSource.EditControl))
            Case Else
                'no special handlign required. But needed to avoid error on 'backspace, delete etc'
        End Select
    End Sub


    ''' <summary>
    ''' Tells MakeLocalCopy_Validator whether and where to show the save dialog.
    ''' </summary>
    Private Enum EPathStrategy
        None
        Forced 'Must use the supplied path
        UsersChoice 'Is suplied with the lastest path and the user can choose
        UserOverride 'Must use the filename of the path suplied, but then open th file dialogue at that path so that the user can pick a different path if they desiare.
    End Enum


    ''' <summary>
    ''' Tells MakeLocalCopy_Validator whether to add the element's unique id to the local file name.
    ''' </summary>
    Private Enum ENamingStrategy
        None
        Forced 'The supplied name must be used exacltly (no unique identifying component added)
        Unique ' any unique identifying component will be added  
        As_Stored_in_Element
    End Enum


    ''' <summary>
    ''' Passed to MakeLocalCopy_Validator as the requested access for the local copy.
    ''' </summary>
    Private Enum EAccess
        None
        OnlyRead
        ReadWrite
    End Enum


    Public Shadows ReadOnly Property p_sWinName() As String Implements ICmdHandler.p_sWinName
        Get
            ' Shadows the base name so it can also satisfy the command handler interface.
            Return MyBase.p_sWinName
        End Get
    End Property

    Private Sub m_ContextMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_ContextMenu.Opening
        ' Enabling is reviewed before every menu opening so the items match the current check-out
        ' state.
        ReviewCmdEnabling()
    End Sub


#End Region 'Rennder


End Class

End Namespace
