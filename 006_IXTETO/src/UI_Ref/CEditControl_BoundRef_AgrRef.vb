' Edits a single-line field that holds a reference to another element. A label shows the
' referenced element's text, optionally as an "open" link, and a small button opens a drop-down.
' The drop-down is built from the field's reference format when it has one, or otherwise from the
' shared ref commands (Browse, Clear). When the host field is set or updated, SetTargetEiid_try
' copies and loads the field's reference into m_eiidTarget, and ReviewText rebuilds the label from
' it. A choice made through the browse dialog, a drop-down item or Clear is written to the field
' through a store transaction, and the next Update_try sees the changed reference and refreshes.
' m_bBrowseInProgress keeps the edit open while a dialog or drop-down holds the focus, and the
' command manager is attached only between OnEnter and OnLeave.
Imports IXTETO.Store
Imports IXTETO.general

Namespace UI_Ref
    Friend Class CEditControl_BoundRef_AgrRef
        Inherits GenericUI.CEditControl_BoundRef
        Implements UI_Commands.ICmdHandler

        ''' <summary>
        ''' Shows the reference text and takes the focus for the whole control; its link clicks are
        ''' passed on to the store.
        ''' </summary>
        Private WithEvents c_labelRef As New WLabel
        Private WithEvents c_btnCmdMenu As New UI_General.CBtn_DropDown

        ''' <summary>
        ''' Cached copy of the bound field's reference, or Nothing when that reference is nothing or
        ''' empty; Update_try compares it by identity with the field's current reference to detect a
        ''' new value.
        ''' </summary>
        Private WithEvents m_eiidTarget As Element.CEIID

        ''' <summary>
        ''' True while the browse dialog or drop-down is up, so OnLostFocus does not end the edit;
        ''' reset after the dialog returns or when the drop-down hides outside macro playback.
        ''' </summary>
        Private m_bBrowseInProgress As Boolean = False
        Private WithEvents m_DropDown As WDropDown
        ''' <summary>
        ''' Starts True, so the first assignment of False through p_bEditInProgress raises a final
        ''' EditFinished.
        ''' </summary>
        Private m_bEditInProgress As Boolean = True
        ''' <summary>
        ''' Decides in ReviewText whether the label text is built as an "open" link; it is also
        ''' passed to modRef.BrakeDownRefFormatString.
        ''' </summary>
        Private m_FormatAsLink As UI_General.EFormatAsLink = UI_General.EFormatAsLink.Yes
        ''' <summary>
        ''' Set only from OnEnter to OnLeave; ReviewCmdEnabling does nothing while it is Nothing.
        ''' </summary>
        Private m_CmdManger As UI_Commands.CCmdManager
        Private m_env As calc.IEnv
        ''' <summary>
        ''' Only EAccessMode.AccessReadWrite enables the Browse and Clear commands in
        ''' ReviewCmdEnabling.
        ''' </summary>
        Private m_AccessMode As EAccessMode

        ''' <summary>
        ''' Drops the cached target before the base clears the host, so MarkNonGarbage and
        ''' ReviewText no longer use the old reference.
        ''' </summary>
        Public Overrides Sub ClearHost()
            m_eiidTarget = Nothing

            MyBase.ClearHost()
        End Sub


#Region "Font handeling"


        Public Overrides Property p_font() As Drawing.Font
            Get
                Return Font
            End Get
            Set(ByVal value As Drawing.Font)
                Me.Font = value

            End Set
        End Property

        ''' <summary>
        ''' Keeps the drop-down and label in this control's font, then recomputes the fixed height
        ''' from it.
        ''' </summary>
        Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
            MyBase.OnFontChanged(e)

            If m_DropDown IsNot Nothing Then m_DropDown.Font = Font
            If c_labelRef IsNot Nothing Then c_labelRef.Font = Font

            ReviewFontRelatedDimentions()
        End Sub

#End Region


        ''' <summary>
        ''' After the base teardown, any drop-down still open is closed and torn down as well.
        ''' </summary>
        Public Overrides Sub DoTearDown()
            MyBase.DoTearDown()
            EnsureDropDownCleared()
        End Sub


        ''' <summary>
        ''' Taken from the label's p_sStraightText rather than its Text, which in link mode carries
        ''' the |...| markup built by ReviewText.
        ''' </summary>
        Public Overrides ReadOnly Property p_sCheckStateText() As String
            Get
                Return c_labelRef.p_sStraightText
            End Get
        End Property

        ''' <summary>
        ''' When drawing at the Location offset, the transform is shifted by this control's location
        ''' so the label, placed relative to this control, draws in the right spot; the matching
        ''' negative shift afterwards leaves the caller's Graphics as it was.
        ''' </summary>
        Friend Overrides Sub Rennder(ByVal g As Drawing.Graphics, ByVal offset As EOffset)

            MyBase.Rennder(g, offset)
            If offset = EOffset.Location Then
                g.TranslateTransform(Location.X, Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If

            c_labelRef.Rennder(g, offset)
            If offset = EOffset.Location Then
                g.TranslateTransform(-Location.X, -Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If

        End Sub

        ''' <summary>
        ''' Child names are built by suffix, e.g. "w" gives "w.label" and "w.bnt", so macros can
        ''' address each part.
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_labelRef.SetWinName(sWinName + ".label")
            c_btnCmdMenu.SetWinName(sWinName + ".bnt")
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_labelRef.ClearWinName()
            c_btnCmdMenu.ClearWinName()
            If Not m_DropDown Is Nothing Then m_DropDown.ClearWinName()
        End Sub

        ''' <summary>
        ''' Exposes the base name to satisfy ICmdHandler; it also prefixes the browse dialog and
        ''' drop-down names.
        ''' </summary>
        Public ReadOnly Property p_sWinName() As String Implements UI_Commands.ICmdHandler.p_sWinName
            Get
                Return MyBase.p_sWinName
            End Get

        End Property


        Public Overrides ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control
            Get
                Return c_labelRef
            End Get
        End Property


        Public Overrides ReadOnly Property p_sTypeName() As String
            Get
                Return "agrref"
            End Get
        End Property


        Public Overrides ReadOnly Property p_FieldSize() As EFormatterSize
            Get
                Return EFormatterSize.SingleLine
            End Get
        End Property


        Public Overrides ReadOnly Property p_bIsResizeAvailable() As Boolean
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Set by SetTypedFormatFromBoundFieldDef; when it is not Nothing the drop-down lists its
        ''' items, and otherwise it lists the command manager's visible items.
        ''' </summary>
        Protected m_MenuListSpec As CMenuListSpec

        Public Overrides Sub ProtectCurrentValue()
            'The current value is locally stored, so no need top protect it.
        End Sub

        Public Overrides Sub ReinstateProtectedValue()
            'The current value is locally stored, so no need top protect it.
        End Sub

        ''' <summary>
        ''' p_sTypedFormat is copied whenever pd exists, but a menu list spec is built only when the
        ''' format's type is Reference, from the format with its type stripped; a Nothing pd, an
        ''' empty format or any other type resets m_MenuListSpec to Nothing.
        ''' </summary>
        Private Sub SetTypedFormatFromBoundFieldDef(ByVal pd As calc.IPropDef)
            ' Setup the cross leved link stuff on the first pass.
            Dim menuListSpec As CMenuListSpec = Nothing
            If Not pd Is Nothing Then
                Dim sFormatString As String = pd.p_sTypedFormat
                p_sTypedFormat = sFormatString
                If sFormatString <> "" Then
                    Dim ft As UI_Format.EFormatType = UI_Format.modFormat.FormatString_ToType(sFormatString, "")
                    If ft = UI_Format.EFormatType.Reference Then
                        Dim sTypedFormat As String
                        sTypedFormat = UI_Format.modFormat.FormatString_StripType(sFormatString)
                        menuListSpec = modRef.BrakeDownRefFormatString(m_store, m_env, sTypedFormat, m_FormatAsLink)
                    End If
                End If
            End If
            m_MenuListSpec = menuListSpec
        End Sub

        ''' <summary>
        ''' Re-reads the format on each design update, so a changed reference format reaches the
        ''' drop-down before the base update runs.
        ''' </summary>
        Friend Overrides Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As UI_Page.EChanged) As ETryOpenResult
            Dim tr As ETryOpenResult = ETryOpenResult.OK
            SetTypedFormatFromBoundFieldDef(p_fdTarget)

            If tr = ETryOpenResult.OK Then
                tr = MyBase.UpdateDesign_try(ua, Changed)
            End If
            Return tr
        End Function

        ''' <summary>
        ''' fd must be an AggReference field, which is asserted.
        ''' </summary>
        Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal fd As Element.CFieldDef, ByVal bs As BorderStyle, ByVal AccessMode As EAccessMode, ByVal sTypedFormat As String)
            MyBase.New(store, fd, bs)
            'This may prove to be wrong. it is possible that I would rather make a CEditControlFacotry class that turns a field into the requred CEditControl object.
            gAssert(fd.p_dt = calc.EDataType.AggReference, "")

            ' Must be set before SetTypedFormatFromBoundFieldDef below, which passes m_env to
            ' modRef.BrakeDownRefFormatString.
            m_env = env
            p_sTypedFormat = fd.p_sTypedFormat

            SetAllMargins(0)
            SetTypedFormatFromBoundFieldDef(fd)
            m_AccessMode = AccessMode

            c_labelRef.p_bSingleLine = True

            Controls.Add(c_labelRef)

            ' A fixed 10 x 10 button; OnResize places it 3 px inside the right margin and centres
            ' it vertically.
            c_btnCmdMenu.Width = 10
            c_btnCmdMenu.Height = 10
            Me.Controls.Add(c_btnCmdMenu)
            ReviewFontRelatedDimentions()
        End Sub

        ''' <summary>
        ''' The control is one text line plus 2 px, e.g. a font 13 px high gives a fixed and
        ''' preferred height of 15.
        ''' </summary>
        Public Sub ReviewFontRelatedDimentions()
            ' Used by the Reorder field list to set Up.
            p_iFixedHeight = Font.Height + 2


            Me.SetPreferredHeight(Font.Height + 2)

        End Sub


        'manages garbage 
        Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
            ' Keeps the displayed target alive through this collection cycle before the base marks
            ' its own objects.
            If m_eiidTarget IsNot Nothing Then
                m_eiidTarget.MarkAsNonGarbage(idGarbageCollectionCycle)
            End If
            MyBase.MarkNonGarbage(idGarbageCollectionCycle)
        End Sub

        ''' <summary>
        ''' The bound field as a CField; SetTargetEiid_try reads its p_eiidRef without a null check,
        ''' so a bound field must exist when that runs.
        ''' </summary>
        Private ReadOnly Property p_fTarget() As Element.CField
            Get
                Return Element.modElement.IFieldToField(Me.p_ifTarget)
            End Get
        End Property

        ''' <summary>
        ''' A nothing or empty reference clears m_eiidTarget and returns OK; otherwise the reference
        ''' is loaded without caching older siblings, and the load result is returned.
        ''' </summary>
        Friend Function SetTargetEiid_try() As ETryOpenResult
            ' Accept the a void ref and handle that as already open.
            Dim Result As ETryOpenResult = ETryOpenResult.OK ' Assume good result for fiorst check

            If Not Element.modElement.bIsNothingOrEmpty(p_fTarget.p_eiidRef) Then
                m_eiidTarget = p_fTarget.p_eiidRef
            Else
                m_eiidTarget = Nothing
            End If

            If Not Element.modElement.bIsNothingOrEmpty(m_eiidTarget) Then
                Result = m_eiidTarget.EnsureLoaded_try(Storage.ECacheOlderSiblngs.No, Nothing, Nothing)

            End If
            Return Result

        End Function


        ''' <summary>
        ''' ReviewText runs even when loading fails, so an unloaded target shows as "Error".
        ''' </summary>
        Friend Overrides Function Event_HostFieldHasBeenSet_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult
            Dim Result As ETryOpenResult = ETryOpenResult.OK

            Result = SetTargetEiid_try()

            ReviewText()
            Return Result
        End Function

        Public ReadOnly Property p_bShowRefAsLink() As Boolean
            Get
                Return m_FormatAsLink = UI_General.EFormatAsLink.Yes
            End Get
        End Property

        Dim m_sCurrentRef As String

        ''' <summary>
        ''' Label text by case: no target gives "Empty"; not loaded gives "Error"; occupied gives
        ''' the reference, or "|" + open link + "|" + reference + "|" in link mode; otherwise the
        ''' bare reference plus "(Deleted)", e.g. "R" becomes "R(Deleted)".
        ''' </summary>
        Private Sub ReviewText()
            Dim sRef As String = "Empty" ' bad place to default to It shows that we have a mismatch between target and the control's field when that is not the case. 
            If Not m_eiidTarget Is Nothing Then
                If Not m_eiidTarget.p_bIsLoaded Then
                    sRef = "Error"
                ElseIf m_eiidTarget.p_bIsOccupied Then
                    ' Entries where the object is not defined contain just the empty  (don't check subobject existance)
                    If p_bShowRefAsLink Then
                        Dim sFieldCrossLink As String = IXTETO.Store.modLink.EiidTargetAndSubFieldDefAndEiidRootToTreeAddress(m_eiidTarget, Nothing, Nothing)
                        sRef = "|" + Store.modLink.CommandAndArgIntoLink("open", sFieldCrossLink) + "|" + m_eiidTarget.p_sReference + "|"
                    Else
                        sRef = m_eiidTarget.p_sReference
                    End If
                Else
                    sRef = m_eiidTarget.p_sBareReference + "(Deleted)"
                End If
            End If
            c_labelRef.Text = sRef
            ' The label's height follows its text; OnResize alone ran before there was any.
            c_labelRef.Height = c_labelRef.p_iPreferredHeight
        End Sub

        ''' <summary>
        ''' The element type the bound field refers to; Nothing when there is no bound prop def or
        ''' it yields no field def.
        ''' </summary>
        Private ReadOnly Property p_etReftype() As Element.CElementType
            Get
                If p_fdTarget IsNot Nothing Then
                    Dim fd As Element.CFieldDef = Element.modElement.PropDefToFieldDef(p_fdTarget)
                    If fd IsNot Nothing Then Return fd.p_etRefType
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Asserts that a cached target is still occupied and that any reference type is valid,
        ''' then runs the base checks.
        ''' </summary>
        Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)
            'check what we can:
            If m_eiidTarget IsNot Nothing Then
                gAssert(m_eiidTarget.p_bIsOccupied, "")
            End If

            If p_etReftype IsNot Nothing Then
                ' Null type is currently allowed.
                gAssert(p_etReftype.p_bIsVallid(), "")
            End If

            MyBase.Test_Validate(ua)
        End Sub

        Private Sub c_labelRef_Event_Link(ByVal sender As Object, ByVal e As CEventArgs_Link) Handles c_labelRef.Event_Link
            OnMyLink(e)
        End Sub

        ''' <summary>
        ''' The store handles the link, such as the "open" link that ReviewText builds.
        ''' </summary>
        Protected Sub OnMyLink(ByVal e As CEventArgs_Link)
            m_store.OnLink(e)
        End Sub
#Region "Editing life cycle"
        ''' <summary>
        ''' A control is in edit mode when it has been evented and then ended when it 
        ''' is resized. DO NOT DO RESIZING FROM INSIDE CALLBACKS.
        ''' </summary>
        Public Property p_bEditInProgress() As Boolean
            Get
                Return m_bEditInProgress
            End Get
            Set(ByVal value As Boolean)
                ' All Cases
                '   Active       In Progress   Operation
                '   True              True     Ignore
                '   True             False     Begin editing
                '   False             True     End Editing
                '   False            False     dont care, but probably ignore
                Dim bWasEditing As Boolean = m_bEditInProgress

                m_bEditInProgress = value
                ' Only a change from True to False raises the final EditFinished; setting False
                ' again does nothing more.
                If value = False And Not (value = bWasEditing) Then
                    OnEditFinished(New UI_General.CEventArgs_EditFinished(UI_General.EFinality.Final, Nothing))
                End If
            End Set
        End Property
#End Region

        ''' <summary>
        ''' The control is invalid only when a non-empty target failed to load; otherwise the base
        ''' decides.
        ''' </summary>
        Friend Overrides Function p_bIsVallid() As Boolean
            Dim bResult As Boolean = True
            If Not Element.modElement.bIsNothingOrEmpty(m_eiidTarget) Then
                bResult = m_eiidTarget.p_bIsLoaded
            End If
            If bResult Then
                bResult = MyBase.p_bIsVallid()
            End If
            Return bResult
        End Function


        ''' <summary>
        ''' Returns Invallid without refreshing; with no bound field it returns OK without touching
        ''' the label.
        ''' </summary>
        Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult
            Dim tr As ETryOpenResult = ETryOpenResult.OK
            If Not p_bIsVallid() Then
                tr = ETryOpenResult.Invallid
            End If
            If tr = ETryOpenResult.OK And Not p_fTarget Is Nothing Then

                ' Compared by identity, so any new reference object, even one equal to the old, is
                ' reloaded.
                If Not p_fTarget.p_eiidRef Is m_eiidTarget Then
                    ' check for a change in the EIID. this should not change unless the raw ref
                    ' id valid, if the eiids are different then another value was writen too it.
                    tr = SetTargetEiid_try()
                End If
                ' The label is refreshed before the base update, and only when the reload
                ' succeeded.
                If tr = ETryOpenResult.OK Then
                    ReviewText()
                    tr = MyBase.Update_try(ua)
                End If
            End If
            Return tr
        End Function

        ''' <summary>
        ''' Writes only when the field's reference differs by identity, and returns OK when there is
        ''' no field or nothing changed; m_eiidTarget is not touched here, because Update_try picks
        ''' up the new value.
        ''' </summary>
        Private Function EnsureBoundFieldValueSetToRef_val(ByVal eiidRef As Element.CEIID) As EOpenResult
            Dim Result As EOpenResult = EOpenResult.OK

            If Not p_fTarget Is Nothing Then
                If p_fTarget.p_eiidRef IsNot eiidRef Then
                    Result = m_store.ChangeFieldViaTransaction_val(p_eiidHost, Element.modElement.PropDefToFieldDef(p_fdTarget), eiidRef)
                End If
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Opens a modal browse dialog over elements of the reference type and writes the selection
        ''' only on OK; m_bBrowseInProgress covers ShowDialog, so the focus moving to the dialog
        ''' does not end the edit.
        ''' </summary>
        Private Sub Cmd_Browse_Validator()
            If p_etReftype IsNot Nothing Then ' EG if file has elements removed and then is reloaded after a load the ref may no longer exist, and no cmd object is defined.
                Dim dlgBrowse As Store.WGenericDlg_Browse = New Store.WGenericDlg_Browse(m_store, p_etReftype, _
                                                                p_sWinName + ".ElBrowse", Nothing)
                ' This is needed because this gets popd in thre editor an has a no parent when it pops generic dlg from the editor.
                dlgBrowse.AddHelpLink(UI_Help.modHelp.k_linkdescHelpLink_AgrRef_Intro)


                m_bBrowseInProgress = True
                dlgBrowse.ShowDialog(FindForm)
                If dlgBrowse.p_Result = UI_General.EGenericDlgResult.OK Then
                    EnsureBoundFieldValueSetToRef_val(dlgBrowse.p_eiidSelected)
                End If
                m_bBrowseInProgress = False
                dlgBrowse.Dispose()
            Else
                UI_General.modUI_General.MyMsgBox("The database may have been changed on another machine.", MsgBoxStyle.OkOnly, "Error", Nothing)
            End If

        End Sub

        ''' <summary>
        ''' Writes Nothing into the bound field through a transaction; the result is not checked.
        ''' </summary>
        Private Sub Cmd_Clear()
            m_store.ChangeFieldViaTransaction_val(p_eiidHost, Element.modElement.PropDefToFieldDef(p_fdTarget), Nothing)
        End Sub

        ''' <summary>
        ''' Focus is pushed to this control first; if it cannot be taken, the command is ignored.
        ''' After Browse or Clear runs, the edit is ended.
        ''' </summary>
        Public Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements UI_Commands.ICmdHandler.DoCommand_Val
            Const bPushFocusIfRequred As Boolean = True ' Since it is not currently possible to have no focus, the will always push focus.
            Dim bTargetControlHasFocus As Boolean = IsFocused(Me) ' either I have the focus or it was passed in.
            If bPushFocusIfRequred And bTargetControlHasFocus = False Then
                bTargetControlHasFocus = FocusOn(Me)
            End If
            If bTargetControlHasFocus Then
                Select Case CmdId
                    Case ERefCommands.Browse
                        Cmd_Browse_Validator()
                    Case ERefCommands.Clear
                        Cmd_Clear()
                End Select
                'staying in edit mode after cmd complete looks strange.
                p_bEditInProgress = False
            End If

        End Sub

        ''' <summary>
        ''' Each click builds a fresh drop-down. If the spec cannot build one, it is cleared and
        ''' nothing is shown. m_bBrowseInProgress is set before showing it and reset in
        ''' m_DropDown_Event_NoLongerVisible. If focus cannot be taken, only the command enabling is
        ''' reviewed.
        ''' </summary>
        Private Sub c_btnCmdMenu_Evant_Clicked(ByVal sender As Object, ByVal e As EventArgs) Handles c_btnCmdMenu.Evant_Clicked
            If FocusOn(Me) Then
                ReviewCmdEnabling()
                EnsureDropDownCleared()
                modGenerlPublic.TearDown_ControlTree(m_DropDown)
                m_DropDown = New WDropDown


                If m_MenuListSpec IsNot Nothing Then

                    ' If we are setup to do a specific menu list, use it here.
                    Dim bAllowEmpty As EAllowEmpty = EAllowEmpty.Yes
                    ' A reference to an enumeration type must keep a value, so the empty entry is
                    ' left out; for any other type, or no field, empty is allowed.
                    If Not p_fTarget Is Nothing AndAlso Not p_fTarget.p_FieldDef.p_etRefType Is Nothing AndAlso (p_fTarget.p_FieldDef.p_etRefType.p_Flags And calc.EObjDefFlags.Enumeration) = calc.EObjDefFlags.Enumeration Then
                        bAllowEmpty = EAllowEmpty.No
                    End If
                    If m_MenuListSpec.MakeSourceDropDown_val(m_store, m_env, p_eiidHost, m_DropDown, bAllowEmpty) = EOpenResult.OK Then
                        m_DropDown.SetWinName(p_sWinName + ".dropdown")
                    Else
                        EnsureDropDownCleared()
                    End If
                Else
                    'If we are not setup to do a specific menu list, use the commands assigned to this control
                    m_CmdManger.AddVisibleItemsToDropDownControl(m_DropDown)
                    m_DropDown.SetWinName(p_sWinName + ".dropdown")
                End If

                If Not m_DropDown Is Nothing Then
                    m_bBrowseInProgress = True
                    m_DropDown.ShowSelf(PointToScreen(c_btnCmdMenu.Location), 100)
                End If
            Else
                ReviewCmdEnabling()
            End If
        End Sub

        ''' <summary>
        ''' Example: with a margin rectangle at left 0, width 200, height 15, the button goes to
        ''' left 200 - 13 = 187 and top (15 - 10) / 2 = 2.5, which the Integer conversion rounds to
        ''' 2; the label gets width 187 - 0 - 2 = 185.
        ''' </summary>
        Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
            MyBase.OnResize(e)
            Dim r1 As Rectangle = p_rectMargin

            c_btnCmdMenu.Left = r1.Right - (c_btnCmdMenu.Width + 3)
            c_btnCmdMenu.Top = r1.Top + ((r1.Height - c_btnCmdMenu.Height) / 2)

            c_labelRef.Left = r1.Left
            c_labelRef.Top = r1.Top
            c_labelRef.Width = c_btnCmdMenu.Left - r1.Left - 2
            c_labelRef.Height = c_labelRef.p_iPreferredHeight
        End Sub

        Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
            ' While browsing or showing the drop-down, the edit stays open; so it does while the
            ' focus has only moved to the label or the button, which Mono focuses on a click.
            If Not m_bBrowseInProgress AndAlso Not ContainsFocus Then
                p_bEditInProgress = False
            End If
            MyBase.OnLostFocus(e)
        End Sub

        Public ReadOnly Property p_bIsResizable() As Boolean

            Get
                Return (False)
            End Get
        End Property

        ''' <summary>
        ''' Does nothing when there is no drop-down; setting the field to Nothing also detaches its
        ''' WithEvents handlers.
        ''' </summary>
        Private Sub EnsureDropDownCleared()
            If Not m_DropDown Is Nothing Then
                m_DropDown.Close()
                modGenerlPublic.TearDown_ControlTree(m_DropDown)
                m_DropDown.ClearWinName()
                m_DropDown = Nothing
            End If
        End Sub

        ''' <summary>
        ''' A CRefDropDownItem whose object is exactly a CEIID writes that reference; a CCmd or
        ''' subclass runs without being recorded; any other item writes the database's empty
        ''' reference. Every path closes the drop-down and raises a final EditFinished.
        ''' </summary>
        Private Sub m_DropDown_Event_ItemClicked(ByVal sender As Object, ByVal e As CEventArgs_SelectedItem) Handles m_DropDown.Event_ItemClicked
            If IsType(e.m_SelectedItem, GetType(CRefDropDownItem)) Then
                'This should be an existing element in the database
                Dim rddi As CRefDropDownItem = CType(e.m_SelectedItem, CRefDropDownItem)
                ' GetType is compared for equality, so only an object of exactly CEIID matches,
                ' not a subclass.
                Select Case rddi.m_obj.GetType()
                    Case GetType(Element.CEIID)
                        EnsureBoundFieldValueSetToRef_val(CType(rddi.m_obj, Element.CEIID))
                End Select
            Else
                If IsType(e.m_SelectedItem, GetType(UI_Commands.CCmd)) Or e.m_SelectedItem.GetType().IsSubclassOf(GetType(UI_Commands.CCmd)) Then
                    CType(e.m_SelectedItem, UI_Commands.CCmd).Execute(UI_Commands.ERecordAct.No)
                Else
                    EnsureBoundFieldValueSetToRef_val(p_db.m_eiidEmpty)
                End If
            End If
            If Not m_DropDown Is Nothing Then m_DropDown.Close()

            OnEditFinished(New UI_General.CEventArgs_EditFinished(UI_General.EFinality.Final, Nothing))


        End Sub

        ''' <summary>
        ''' While entered, Browse is enabled only in read-write mode, and Clear also needs a
        ''' non-empty target. When not entered, Browse is hidden and Clear disabled.
        ''' </summary>
        Private Sub ReviewCmdEnabling()
            If m_CmdManger IsNot Nothing Then
                If p_bIsEntered Then
                    Dim bHaveAValidReference As Boolean = False
                    If m_eiidTarget IsNot Nothing Then
                        bHaveAValidReference = Not m_eiidTarget.p_bEmpty
                    End If
                    Dim bCannnotEditReadonly As Boolean = (m_AccessMode = EAccessMode.AccessReadWrite)

                    m_CmdManger.SetCmdEnableState(ERefCommands.Browse, bCannnotEditReadonly)

                    ' Only show the commands if the object is not em pty
                    m_CmdManger.SetCmdEnableState(ERefCommands.Clear, bHaveAValidReference And bCannnotEditReadonly)
                Else
                    m_CmdManger.SetCmdMenuItemVisibility(ERefCommands.Browse, False)
                    m_CmdManger.SetCmdEnableState(ERefCommands.Clear, False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' context must be a CEIID or Nothing, because CType throws on any other type.
        ''' </summary>
        Public Sub ListedRef_ActionHandler(ByVal context As Object)
            m_store.ChangeFieldViaTransaction_val(p_eiidHost, Element.modElement.PropDefToFieldDef(p_fdTarget), CType(context, Element.CEIID))

        End Sub

        ''' <summary>
        ''' The shared ref command manager is enabled for this control before the base OnEnter runs,
        ''' and the enabling is reviewed after it.
        ''' </summary>
        Protected Overrides Sub OnEnter(ByVal e As EventArgs)
            m_bActive = True
            m_CmdManger = modRef.g_cmControlAgrRef
            m_CmdManger.Enable(Me)
            MyBase.OnEnter(e)
            ReviewCmdEnabling()


            c_labelRef.Font = New Font(c_labelRef.Font, FontStyle.Regular)
        End Sub

        ''' <summary>
        ''' The manager is released before the base OnLeave; afterwards ReviewCmdEnabling does
        ''' nothing until the next OnEnter.
        ''' </summary>
        Protected Overrides Sub OnLeave(ByVal e As EventArgs)
            m_CmdManger.Dissable(Me)
            m_CmdManger = Nothing

            m_bActive = False
            c_labelRef.Font = New Font(c_labelRef.Font, FontStyle.Regular)
            MyBase.OnLeave(e)

        End Sub
        ''' <summary>
        ''' Claims arrows, Tab, Enter and Escape as input keys, so the form does not use them for
        ''' dialog navigation and they reach this control's key handling.
        ''' </summary>
        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Select Case keyData
                Case Keys.Up
                    Return True
                Case Keys.Down
                    Return True
                Case Keys.Tab
                    Return True
                Case Keys.Enter
                    Return True
                Case Keys.Escape
                    Return True
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function

        ''' <summary>
        ''' Replays a recorded "Navigate" act from its argument and returns an empty reason; any
        ''' other act goes to the base.
        ''' </summary>
        Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
            Dim sReason As String = ""
            Select Case idAct
                Case "Navigate"
                    Dim actArg As Macro.CActArg_Navigate
                    actArg = CType(arg, Macro.CActArg_Navigate)
                    Act_Navigate(New UI_General.CEventArgs_Navigate(actArg.m_Nav, actArg.m_NavSource))
                Case Else
                    sReason = MyBase.DoAct(idAct, arg, bufferAck)
            End Select
            Return sReason
        End Function


        ''' <summary>
        ''' Records the act with the macro manager before raising the navigation; DoAct replays it.
        ''' </summary>
        Private Sub Act_Navigate(ByVal e As UI_General.CEventArgs_Navigate)
            Macro.g_MacroManager.AddActorAct(p_sWinName, "Navigate", New Macro.CActArg_Navigate(e))
            OnNavigate(e)
        End Sub

        ''' <summary>
        ''' A wheel delta that maps to no navigation is ignored; the base handler always runs.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            Dim navThis As UI_General.Navigation = UI_General.Navigation.FromMouseWheelDelta(e.Delta)
            If navThis.m_NavType <> UI_General.ENavType.None Then
                OnNavigate(New UI_General.CEventArgs_Navigate(navThis))
            End If
            MyBase.OnMouseWheel(e)
        End Sub

        ''' <summary>
        ''' The base command table gets the key first; if it declines, the key is mapped to a
        ''' navigation and handled through Act_Navigate, so it is recorded.
        ''' </summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
            'Implement commands that work from this control if the cmd table does not handle it
            If MyBase.ProcessCmdKey(msg, keyData) Then
                Return True
            Else
                Dim navThis As UI_General.Navigation = UI_General.Navigation.Make(keyData)

                If navThis.m_NavType <> UI_General.ENavType.None Then
                    If UI_General.modUI_General.StandardCmdKeyNavigation(navThis, AddressOf Act_Navigate) Then
                        Return True
                    End If
                End If
            End If
            Return False
        End Function


        ''' <summary>
        ''' Clicking the label focuses the whole control, and the command enabling is reviewed.
        ''' </summary>
        Private Sub c_labelRef_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles c_labelRef.MouseDown
            FocusOn(Me)
            ReviewCmdEnabling()
        End Sub

        Private Sub m_DropDown_Event_NoLongerVisible(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_DropDown.Event_NoLongerVisible
            If Macro.g_MacroManager.p_mode <> Macro.CMacroManager.EMode.Playback Then
                'This stops infinit loop in Cmd test which calls button and menu item (which send two lostfucus events). when the button is clicked, the browse dropdown menu item returns as hidden in cmd.vb on clicked()
                m_bBrowseInProgress = False
            End If
            ' The drop-down is cleared every time it hides, whatever the macro mode.
            EnsureDropDownCleared()

        End Sub

    End Class
End Namespace
