' A Windows Forms label that implements the editor-control interfaces (IMyControl, IEditable) and
' the test-script actor interface, so it can sit among editable fields. Most edit members return
' fixed answers or do nothing, and the value is simply the label text. Mouse down, mouse up and
' click are recorded with G_MacroManager under the window name given to SetWinName (Nothing until
' then), and DoAct replays them by the same names. Tab, Enter and Escape key presses are turned
' into Event_Navigate.
Imports TestScript
Imports IXTETO.Macro
Imports IXTETO.UI_General

Namespace general
Friend Class CLabel
    Inherits System.Windows.Forms.Label
    Implements IXTETO.UI_General.IMyControl, TestScript.IActor

#Region "Interface IEditable"

#Region "========  Interface Edit  ========"


#Region "Events..."

    Public Event EditFinsihed As IXTETO.UI_General.EventType_EditFinished Implements IXTETO.UI_General.IEditable.EditFinsihed
    Public Event EditStarted As EventType_NoArgs Implements IXTETO.UI_General.IEditable.EditStarted

    Public Event Event_PreferredHeightChanged As EventType_NoArgs Implements IXTETO.UI_General.IEditable.Event_PreferredHeightChanged

    Public Event Event_EditValueChanged As EventType_NoArgs Implements IXTETO.UI_General.IEditable.Event_EditValueChanged
    Public Event Event_QueryText As IXTETO.UI_General.EventType_QueryText Implements IXTETO.UI_General.IEditable.Event_QueryText

    Private m_OriginalText As String = ""
    ''' <summary>
    ''' Bit set of EMyControlFlags, maintained by SetFlags; it starts with no flags set.
    ''' </summary>
    Protected m_MyControlFlags As Int32 = 0
    Public Event Event_Navigate As IXTETO.UI_General.EventType_Navigate Implements IXTETO.UI_General.IEditable.Event_Navigate
    ''' <summary>
    ''' Name under which this label is registered with G_MacroManager and tagged on recorded acts;
    ''' it stays Nothing until SetWinName.
    ''' </summary>
    Private m_sWinName As String = Nothing
    Protected m_CmdManagerRepository As IXTETO.UI_Commands.CCmdManager_Repository
    Public Sub ClearHost() Implements IXTETO.UI_General.IEditable.ClearHost
    End Sub
    ''' <summary>
    ''' Opaque object that is stored and returned by p_EditContext; this class never inspects it.
    ''' </summary>
    Private m_context As Object
#End Region

    Public Property p_EditContext() As Object Implements IXTETO.UI_General.IMyControl.p_EditContext
        Get
            Return m_context
        End Get
        Set(ByVal Value As Object)
            m_context = Value
        End Set
    End Property


    ''' <summary>
    ''' Always reports OK and leaves Changed untouched.
    ''' </summary>
    Public Function UpdateDesign_try(ByVal ua As IXTETO.calc.CUpdateArgs, ByRef Changed As IXTETO.UI_Page.EChanged) As ETryOpenResult Implements IXTETO.UI_General.IMyControl.UpdateDesign_try
        Return ETryOpenResult.OK
    End Function

#Region "Interface IEditable"

#Region "General incoming"

    ''' <summary>
    ''' A label carries no format: the getter always returns an empty string and the setter discards
    ''' the value.
    ''' </summary>
    Public Property p_sTypedFormat() As String Implements IXTETO.UI_General.IEditable.p_sTypedFormat
        Get
            Return ""
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' The field is set before the hook runs, so an override of Event_CmdManamgerReposotoryChanged
    ''' already sees the new repository.
    ''' </summary>
    Public Sub SetCmdManamgerReposotory(ByVal cmr As IXTETO.UI_Commands.CCmdManager_Repository) Implements IXTETO.UI_General.IEditable.SetCmdManamgerReposotory
        m_CmdManagerRepository = cmr
        Event_CmdManamgerReposotoryChanged()
    End Sub

    ''' <summary>
    ''' Hook for subclasses, called by SetCmdManamgerReposotory after m_CmdManagerRepository has
    ''' been replaced; it is empty here.
    ''' </summary>
    Public Overridable Sub Event_CmdManamgerReposotoryChanged()

    End Sub

#End Region

    ''' <summary>
    ''' A label never blocks an update.
    ''' </summary>
    Public ReadOnly Property p_bIsOkToUpdate() As Boolean Implements IXTETO.UI_General.IEditable.p_bIsOkToUpdate
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The check-state text is just the visible label text.
    ''' </summary>
    Public ReadOnly Property p_sCheckStateText() As String Implements IXTETO.UI_General.IEditable.p_sCheckStateText
        Get
            Return Me.Text
        End Get
    End Property

    ''' <summary>
    ''' Does no drawing; the only step is a call to gStop.
    ''' </summary>
    Public Sub Rennder(ByVal g As Graphics, ByVal offset As EOffset) Implements IXTETO.UI_General.IMyControl.Rennder
        gStop()
    End Sub

#Region "Event Handlers"

#Region "Overridden Event Handlers"

#Region "Mouse Events"

    ''' <summary>
    ''' The act is recorded under p_sWinName before the base handler raises MouseDown; DoAct replays
    ''' it through this same method.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        G_MacroManager.AddActorAct(p_sWinName, "MouseDown", New IXTETO.UI_General.CActArg_Mouse(e))
        MyBase.OnMouseDown(e)
    End Sub

    ''' <summary>
    ''' Click is recorded without an argument, which is why DoAct replays it with a fresh EventArgs.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        G_MacroManager.AddActorAct(p_sWinName, "Click", Nothing)
        MyBase.OnClick(e)
    End Sub
    ''' <summary>
    ''' The mouse event args are wrapped in CActArg_Mouse, which DoAct later reads back as m_e.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        G_MacroManager.AddActorAct(p_sWinName, "MouseUp", New IXTETO.UI_General.CActArg_Mouse(e))
        MyBase.OnMouseUp(e)
    End Sub


#End Region



#End Region


#End Region

#End Region

    Friend ReadOnly Property p_sWinName() As String
        Get
            Return m_sWinName
        End Get
    End Property


    ''' <summary>
    ''' Replays an act by the names the mouse overrides record: "MouseUp", "MouseDown" and "Click".
    ''' For the mouse acts, arg must be a CActArg_Mouse whose stored event args are passed back to
    ''' the handler. Returns an empty string on success, or otherwise a message naming the act and
    ''' this window; bufferAck is never written.
    ''' </summary>
    Public Overridable Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String Implements TestScript.IActor.DoAct
        Dim sErr As String = ""

        Select Case idAct
            'Mouse Events

            Case "MouseUp"
                ' Implicit narrowing cast; an argument of any other type throws
                ' InvalidCastException.
                Dim f As IXTETO.UI_General.CActArg_Mouse = arg
                OnMouseUp(f.m_e)
            Case "MouseDown"
                Dim f As IXTETO.UI_General.CActArg_Mouse = arg
                OnMouseDown(f.m_e)
            Case "Click"
                OnClick(New System.EventArgs())
            Case Else
                ' Unknown names are reported through the return value rather than thrown.
                sErr = "Command '" & idAct.ToString & "' Not Recoginzed by '" & Me.m_sWinName & "'"
        End Select
        Return sErr
    End Function

    ''' <summary>
    ''' Asserts that the name is not empty, remembers it for tagging recorded acts, and registers
    ''' this control with G_MacroManager under that name.
    ''' </summary>
    Public Overridable Sub SetWinName(ByVal sWinName As String) Implements IXTETO.UI_General.IEditable.SetWinName
        gAssert(sWinName <> "", "")
        m_sWinName = sWinName
        G_MacroManager.RegisterWindow(Me, sWinName)
    End Sub


    ''' <summary>
    ''' Unregisters the current name but keeps it in m_sWinName, so acts recorded afterwards still
    ''' carry the old name.
    ''' </summary>
    Public Overridable Sub ClearWinName() Implements IXTETO.UI_General.IEditable.ClearWinName
        G_MacroManager.UnRegisterWindow(m_sWinName)
    End Sub

    Public Sub ProtectCurrentValue() Implements IXTETO.UI_General.IEditable.ProtectCurrentValue
    End Sub

    Public Sub ReinstateProtectedValue() Implements IXTETO.UI_General.IEditable.ReinstateProtectedValue
    End Sub

    ''' <summary>
    ''' Wraps the navigation kind in CEventArgs_Navigate and raises Event_Navigate with this label
    ''' as the sender.
    ''' </summary>
    Protected Overridable Overloads Sub OnNavigate(ByVal NavType As IXTETO.UI_General.ENavType)
        RaiseEvent Event_Navigate(Me, New IXTETO.UI_General.CEventArgs_Navigate(NavType))
    End Sub

    'Control Events
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' The base handler runs first, so KeyPress subscribers see the key before navigation is
        ' raised; keys other than these three raise nothing.
        MyBase.OnKeyPress(e)

        'Handles Navigation
        Select Case e.KeyChar
            Case ChrW(Keys.Tab)
                OnNavigate(ENavType.Tab)
            Case ChrW(Keys.Enter)
                OnNavigate(ENavType.Ret)
            Case ChrW(Keys.Escape)
                OnNavigate(ENavType.Esc)
        End Select
    End Sub

    Public Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs) Implements IXTETO.UI_General.IEditable.Test_Validate
    End Sub
    ''' <summary>
    ''' Sets or clears the given bits in m_MyControlFlags. Clearing ANDs the flags with the given
    ''' bits XOR 0x7FFFFFFF: for example, flags 6 (binary 110) with bit 2 cleared use mask
    ''' 0x7FFFFFFD and give 4.
    ''' </summary>
    Friend Overridable Shadows Sub SetFlags(ByVal MyControlFlags As IXTETO.UI_General.EMyControlFlags, ByVal bState As Boolean)
        If bState Then
            m_MyControlFlags = m_MyControlFlags Or MyControlFlags
        Else
            m_MyControlFlags = m_MyControlFlags And (CType(MyControlFlags, Int32) Xor &H7FFFFFFF)
        End If
    End Sub
    ''' <summary>
    ''' Explicit interface entry point that forwards to the overridable SetFlags, so a subclass
    ''' override also applies when the call comes through IEditable.
    ''' </summary>
    Private Sub IEditable_SetFlags(ByVal MyControlFlags As IXTETO.UI_General.EMyControlFlags, ByVal bState As Boolean) Implements IXTETO.UI_General.IEditable.SetFlags
        Me.SetFlags(MyControlFlags, bState)
    End Sub


    Public Overloads Property p_BorderStyle() As BorderStyle Implements IXTETO.UI_General.IMyControl.p_BorderStyle
        Get
            Return Me.BorderStyle
        End Get
        Set(ByVal value As BorderStyle)
            Me.BorderStyle = value
        End Set
    End Property

    ''' <summary>
    ''' Raises EditFinsihed with this label as the sender.
    ''' </summary>
    Protected Overloads Sub OnEditFinished(ByVal e As IXTETO.UI_General.CEventArgs_EditFinished)
        RaiseEvent EditFinsihed(Me, e)
    End Sub
    Public ReadOnly Property p_control() As Control Implements IXTETO.UI_General.IEditable.p_control
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' value must not be Nothing, because its runtime type is read first. A value whose type name
    ''' equals modGeneral.k_sType_Boolean is shown as TRUE or FALSE; anything else goes through the
    ''' implicit conversion to String. The resulting text is then copied into m_OriginalText.
    ''' </summary>
    Public Sub SetValue(ByVal value As Object) Implements IXTETO.UI_General.IMyControl.SetValue
        If value.GetType().Name = modGeneral.k_sType_Boolean Then
            If CType(value, Boolean) Then
                Me.Text = "TRUE"
            Else
                Me.Text = "FALSE"
            End If
        Else
            Me.Text = value
        End If
        Me.m_OriginalText = Me.Text
    End Sub
    ''' <summary>
    ''' Always returns the displayed String, so a Boolean passed to SetValue comes back as "TRUE" or
    ''' "FALSE".
    ''' </summary>
    Public ReadOnly Property p_Value() As Object Implements IXTETO.UI_General.IMyControl.p_Value
        Get
            Return Me.Text
        End Get
    End Property
    Public ReadOnly Property p_bIsResizeAvailable() As Boolean Implements IXTETO.UI_General.IEditable.p_bIsResizeAvailable
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' The preferred height is simply the current height, so it changes only when the label itself
    ''' is resized.
    ''' </summary>
    Public ReadOnly Property p_iPreferredHeight() As Integer Implements IXTETO.UI_General.IEditable.p_iPreferredHeight
        Get
            Return Me.Height
        End Get
    End Property
    Public Overridable Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs) As ETryOpenResult Implements IXTETO.UI_General.IEditable.Update_try
        Return ETryOpenResult.OK
    End Function
    ''' <summary>
    ''' Always single-line, whatever the length of the text.
    ''' </summary>
    Public ReadOnly Property p_FieldSize() As EFormatterSize Implements IXTETO.UI_General.IEditable.p_FieldSize
        Get
            Return EFormatterSize.SingleLine
        End Get
    End Property
    ''' <summary>
    ''' Focus goes to the label itself, since it has no inner control.
    ''' </summary>
    Public ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control Implements IXTETO.UI_General.IEditable.p_controlFocusTarget
        Get
            Return Me
        End Get
    End Property
    Friend Event Event_CalculationInvalidated As IXTETO.UI_General.EventType_CalculationInvalidated Implements IXTETO.UI_General.IEditable.Event_CalculationInvalidated

#End Region

    Public Shadows Property p_font() As Font Implements IXTETO.UI_General.IMyControl.p_font
        Get
            Return Me.Font
        End Get
        Set(ByVal Value As Font)
            Me.Font = Value
        End Set
    End Property
#End Region
End Class


End Namespace
