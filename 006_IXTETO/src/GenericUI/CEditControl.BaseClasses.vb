' Defines the abstract base for edit controls that meet the IEditable contract, along with two
' variants that hold a store. The base keeps the edit context, format string, control flags,
' command repository, preferred height and an optional fixed height. OnKeyPress turns Tab, Enter
' and Esc into Event_Navigate through OnNavigate. IsInputKey keeps Tab inside the control so that
' it reaches OnKeyPress. OnEditFinished runs ValidateValue for validating edits and then raises
' EditFinished, with a guard against re-entry.
Option Strict On
Option Explicit On

Imports IXTETO.Element
Imports IXTETO.UI_Commands
Imports IXTETO.calc

Namespace GenericUI
    Friend MustInherit Class CEditControl
        Inherits UI_Page.CMargined
        Implements UI_General.IEditable

        ''' <summary>
        ''' Opaque context object, passed in and out unchanged through p_EditContext.
        ''' </summary>
        Protected m_context As Object
        Protected m_iFixedHeight As Integer
        ''' <summary>
        ''' Bit set changed only through SetFlags and read by m_bCommitOutChanges; the constructor
        ''' starts it at None.
        ''' </summary>
        Protected m_MyControlFlags As UI_General.EMyControlFlags
        ''' <summary>
        ''' Re-entry guard owned by OnEditFinished.
        ''' </summary>
        Protected m_bFinishing As Boolean
        Protected m_iPreferredHeight As Integer
        ''' <summary>
        ''' True between OnEnter and OnLeave, meaning the control has focus.
        ''' </summary>
        Protected m_bActive As Boolean
        Protected m_sTypedFormat As String = ""
        Protected m_CmdManagerRepository As CCmdManager_Repository
        Protected m_valueOld As Object

        Public Event Event_PreferredHeightChanged As IXTETO.general.EventType_NoArgs Implements UI_General.IEditable.Event_PreferredHeightChanged

        Public Event Event_EditValueChanged As IXTETO.general.EventType_NoArgs Implements UI_General.IEditable.Event_EditValueChanged


        Public Event EditFinished As UI_General.EventType_EditFinished Implements UI_General.IEditable.EditFinsihed


        Public Event EditStarted As IXTETO.general.EventType_NoArgs Implements UI_General.IEditable.EditStarted

        Public Event Event_QueryText As UI_General.EventType_QueryText Implements UI_General.IEditable.Event_QueryText

        Public Event Event_Navigate As UI_General.EventType_Navigate Implements UI_General.IEditable.Event_Navigate


        Public ReadOnly Property m_bCommitOutChanges() As Boolean
            Get
                ' True whenever the DoNotCommit bit is clear, so with the initial flags of None
                ' this returns True.
                Return (m_MyControlFlags And UI_General.EMyControlFlags.DoNotCommit) = 0
            End Get
        End Property


        Public Property p_EditContext() As Object Implements UI_General.IEditable.p_EditContext
            Get
                Return m_context
            End Get
            Set(ByVal Value As Object)
                m_context = Value
            End Set
        End Property

        ''' <summary>
        ''' A negative value means no fixed height, and the constructor starts it at -1. A value of
        ''' 0 or more is applied at once and is enforced again by OnResize.
        ''' </summary>
        Public Property p_iFixedHeight() As Integer
            Get
                Return m_iFixedHeight
            End Get
            Set(ByVal Value As Integer)
                m_iFixedHeight = Value
                If Value >= 0 Then
                    MyBase.Height = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' After the base resize logic runs, any height change is undone while a fixed height is
        ''' set. For example, with p_iFixedHeight = 30, resizing to 50 snaps back to 30, while
        ''' widths change freely.
        ''' </summary>
        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            If m_iFixedHeight >= 0 Then
                MyBase.Height = m_iFixedHeight
            End If
        End Sub

#Region "Format"

        Public Overridable Property p_sTypedFormat() As String Implements UI_General.IEditable.p_sTypedFormat
            Get
                Return m_sTypedFormat
            End Get
            Set(ByVal Value As String)
                m_sTypedFormat = Value
            End Set
        End Property

#End Region

#Region "CmdManagerReposotory"

        ''' <summary>
        ''' The repository is stored before the hook runs, so an override of
        ''' Event_CmdManamgerReposotoryChanged already sees the new value.
        ''' </summary>
        Public Sub SetCmdManamgerReposotory(ByVal cmr As CCmdManager_Repository) Implements UI_General.IEditable.SetCmdManamgerReposotory
            m_CmdManagerRepository = cmr
            Event_CmdManamgerReposotoryChanged()
        End Sub

        ''' <summary>
        ''' Empty hook that subclasses override to react to a new command repository.
        ''' </summary>
        Protected Overridable Sub Event_CmdManamgerReposotoryChanged()

        End Sub

#End Region

        ' enable anyone to know if this control was written to or not.
        Public Overridable ReadOnly Property p_bIsOkToUpdate() As Boolean Implements UI_General.IEditable.p_bIsOkToUpdate
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Passes straight through to the base property so that the control's border style is
        ''' exposed through IEditable.
        ''' </summary>
        Friend Overrides Property p_BorderStyle() As System.Windows.Forms.BorderStyle Implements UI_General.IEditable.p_BorderStyle
            Get
                Return MyBase.p_BorderStyle
            End Get
            Set(ByVal Value As System.Windows.Forms.BorderStyle)
                MyBase.p_BorderStyle = Value
            End Set
        End Property

        ''' <summary>
        ''' Handlers write their answer into the shared args object, and the method returns whatever
        ''' m_eor holds once all handlers have run. With no handler attached, it returns the default
        ''' of m_eor.
        ''' </summary>
        Protected Function On_CalcInvallidated_val() As general.EOpenResult
            Dim cea As New general.CEventArgs_val
            RaiseEvent Event_CalculationInvalidated(Me, cea)
            Return cea.m_eor
        End Function

        Protected Overridable Sub OnNavigate(ByVal e As UI_General.CEventArgs_Navigate)
            RaiseEvent Event_Navigate(Me, e)
        End Sub

        ''' <summary>
        ''' Tab gets here only because IsInputKey claims it, so the key press becomes navigation
        ''' instead of a focus change.
        ''' </summary>
        Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)


            'KeyPress is where all the real action is happing. I assume also KeyDown and KeyUp, however the problem
            ' there is I may intercept keys such as backspace (i.e when deleting) in the KeyDown event. I tried that
            ' in the first version that was and I get problem, particularly when this message box appeared, since it
            ' lost the focus of those keys.

            MyBase.OnKeyPress(e)

            ' The base handling runs first, then only these three characters raise navigation.
            ' Every other character passes through without an event.
            Select Case e.KeyChar
                Case ControlChars.Tab
                    OnNavigate(New UI_General.CEventArgs_Navigate(UI_General.ENavType.Tab, _
                        UI_General.ENavSource.EditControl))
                Case Chr(13) ' ENTER
                    OnNavigate(New UI_General.CEventArgs_Navigate(UI_General.ENavType.Ret, _
                        UI_General.ENavSource.EditControl))
                Case Chr(27) ' ESC
                    OnNavigate(
                        New UI_General.CEventArgs_Navigate(UI_General.ENavType.Esc, UI_General.ENavSource.EditControl))
            End Select

        End Sub


        Protected Sub OnQueryText(ByVal e As UI_General.CEventArgs_QueryText)
            RaiseEvent Event_QueryText(Me, e)

        End Sub


        Protected Overridable Sub OnEditValueChanged(ByVal e As System.EventArgs)
            RaiseEvent Event_EditValueChanged(Me, e)
        End Sub


        'Note: there are properties for Each flag in IEditable. You must use those for set/get
        Friend Overridable Overloads Sub SetFlags(ByVal MyControlFlags As UI_General.EMyControlFlags, _
            ByVal bState As Boolean) Implements UI_General.IEditable.SetFlags
            ' Setting ORs the given bits in. Clearing ANDs with the bits inverted against
            ' Integer.MaxValue. For example, flags 101b cleared by 001b gives a mask ending in
            ' 110b, which leaves 100b.
            If bState Then
                m_MyControlFlags = m_MyControlFlags Or MyControlFlags
            Else
                m_MyControlFlags = m_MyControlFlags And (MyControlFlags Xor CType(Integer.MaxValue, UI_General.EMyControlFlags))
            End If
        End Sub

        Protected Overridable Sub OnPreferredHeightChanged(ByVal e As System.EventArgs)
            RaiseEvent Event_PreferredHeightChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Empty by default. OnEditFinished calls it only for the Validating finality, before
        ''' EditFinished is raised, so an override can change the args that handlers will see.
        ''' </summary>
        Protected Overridable Sub ValidateValue(ByVal ef As UI_General.CEventArgs_EditFinished)

        End Sub

        ''' <summary>
        ''' The event fires only when the value actually changes, so setting 120 again on a fresh
        ''' control raises nothing. The call goes to OnPreferedHeightChanged, not
        ''' OnPreferredHeightChanged, so overriding the latter has no effect here.
        ''' </summary>
        Protected Sub SetPreferredHeight(ByVal iPreferredHeight As Integer)
            Dim iTemp As Integer = m_iPreferredHeight
            m_iPreferredHeight = iPreferredHeight
            If iTemp <> m_iPreferredHeight Then
                Me.OnPreferedHeightChanged(New System.EventArgs)

            End If
        End Sub

        Protected Overridable Sub OnPreferedHeightChanged(ByVal e As System.EventArgs)
            RaiseEvent Event_PreferredHeightChanged(Me, e)
        End Sub

        Overridable ReadOnly Property p_iPreferredHeight() As Integer Implements UI_General.IEditable.p_iPreferredHeight
            Get
                Return m_iPreferredHeight

            End Get

        End Property

        ''' <summary>
        ''' Always returns the control itself and cannot be overridden, unlike p_controlFocusTarget.
        ''' </summary>
        ReadOnly Property p_control() As System.Windows.Forms.Control Implements UI_General.IEditable.p_control
            Get
                Return Me
            End Get
        End Property

        Overridable ReadOnly Property p_bIsResizeAvailable() As Boolean Implements UI_General.IEditable.p_bIsResizeAvailable
            Get
                Return True
            End Get
        End Property


        Protected Overridable Sub OnEditStarted(ByVal e As System.EventArgs)
            RaiseEvent EditStarted(Me, e)
        End Sub

        ' This really comes here to conclude. After getting this event, the CommandPang has already taken
        '  all the subcribed commands, responded to RequestCurrentValid and switched the m_bins. If the 
        '  EditControl wants to do something besides passing on the value, e.g. convert text to name. 
        Protected Overridable Sub OnEditFinished(ByVal e As UI_General.CEventArgs_EditFinished)
            ' A nested call arriving while finishing is in progress, for example from
            ' ValidateValue or an EditFinished handler, is ignored. The flag is reset only after
            ' the event returns, so if a handler throws, later calls are ignored as well.
            If Not m_bFinishing Then
                m_bFinishing = True
                If e.m_Finality = UI_General.EFinality.Validating Then
                    ValidateValue(e)
                End If
                RaiseEvent EditFinished(Me, e)
                m_bFinishing = False
            End If
        End Sub

        ''' <summary>
        ''' Defaults are a preferred height of 120, no fixed height (-1), no flags, inactive, and
        ''' all margins set to 0.
        ''' </summary>
        Public Sub New(ByVal bs As BorderStyle)
            MyBase.New()
            m_iPreferredHeight = 120
            m_bActive = False
            m_MyControlFlags = UI_General.EMyControlFlags.None
            m_iFixedHeight = -1
            m_bFinishing = False

            SetAllMargins(0)
        End Sub
        Overridable ReadOnly Property p_FieldSize() As IXTETO.general.EFormatterSize Implements UI_General.IEditable.p_FieldSize
            Get
                ' The base reports a single-line field. Multi-line editors are expected to
                ' override this.
                Return IXTETO.general.EFormatterSize.SingleLine
            End Get
        End Property

        Protected Overrides Sub OnEnter(ByVal e As EventArgs)

            ' This is called when some one tabbed onthe grid
            m_bActive = True

            MyBase.OnEnter(e)
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As EventArgs)

            ' This is called when clicking on another cell

            m_bActive = False
            MyBase.OnLeave(e)

        End Sub

        Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean

            ' IS I don't do this, then in .net if you tab, it moves the focus to the next control.
            'But with CImageTextBox the next keydown should shoose the kind of tab, but it requires
            ' the focus to be where the caret was, thats why I don;t want to allow the tab to damage it

            If keyData = System.Windows.Forms.Keys.Tab Then
                Return True
            End If
            Return MyBase.IsInputKey(keyData)
        End Function

        Friend Event Event_CalculationInvalidated As UI_General.EventType_CalculationInvalidated Implements UI_General.IEditable.Event_CalculationInvalidated
        ''' <summary>
        ''' By default every update is accepted with OK. Subclasses override this to reject or defer
        ''' updates.
        ''' </summary>
        Public Overridable Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs) As general.ETryOpenResult Implements UI_General.IEditable.Update_try
            Return general.ETryOpenResult.OK
        End Function

        ''' <summary>
        ''' Empty by default, so validation tests on an update pass unless a subclass overrides
        ''' this.
        ''' </summary>
        Public Overridable Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs) Implements IXTETO.general.IUpdateBubbleConsumer.Test_Validate
        End Sub

        Public Overridable Sub ClearHost() Implements UI_General.IEditable.ClearHost
        End Sub

        ''' <summary>
        ''' This and ReinstateProtectedValue do nothing by default, so protecting a value has no
        ''' effect unless a subclass keeps one.
        ''' </summary>
        Public Overridable Sub ProtectCurrentValue() Implements UI_General.IEditable.ProtectCurrentValue
        End Sub

        Public Overridable Sub ReinstateProtectedValue() Implements UI_General.IEditable.ReinstateProtectedValue
        End Sub

        ''' <summary>
        ''' Defaults to the control itself. A composite subclass can override this to send focus to
        ''' an inner control.
        ''' </summary>
        Public Overridable ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control Implements UI_General.IEditable.p_controlFocusTarget
            Get
                Return Me
            End Get
        End Property

        Public Overridable ReadOnly Property p_sCheckStateText() As String Implements UI_General.IEditable.p_sCheckStateText
            Get
                ' Defaults to the control's Text.
                Return Text
            End Get
        End Property

        Public Overridable Property p_font() As System.Drawing.Font Implements UI_General.IEditable.p_font
            Get
                Return Font
            End Get
            Set(ByVal Value As System.Drawing.Font)
                Font = Value
            End Set
        End Property

    End Class

    Friend MustInherit Class CMyControl_store
        Inherits CMyControl

        ''' <summary>
        ''' Passes the border style up to the base class and keeps the store in m_store.
        ''' </summary>
        Sub New(ByVal store As IXTETO.Store.CStore, ByVal bs As BorderStyle)
            MyBase.New(bs)
            m_store = store
        End Sub
    End Class


    ''' <summary>
    ''' Edit control bound to a store, which p_db reads through.
    ''' </summary>
    Friend MustInherit Class CEditControl_store
        Inherits CEditControl

        ' This visual control is the control per one window. The store holds the data and scale

        Sub New(ByVal store As IXTETO.Store.CStore, ByVal bs As BorderStyle)
            MyBase.New(bs)
            m_store = store
        End Sub

        Public ReadOnly Property p_db() As IXTETO.Element.CDataBase
            Get
                ' Reads the database through m_store each time, so a control built with a Nothing
                ' store throws here.
                Return m_store.p_db
            End Get
        End Property

    End Class

End Namespace
