' Provides store-bound edit controls. CEditControl_BoundRef holds the host field and derives the
' target property definition and host element id from it. SetHost_try stores that field and then
' calls Event_HostFieldHasBeenSet_try. CEditControl_BoundRef_Simple overrides that hook to load
' its inner IMyControl, which a formatter creates. The formatter converts field objects to edit
' values on load and in Update_try, and converts edits back before committing them through a store
' transaction. CMyControl is the base for inner controls: SetValue goes through the DoSetValue
' hook and also records the value in m_valueOld.
Imports System
Imports System.Windows.Forms
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.Element

Namespace GenericUI

    ''' <summary>
    ''' Container that puts one formatter-made inner control in its Controls, forwards most
    ''' properties and calls to it, and translates between the bound field's value and the inner
    ''' control's edit value in both directions.
    ''' </summary>
    Friend Class CEditControl_BoundRef_Simple
        Inherits CEditControl_BoundRef
        Implements IXTETO.general.IFocusable
        ''' <summary>
        ''' Declared WithEvents so the handlers below receive its edit, height and navigation
        ''' events; it stays Nothing if the constructor found no data type, and most members below
        ''' dereference it without a check.
        ''' </summary>
        Private WithEvents m_mycontrol As IXTETO.UI_General.IMyControl
        ''' <summary>
        ''' Converts field objects to edit values and back, validates edit values and compares
        ''' objects.
        ''' </summary>
        Private m_formatter As CFormatter
        Private m_FieldSize As IXTETO.general.EFormatterSize
        ''' <summary>
        ''' True while a commit transaction runs and while OnEditFinished is raised; Update_try does
        ''' nothing while it is set, so a refresh arriving during those calls cannot overwrite the
        ''' inner control.
        ''' </summary>
        Private m_bBubleUpdatesSuspended As Boolean
        ''' <summary>
        ''' Snapshot of the inner control's raw edit value, not a converted field object.
        ''' </summary>
        Private m_ProtectedEditValue As Object


        ''' <summary>
        ''' Clears the inner control's host first, then the base, which drops m_fieldHost.
        ''' </summary>
        Public Overrides Sub ClearHost()
            If m_mycontrol IsNot Nothing Then
                m_mycontrol.ClearHost()
            End If
            MyBase.ClearHost()
        End Sub

        Public Overrides Property p_font() As System.Drawing.Font
            Get
                Return Font
            End Get
            Set(ByVal Value As Font)
                Font = Value
                ' The inner control takes the new font and the preferred height is recomputed,
                ' because text height depends on the font.
                If Not m_mycontrol Is Nothing Then
                    m_mycontrol.p_font = Font
                    SetPreferredHeight(GetPreferedHeight)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Handles font changes from any source, including the p_font setter, keeping the inner
        ''' control and preferred height in step.
        ''' </summary>
        Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
            MyBase.OnFontChanged(e)
            If Not m_mycontrol Is Nothing Then
                m_mycontrol.p_font = Font
                SetPreferredHeight(GetPreferedHeight)
            End If

        End Sub

        Public ReadOnly Property Focused() As Boolean
            Get
                Return p_Focused
            End Get
        End Property

        ''' <summary>
        ''' True only when an inner control exists and modGeneral.IsFocused reports its control as
        ''' focused.
        ''' </summary>
        Public ReadOnly Property p_Focused() As Boolean Implements IXTETO.general.IFocusable.p_Focused
            Get
                Return Not m_mycontrol Is Nothing AndAlso IXTETO.general.modGeneral.IsFocused(m_mycontrol.p_control)
            End Get
        End Property


        ''' <summary>
        ''' Returns False when there is no inner control or it has no control; otherwise returns
        ''' FocusOn's result for the inner control.
        ''' </summary>
        Public Function MyFocus() As Boolean Implements IXTETO.general.IFocusable.MyFocus
            MyFocus = False
            If Not m_mycontrol Is Nothing Then
                If Not m_mycontrol.p_control Is Nothing Then
                    MyFocus = IXTETO.general.modGeneral.FocusOn(m_mycontrol.p_control)
                End If
            End If

        End Function

        ''' <summary>
        ''' Sends focus to the inner control instead of this container.
        ''' </summary>
        Public Function Focus() As Boolean
            Return MyFocus()
        End Function


        ''' <summary>
        ''' Copies the target property definition's typed format to the inner control when it
        ''' differs, then returns the inner control's design update result; returns OK if there is
        ''' no inner control.
        ''' </summary>
        Friend Overrides Function UpdateDesign_try(ByVal ua As IXTETO.calc.CUpdateArgs, ByRef Changed As IXTETO.UI_Page.EChanged) As IXTETO.general.ETryOpenResult
            UpdateDesign_try = IXTETO.general.ETryOpenResult.OK
            If (Not Me.p_fdTarget Is Nothing AndAlso Me.p_sTypedFormat <> Me.p_fdTarget.p_sTypedFormat) Then
                Me.p_sTypedFormat = Me.p_fdTarget.p_sTypedFormat
            End If

            If (Not m_mycontrol Is Nothing) Then
                Return m_mycontrol.UpdateDesign_try(ua, Changed)
            End If
        End Function

        ''' <summary>
        ''' The typed format is stored only on the inner control.
        ''' </summary>
        Public Overrides Property p_sTypedFormat() As String
            Get
                Return m_mycontrol.p_sTypedFormat
            End Get
            Set(ByVal Value As String)
                m_mycontrol.p_sTypedFormat = Value
            End Set
        End Property


        ''' <summary>
        ''' The inner control receives the new repository before the base class reacts to the
        ''' change.
        ''' </summary>
        Protected Overrides Sub Event_CmdManamgerReposotoryChanged()
            If Not m_mycontrol Is Nothing Then
                m_mycontrol.SetCmdManamgerReposotory(m_CmdManagerRepository)
            End If
            MyBase.Event_CmdManamgerReposotoryChanged()
        End Sub

        Public Overrides ReadOnly Property p_bIsOkToUpdate() As Boolean
            Get
                Return m_mycontrol.p_bIsOkToUpdate
            End Get
        End Property

        Public Overrides ReadOnly Property p_sCheckStateText() As String
            Get
                Return m_mycontrol.p_sCheckStateText
            End Get
        End Property

        ''' <summary>
        ''' When drawing at Location, the graphics origin is shifted to this control before the
        ''' inner control draws, then shifted back; e.g. at (10, 20) the inner control draws offset
        ''' by 10,20 and the caller's transform is then restored by -10,-20.
        ''' </summary>
        Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As general.EOffset)
            If offset = IXTETO.general.EOffset.Location Then
                g.TranslateTransform(Location.X, Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If
            Me.m_mycontrol.Rennder(g, offset)
            If offset = IXTETO.general.EOffset.Location Then
                g.TranslateTransform(-Location.X, -Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If
        End Sub

        ''' <summary>
        ''' The inner control gets the same name with a suffix, e.g. "amount" becomes "amount.data".
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            Me.m_mycontrol.SetWinName(sWinName & ".data")
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            m_mycontrol.ClearWinName()
        End Sub


        Public Overrides ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control
            Get
                Return m_mycontrol.p_controlFocusTarget
            End Get
        End Property

        Public Overrides ReadOnly Property p_sTypeName() As String
            Get
                Return "simple"
            End Get
        End Property

        ''' <summary>
        ''' Stores the inner control's current edit value unconverted, so ReinstateProtectedValue
        ''' can pass it straight back.
        ''' </summary>
        Public Overrides Sub ProtectCurrentValue()
            m_ProtectedEditValue = m_mycontrol.p_Value
        End Sub

        ''' <summary>
        ''' Restores nothing if no snapshot was taken.
        ''' </summary>
        Public Overrides Sub ReinstateProtectedValue()
            If Not m_ProtectedEditValue Is Nothing Then
                g_Log.Log("General", IXTETO.general.ell.Verbose, "Reinstating -" & m_ProtectedEditValue.ToString)
                m_mycontrol.SetValue(m_ProtectedEditValue)
            End If
        End Sub

        ''' <summary>
        ''' Checks that the field value can be read and that the formatter rates it equal to the
        ''' inner control's value converted back to an object, then runs the inner control's and the
        ''' base's checks.
        ''' </summary>
        Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)
            Dim eresult As IXTETO.general.ETryOpenResult
            Dim value As Object
            eresult = Me.p_ifTarget.GetValue_try(value, ua)
            gAssert(eresult = general.ETryOpenResult.OK, "")
            gAssert(m_formatter.CompareObjects(m_formatter.GetObjectFromEditValue_fe(m_mycontrol.p_Value, general.EErrorResponse.ThrowError), value) = general.ECompareResults.EqualTo, "")
            m_mycontrol.Test_Validate(ua)
            MyBase.Test_Validate(ua)

        End Sub

        ''' <summary>
        ''' Returns GeneralFailure with no bound field, or the field read's result otherwise; the
        ''' inner control is only updated when the read succeeds, so on failure it keeps its
        ''' previous value.
        ''' </summary>
        Private Function ReloadControlFromBoundField_try(ByVal ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
            Dim value As Object
            ReloadControlFromBoundField_try = general.ETryOpenResult.OK
            If Me.p_ifTarget Is Nothing Then
                ReloadControlFromBoundField_try = general.ETryOpenResult.GeneralFailure
            End If
            If ReloadControlFromBoundField_try = general.ETryOpenResult.OK Then
                ReloadControlFromBoundField_try = p_ifTarget.GetValue_try(value, ua)
            End If
            Dim ValueEdit As Object
            If ReloadControlFromBoundField_try = general.ETryOpenResult.OK Then

                Me.m_formatter.GetEditValueFromObject(value, ValueEdit)
                Me.m_mycontrol.SetValue(ValueEdit)
            End If
        End Function


        ''' <summary>
        ''' Called by SetHost_try right after the field is stored, so binding a field loads its
        ''' value into the control at once.
        ''' </summary>
        Friend Overrides Function Event_HostFieldHasBeenSet_try(ByVal ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
            Event_HostFieldHasBeenSet_try = Me.ReloadControlFromBoundField_try(ua)
        End Function


        ''' <summary>
        ''' Height is the inner control's height plus this control's border margin; e.g. Height 30
        ''' and DisplayRectangle height 26 give a 4-pixel margin, so an inner height of 20 yields
        ''' 24.
        ''' </summary>
        Public Sub RedoHeight()
            Me.Height = m_mycontrol.p_control.Height + (Me.Height - DisplayRectangle.Height)
        End Sub


        ''' <summary>
        ''' The formatter and inner control are created only when pdTarget yields a data type;
        ''' otherwise m_mycontrol stays Nothing.
        ''' </summary>
        Public Sub New(ByVal Store As IXTETO.Store.CStore, ByVal pdTarget As IXTETO.calc.IPropDef, ByVal sTypedFormat As String, ByVal bs As BorderStyle, ByVal AccessMode As general.EAccessMode)
            MyBase.New(Store, pdTarget, bs)
            m_FieldSize = IXTETO.general.EFormatterSize.SingleLine
            m_bBubleUpdatesSuspended = False

            Dim dt As calc.CDataType = pdTarget.MakeDataType
            If Not dt Is Nothing Then


                ' The formatter is chosen from the store, property definition and typed format,
                ' and it produces the inner control for the given access mode.
                Dim f As CFormatter = modFormatter.MakeFormatter(Store, pdTarget, sTypedFormat)
                Me.m_formatter = f
                Me.m_mycontrol = f.GetEmptyEditControl(AccessMode)
                RedoHeight()

                Me.m_mycontrol.p_BorderStyle = bs


                gAssert(Not Me.m_mycontrol Is Nothing, "")

                ' Resizable inner controls fill the container; others dock to the top and keep
                ' their own height.
                If Not Me.m_mycontrol Is Nothing Then
                    Me.Controls.Add(Me.m_mycontrol.p_control)
                    If m_mycontrol.p_bIsResizeAvailable Then
                        Me.m_mycontrol.p_control.Dock = DockStyle.Fill
                    Else
                        Me.m_mycontrol.p_control.Dock = DockStyle.Top
                    End If
                End If


                ' The preferred height is computed after the inner control is docked and sized.
                SetPreferredHeight(GetPreferedHeight)


            End If

        End Sub

        ''' <summary>
        ''' Returns Nothing when the formatter rejects the edit value, filling in a default message
        ''' if it gave none; callers treat any Nothing result as failure, so a converted value of
        ''' Nothing is also rejected.
        ''' </summary>
        Private Function VallidateAndConvertEditValueToResultValue(ByVal valueEdit As Object, ByRef sError As String) As Object
            VallidateAndConvertEditValueToResultValue = Nothing
            If m_formatter.IsEditValueOK(valueEdit, sError) Then
                VallidateAndConvertEditValueToResultValue = m_formatter.GetObjectFromEditValue_fe(valueEdit, general.EErrorResponse.SupplyDefault)
            Else
                If sError = "" Then sError = "Formatting Error."
            End If
        End Function

        ''' <summary>
        ''' Abort passes through with OK True. Validating only checks the proposed value. Interimn
        ''' and Final convert the inner control's current value and either commit it or, when
        ''' commits are off, return it in e.m_valueProposed. In every case OnEditFinished is raised
        ''' afterwards.
        ''' </summary>
        Private Sub m_mycontrol_EditFinsihed(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_EditFinished) Handles m_mycontrol.EditFinsihed
            Dim bOK As Boolean
            bOK = True
            Select Case e.m_Finality
                Case IXTETO.UI_General.EFinality.Abort

                Case IXTETO.UI_General.EFinality.Validating
                    e.m_bOK = Not VallidateAndConvertEditValueToResultValue(e.m_valueProposed, e.m_sError) Is Nothing
                    bOK = e.m_bOK

                Case IXTETO.UI_General.EFinality.Interimn, IXTETO.UI_General.EFinality.Final
                    ' Listeners get the edit context along with the result.
                    e.m_EditContext = p_EditContext
                    Dim value As Object
                    Dim sCommitError As String = ""
                    value = VallidateAndConvertEditValueToResultValue(m_mycontrol.p_Value, sCommitError)
                    If Not value Is Nothing Then
                        If m_bCommitOutChanges Then
                            Dim f As IXTETO.Element.CField = IXTETO.Element.modElement.IFieldToField(p_ifTarget)
                            ' If the bound field is not a CField, the edit is downgraded to Abort
                            ' and nothing is written.
                            If Not f Is Nothing Then
                                ' Equal values skip the transaction, but the control is still
                                ' reloaded below.
                                If f.IsDifferentToObject(value) Then
                                    ' Suspended so updates raised while the transaction runs do
                                    ' not reload the inner control mid-commit.
                                    m_bBubleUpdatesSuspended = True
                                    g_Log.Log("General", IXTETO.general.ell.Verbose, "Value Changed - Start Commit")
                                    bOK = m_store.ChangeFieldViaTransaction_val(Me.p_eiidHost, modElement.PropDefToFieldDef(p_ifTarget.p_pdParent), value) = IXTETO.general.EOpenResult.OK

                                    ' The snapshot is taken after the commit attempt, whether or
                                    ' not the transaction returned OK.
                                    Me.ProtectCurrentValue()
                                    g_Log.Log("Write", IXTETO.general.ell.Verbose, "End Commit")
                                    m_bBubleUpdatesSuspended = False
                                End If
                                ' Reloads through the formatter only when the store is fully
                                ' connected, using a recalculating update cycle with the Bind
                                ' flag, so the control shows the value as stored and formatted.
                                If m_store.p_bFullyConnected Then
                                    ReloadControlFromBoundField_try(New IXTETO.calc.CUpdateArgs(Me.p_db.GetUpdateCycleId(IXTETO.general.EWithRecalculation.Yes), calc.EUpdateFlags.Bind Or m_store.p_UpdateFlagsRecalc_PolicyAndSuspension, Nothing))
                                End If
                            Else
                                e.m_Finality = IXTETO.UI_General.EFinality.Abort
                            End If
                        Else
                            e.m_valueProposed = value
                        End If
                    Else
                        bOK = False
                    End If
            End Select

            e.m_bOK = bOK
            ' Suspended again so listeners that trigger updates cannot overwrite the inner control
            ' while they handle the event.
            Me.m_bBubleUpdatesSuspended = True
            Me.OnEditFinished(e)
            Me.m_bBubleUpdatesSuspended = False
        End Sub

        Private Sub m_mycontrol_EditStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_mycontrol.EditStarted
            OnEditStarted(e)
        End Sub

        ''' <summary>
        ''' Inner control's preferred height plus this control's border margin, as in RedoHeight.
        ''' </summary>
        Private Function GetPreferedHeight() As Integer
            Return m_mycontrol.p_iPreferredHeight + (Me.Height - DisplayRectangle.Height)
        End Function

        ''' <summary>
        ''' Keeps this control's preferred height in step when the inner control's requirement
        ''' changes.
        ''' </summary>
        Private Sub m_mycontrol_Event_PreferredHeightChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_mycontrol.Event_PreferredHeightChanged
            SetPreferredHeight(GetPreferedHeight())
        End Sub

        Public Overrides ReadOnly Property p_bIsResizeAvailable() As Boolean
            Get
                Return m_mycontrol.p_bIsResizeAvailable
            End Get
        End Property

        Public Overrides ReadOnly Property p_FieldSize() As IXTETO.general.EFormatterSize
            Get
                Return m_mycontrol.p_FieldSize
            End Get
        End Property

        ''' <summary>
        ''' Returns Invallid when the host or target field is invalid. Returns OK without doing
        ''' anything while suspended, while the inner control is not ready, or with no target
        ''' definition. Otherwise it refreshes the typed format on the formatter and inner control,
        ''' reads and converts the field value, sets it, and returns the inner control's own update
        ''' result.
        ''' </summary>
        Public Overrides Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
            Dim eresult As IXTETO.general.ETryOpenResult

            eresult = general.ETryOpenResult.OK
            If (Not p_bIsVallid()) Then
                eresult = general.ETryOpenResult.Invallid
            End If
            If eresult = general.ETryOpenResult.OK Then
                If Me.p_bIsTargetFieldValid Then

                    If (Not Me.m_bBubleUpdatesSuspended) Then
                        If m_mycontrol.p_bIsOkToUpdate Then

                            If Not p_fdTarget Is Nothing Then
                                m_formatter.p_sTypedFormat = p_fdTarget.p_sTypedFormat
                                m_mycontrol.p_sTypedFormat = p_fdTarget.p_sTypedFormat
                                Dim ValueEdit As Object
                                Dim valueObject As Object
                                eresult = p_ifTarget.GetValue_try(valueObject, ua)
                                If eresult = general.ETryOpenResult.OK Then
                                    m_formatter.GetEditValueFromObject(valueObject, ValueEdit)
                                    m_mycontrol.SetValue(ValueEdit)
                                    eresult = m_mycontrol.Update_try(ua)
                                End If
                            End If

                        End If
                    End If
                Else
                    eresult = general.ETryOpenResult.Invallid
                End If

            End If
            Return eresult
        End Function

        ''' <summary>
        ''' The navigation source is tagged as an edit control before the event is forwarded.
        ''' </summary>
        Private Sub m_mycontrol_Event_Navigate(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_Navigate) Handles m_mycontrol.Event_Navigate
            e.m_NavSource = IXTETO.UI_General.ENavSource.EditControl
            Me.OnNavigate(e)
        End Sub


    End Class ' end of class CEditControl_BoundRef_Simple

    ''' <summary>
    ''' Supplies default hooks for bindable controls: design updates return OK, printing reports
    ''' OffPage with no printable interface, and validity is True.
    ''' </summary>
    Friend MustInherit Class CEditControl_Bindable
        Inherits CEditControl_Store
        Implements IXTETO.UI_General.IBindableEditControl
        ''' <summary>
        ''' Bound field; set by SetHost_try and cleared by CEditControl_BoundRef.ClearHost.
        ''' </summary>
        Protected m_fieldHost As IXTETO.Element.IField
        Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal bs As BorderStyle)
            MyBase.New(store, bs)
        End Sub

        Public Overridable ReadOnly Property p_sTypeName() As String
            Get
                Return ""
            End Get
        End Property

        Friend Overridable Function UpdateDesign_try(ByVal ua As IXTETO.calc.CUpdateArgs, ByRef Changed As IXTETO.UI_Page.EChanged) As IXTETO.general.ETryOpenResult
            UpdateDesign_try = IXTETO.general.ETryOpenResult.OK
        End Function

        Friend Overridable Function PrintPage(ByVal PageContext As IXTETO.general.CPageContext, ByVal paraParent As IXTETO.UI_Page.CPara, ByVal PrintPos As IXTETO.general.CPrintPos) As IXTETO.general.EPrintPrepState
            Return IXTETO.general.EPrintPrepState.OffPage
        End Function

        Friend Overridable Function GetPrintableInterface() As IXTETO.general.IPrintable
            Return Nothing
        End Function

        Friend Overridable Function p_bIsVallid() As Boolean
            Return True
        End Function

        Public Overridable Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs) Implements IXTETO.UI_General.IBindableEditControl.MarkNonGarbage

        End Sub

        Public Overridable Function SetHost_try(ByVal filedHost As IXTETO.Element.IField, ByVal ua As IXTETO.calc.CUpdateArgs, Optional ByVal eiidTarget As IXTETO.Element.CEIID = Nothing) As IXTETO.General.ETryOpenResult Implements IXTETO.UI_General.IBindableEditControl.SetHost_try

        End Function
    End Class

    ''' <summary>
    ''' Holds the host field and derives the target property definition, host element id and
    ''' validity from it.
    ''' </summary>
    Friend MustInherit Class CEditControl_BoundRef
        Inherits CEditControl_Bindable
        ''' <summary>
        ''' Only drops the host field; it does not call the base implementation.
        ''' </summary>
        Public Overrides Sub ClearHost()
            m_fieldHost = Nothing
        End Sub

        ''' <summary>
        ''' Marks the host element as in use for this collection cycle; does nothing when there is
        ''' no host.
        ''' </summary>
        Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As IXTETO.calc.CUpdateArgs)
            If p_eiidHost IsNot Nothing Then
                p_eiidHost.MarkAsNonGarbage(idGarbageCollectionCycle)
            End If
        End Sub

        ''' <summary>
        ''' A Nothing field gives GeneralFailure and leaves the current host unchanged; otherwise
        ''' the field is stored and the result of Event_HostFieldHasBeenSet_try is returned.
        ''' </summary>
        Public Overrides Function SetHost_try(ByVal fieldHost As IXTETO.Element.IField, ByVal ua As IXTETO.calc.CUpdateArgs, Optional ByVal eiidTarget As IXTETO.Element.CEIID = Nothing) As IXTETO.General.ETryOpenResult
            Dim eresult As IXTETO.General.ETryOpenResult

            eresult = IXTETO.general.ETryOpenResult.OK
            If Not fieldHost Is Nothing Then
                m_fieldHost = fieldHost
                gAssert(Not m_fieldHost Is Nothing, "")
                eresult = Event_HostFieldHasBeenSet_try(ua)
            Else
                eresult = IXTETO.General.ETryOpenResult.GeneralFailure
            End If
            Return eresult
        End Function

        Friend Overridable Function Event_HostFieldHasBeenSet_try(ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.General.ETryOpenResult
            Return IXTETO.General.ETryOpenResult.OK
        End Function




        ''' <summary>
        ''' Id of the property definition given to the constructor, or -1 when none was given; it
        ''' does not follow later host changes.
        ''' </summary>
        Public ReadOnly Property p_fidTarget() As Integer
            Get
                Return m_fidTarget
            End Get
        End Property
        Private m_fidTarget As Integer
        ''' <summary>
        ''' Nothing while no host field is set, as is p_eiidHost below.
        ''' </summary>
        Protected ReadOnly Property p_fdTarget() As IXTETO.calc.IPropDef
            Get
                If Not m_fieldHost Is Nothing Then
                    Return m_fieldHost.p_pdParent
                End If
            End Get
        End Property
        Protected ReadOnly Property p_eiidHost() As IXTETO.Element.CEIID
            Get
                If Not m_fieldHost Is Nothing Then
                    Return m_fieldHost.p_eiidParent
                End If
            End Get
        End Property
        Protected ReadOnly Property p_ifTarget() As IXTETO.Element.IField
            Get
                Return m_fieldHost
            End Get
        End Property
        Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)
            gAssert(p_ifTarget.p_bIsVallid, "")
        End Sub

        ''' <summary>
        ''' A control with no host counts as valid.
        ''' </summary>
        Friend Overrides Function p_bIsVallid() As Boolean
            Return m_fieldHost Is Nothing OrElse m_fieldHost.p_bIsVallid
        End Function

        Friend ReadOnly Property p_bIsTargetFieldValid() As Boolean
            Get
                Return m_fieldHost Is Nothing OrElse m_fieldHost.p_bIsVallid
            End Get
        End Property

        Friend Sub New(ByVal store As IXTETO.Store.CStore, ByVal pdTarget As IXTETO.calc.IPropDef, ByVal bs As BorderStyle)
            MyBase.New(store, bs)
            If Not pdTarget Is Nothing Then
                m_fidTarget = pdTarget.p_id
            Else
                m_fidTarget = -1
            End If
        End Sub



    End Class ' end of class CEditControl_BoundRef




    ''' <summary>
    ''' Base for inner controls; SetValue routes through the DoSetValue hook and records the value.
    ''' </summary>
    Friend MustInherit Class CMyControl
        Inherits CEditControl
        Implements IXTETO.UI_General.IMyControl
        ''' <summary>
        ''' Value saved by ProtectCurrentValue for ReinstateProtectedValue.
        ''' </summary>
        Protected m_ProtectedValue As Object

        ''' <summary>
        ''' Subclasses override this to display the value; the base does nothing.
        ''' </summary>
        Protected Overridable Sub DoSetValue(ByVal value As Object)
        End Sub

        Friend Overridable Function UpdateDesign_try(ByVal ua As IXTETO.calc.CUpdateArgs, ByRef Changed As IXTETO.UI_Page.EChanged) As IXTETO.general.ETryOpenResult Implements IXTETO.UI_General.IMyControl.UpdateDesign_try
            Return IXTETO.general.ETryOpenResult.OK
        End Function

        Public Overrides Sub ProtectCurrentValue()
            m_ProtectedValue = p_Value
        End Sub

        ''' <summary>
        ''' Does nothing if no value was protected; otherwise restores it through SetValue, which
        ''' also updates m_valueOld.
        ''' </summary>
        Public Overrides Sub ReinstateProtectedValue()
            If Not m_ProtectedValue Is Nothing Then
                g_Log.Log("General", IXTETO.general.ell.Verbose, "Reinstating - " & m_ProtectedValue.ToString)
                SetValue(m_ProtectedValue)
            End If
        End Sub
        Public Sub New(ByVal bs As BorderStyle)
            MyBase.New(bs)
        End Sub
        ''' <summary>
        ''' m_valueOld is set after DoSetValue, so it holds the last value set programmatically
        ''' rather than one typed by the user.
        ''' </summary>
        Public Overloads Sub SetValue(ByVal value As Object) Implements IXTETO.UI_General.IMyControl.SetValue
            DoSetValue(value)
            Me.m_valueOld = value
        End Sub

        ''' <summary>
        ''' Subclasses must override this; the base stops via gStop and returns Nothing.
        ''' </summary>
        Public Overridable ReadOnly Property p_Value() As Object Implements IXTETO.UI_General.IMyControl.p_Value
            Get
                gStop()
                Return Nothing
            End Get
        End Property

    End Class ' end of CMyControl
End Namespace
