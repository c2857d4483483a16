Option Strict Off
Option Explicit On
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Clause
Imports IXTETO.UI_Table
Imports IXTETO.Reports
Imports IXTETO.Store
Imports IXTETO.Element
Namespace GenericUI

    ''' <summary>
    ''' Carries one global recalculation management request and the policy for resuming at zero.
    ''' m_bDiconnected starts False and m_tor starts at OK, so args that no handler changes report a
    ''' connected, successful outcome.
    ''' </summary>
    Friend Class CEventArgs_GlobalRecalculationManagement

        Friend m_ManagementRequest As EGlobalRecalculationManagementRequest
        Friend m_isgrl As Integer
        Friend m_GlobalRecalculationResumeAtZeroPolicy As EGlobalRecalculationResumeAtZeroPolicy
        Friend m_bDiconnected As Boolean = False
        Friend m_tor As general.ETryOpenResult = general.ETryOpenResult.OK


    End Class


    ''' <summary>
    ''' Event args for a recalculation attempt. m_TryOpenResult starts at OK, so the attempt counts
    ''' as successful unless a handler overwrites it. The update args and the user-policy treatment
    ''' are fixed by the constructor.
    ''' </summary>
    Friend Class CEventArgs_EnsureRecalculationTry
        Inherits System.EventArgs

        Friend m_TryOpenResult As general.ETryOpenResult = general.ETryOpenResult.OK
        Friend m_UserPolicyTreatment As EUserPolicyTreatment
        Friend m_ua As CUpdateArgs

        '''''''''''''''''''''''''''''''''''''''''''
        Public Sub New(ByVal ua As CUpdateArgs, ByVal UserPolicyTreatment As EUserPolicyTreatment)
            ' The base EventArgs constructor runs before the two fields are stored.
            MyBase.New()
            m_UserPolicyTreatment = UserPolicyTreatment
            m_ua = ua

        End Sub

    End Class
    ''' <summary>
    ''' Dialog container that holds a single "condition" sheet, built as a CViewItem_CondY for the
    ''' given element type and view id. GetCondition returns the container's new object as that
    ''' type.
    ''' </summary>
    Friend Class WGenericDlg_EPContainer_Neww_ConditionRow
        Inherits UI_Page.WGenericDlg_EPContainer_Neww

        '''''''''''''''''''''''''
        Public Sub New(ByVal store As CStore, ByVal etRefType As CElementType, ByVal idView As Integer, ByVal sWinName As String)
            MyBase.New(store, sWinName)

            ' The sheet is added at index 0 with empty strings and no further object, against the
            ' container's m_store.
            AddSheet("condition", New CViewItem_CondY(m_store, etRefType, "", "", Nothing, idView), 0)
            SetStartPage_Ignores()

        End Sub

        ''' <summary>
        ''' CType throws InvalidCastException if GetNewObject yields an object of another type, and
        ''' returns Nothing if it yields Nothing.
        ''' </summary>
        Friend Function GetCondition() As CViewItem_CondY
            Return CType(GetNewObject(), CViewItem_CondY)

        End Function

    End Class

    ''' <summary>
    ''' Column counterpart of the row container. Its constructor adds no sheet, and GetCondition
    ''' casts the container's new object to CViewItem_Column_CondX.
    ''' </summary>
    Friend Class WGenericDlg_EPContainer_Neww_ConditionCol
        Inherits UI_Page.WGenericDlg_EPContainer_Neww

        '''''''''''''''''''''''''
        Public Sub New(ByVal store As CStore, ByVal etRefType As CElementType, ByVal idView As Integer, ByVal sWinName As String)
            MyBase.New(store, sWinName)

            SetStartPage_Ignores()

        End Sub

        ''' <summary>
        ''' Like the row variant, this throws if the new object is not a CViewItem_Column_CondX.
        ''' </summary>
        Friend Function GetCondition() As CViewItem_Column_CondX
            Return CType(GetNewObject(), CViewItem_Column_CondX)

        End Function

    End Class

    ''' <summary>
    ''' Menu item that, when clicked, opens a write session on the host element's m_dbs and ends it
    ''' at once.
    ''' </summary>
    Friend Class CMenuItem_CheckOut
        Inherits System.Windows.Forms.MenuItem

        ''' <summary>
        ''' Must be set before the item is clicked, or OnClick fails with a NullReferenceException.
        ''' </summary>
        Friend m_eHost As CElement

        Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
            ' The base call comes first, so any Click handlers run before the session is opened.
            MyBase.OnClick(e)

            Dim iSession As Integer = m_eHost.m_dbs.StartWriteSession(True)
            ' Only a positive id counts as an opened session. For zero or a negative id, no
            ' EndWriteSession call is made.
            If iSession > 0 Then
                m_eHost.m_dbs.EndWriteSession(-1)
            End If
        End Sub

    End Class

    '============================================================================================================================================
    '============================================================================================================================================
    '============================================================================================================================================
    '============================================================================================================================================

    Partial Friend Class CEventArgs_BoundFieldProp

        ''' <summary>
        ''' Keeps the bound-field property panel handed over by whoever raises the event, so
        ''' handlers can read it from the args.
        ''' </summary>
        Public Sub New(ByVal Props_BoundField As ViewManagement.WProps_BoundField)
            MyBase.New()

            m_Props_BoundField = Props_BoundField
        End Sub
    End Class

    '============================================================================================================================================
    '============================================================================================================================================
    '============================================================================================================================================
    '============================================================================================================================================


    Friend Class CFilterTermSupplier_Direct
        Inherits Datagrid.CFilterTermSupplier

        ''' <summary>
        ''' Wraps an already built filter term under a display name, with no further construction of
        ''' the term.
        ''' </summary>
        Public Sub New(ByVal sName As String, ByVal termFilter As calc.CTerm)
            SetTermAndName(termFilter, sName)
        End Sub

        ''' <summary>
        ''' Returns the term name, so lists and combo boxes holding this supplier show that name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return p_sTermName

        End Function
    End Class

    '=================================================================================================
    '=================================================================================================
    '=================================================================================================

    Friend Class CFormatter_Hint
        Inherits general.CFormatter

        Private m_store As CStore 'reference to be use for future selected clause processing

        Public Sub New(ByVal store As CStore)
            m_store = store

        End Sub

        ''' <summary>
        ''' Builds the edit control for hints: a borderless, multiline text box with a vertical
        ''' scroll bar, 50 high. It is read-only only when AccessMode is AccessReadOnly; every other
        ''' mode leaves it editable.
        ''' </summary>
        Friend Overrides Function GetEmptyEditControl(ByVal AccessMode As EAccessMode) As IMyControl
            Dim ctb As New CTextBox(BorderStyle.None)
            ctb.CausesValidation = True
            ' A new font is made from the control's own font with Regular style, so any bold or
            ' italic it started with is dropped.
            ctb.Font = New Font(ctb.Font, FontStyle.Regular)
            ctb.Height = 50
            ctb.p_ReadOnly = (AccessMode = general.EAccessMode.AccessReadOnly)
            ctb.Multiline = True
            ctb.p_ScrollBars = ScrollBars.Vertical

            ' Color.Empty leaves the back colour unset instead of fixing a specific colour.
            ctb.BackColor = System.Drawing.Color.Empty

            Return ctb
        End Function

    End Class

End Namespace

Namespace UI_Format

    ''' <summary>
    ''' Pairs a display name with a format string. ToString gives the name, so a list shows the name
    ''' while p_sFormat supplies the format of the chosen item.
    ''' </summary>
    Friend Class CPreset


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private m_sFormat As String
        Private m_sName As String


        Public Sub New(ByVal sName As String, ByVal sFormat As String)
            MyBase.New()

            m_sFormat = sFormat
            m_sName = sName
        End Sub

        Public ReadOnly Property p_sFormat() As String
            Get
                Return m_sFormat
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return m_sName
        End Function


    End Class

End Namespace

Namespace UI_General

    ''' <summary>
    ''' Control whose p_Visible remembers the last requested visibility in m_bVisible as well as
    ''' setting Visible. In WinForms, the Visible getter reports False while any parent is hidden,
    ''' so p_Visible is the way to read back what was asked for.
    ''' </summary>
    Friend Class CHidableControl
        Inherits Windows.Forms.Control


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Hiding prperties

        Friend Property p_Visible() As Boolean
            Get
                Return m_bVisible
            End Get

            Set(ByVal bVisible As Boolean)
                ' The field is stored before Visible is set, so the remembered state is kept even
                ' while the control cannot actually show.
                m_bVisible = bVisible
                Visible = bVisible

            End Set
        End Property

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private m_bVisible As Boolean = True

    End Class

    ''' <summary>
    ''' Horizontal scroll bar that takes part in macro recording and playback. Once it has a window
    ''' name, each value change is recorded as a "Scroll" act, and DoAct replays such an act by
    ''' setting Value. p_Visible follows the same remembered-visibility pattern as CHidableControl.
    ''' </summary>
    Friend Class CHScrollBar
        Inherits System.Windows.Forms.HScrollBar
        Implements IWinName
        Implements TestScript.IActor

        '===================================================================================================================================
        '===================================================================================================================================
        '===================================================================================================================================
        '===================================================================================================================================
        Dim m_sWinName As String = Nothing
        Dim m_bVisible As Boolean = True

        Friend Property p_Visible() As Boolean
            Get
                Return m_bVisible
            End Get
            Set(ByVal bVisible As Boolean)
                m_bVisible = bVisible

                Visible = bVisible

            End Set

        End Property


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'IWinName

        Public Sub ClearWinName() Implements IWinName.ClearWinName

            Macro.Macro.g_MacroManager.UnRegisterWindow(Me.m_sWinName)

        End Sub

        Public Sub SetWinName(ByVal sWinName As String) Implements IWinName.SetWinName

            ' The name is stored before registering, and OnValueChanged records under it from then
            ' on.
            Me.m_sWinName = sWinName
            Macro.Macro.g_MacroManager.RegisterWindow(Me, sWinName)

        End Sub

        Protected Overrides Sub OnValueChanged(ByVal e As System.EventArgs)
            MyBase.OnValueChanged(e)

            ' Until SetWinName has been called, value changes are not recorded.
            If Me.m_sWinName Is Nothing Then
                Exit Sub
            End If

            ' Records the new position as an integer argument. For example, dragging the bar to 37
            ' records "Scroll" with 37.
            Macro.Macro.g_MacroManager.AddActorAct(Me.m_sWinName, "Scroll", New Macro.CActArg_Int(Me.Value))
        End Sub

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'IActor

        Public Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String Implements TestScript.IActor.DoAct

            Dim sError As String = ""
            ' "Scroll" is the only act understood. The empty string means success, and any other
            ' id returns the error text.
            Select Case idAct

                Case "Scroll"
                    ' CType throws if a "Scroll" act arrives with an argument that is not a
                    ' CActArg_Int.
                    Dim im As Macro.CActArg_Int = CType(arg, Macro.CActArg_Int)
                    ' Setting Value throws ArgumentOutOfRangeException outside Minimum..Maximum.
                    ' When the value differs from the current one, it raises OnValueChanged, so
                    ' the replayed scroll is recorded again while a window name is set.
                    Me.Value = im.m_i

                Case Else
                    sError = "Cmd not recognized "
            End Select

            Return sError

        End Function

    End Class


    ''' <summary>
    ''' Find dialog wrapping a WFind panel. Its properties read the search term, search type, result
    ''' type, text and comparison rules straight from the panel, so they reflect the panel's state
    ''' at the moment they are read. Window names are passed down to the panel with a ".Find"
    ''' suffix.
    ''' </summary>
    Friend Class WGenericDlg_Find
        Inherits WGenericDlg


        Private WithEvents c_Find As WFind

        Public ReadOnly Property p_termSearch() As calc.CTerm
            Get
                Return c_Find.p_termSearch
            End Get
        End Property


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Friend ReadOnly Property p_SearchTtpe() As ESearchTtpe
            Get
                Return c_Find.p_SearchTtpe
            End Get

        End Property

        Friend ReadOnly Property p_ResultsType() As EResultsType
            Get
                Return c_Find.p_ResultsType
            End Get
        End Property

        Friend Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            ' For example, "FindDlg" gives the panel the name "FindDlg.Find".
            c_Find.SetWinName(sWinName + ".Find")

        End Sub

        Friend Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_Find.ClearWinName()

        End Sub



        Public Sub New(ByVal store As CStore, ByVal zColumnNames As Collection, ByVal env As calc.IEnv, ByVal odContext As calc.IObjDef)
            MyBase.New(store, "Find text", "")

            ' c_Find must exist before SetWinName runs, because the override forwards the name to
            ' it. Calling SetWinName earlier would throw a NullReferenceException.
            c_Find = New WFind(store, env, odContext)

            SetWinName("FindDlg")
            SetHintVisibility(False)
            SetButtons(UI_Page.EButtons.OK, UI_Page.EButtons.Cancel, UI_Page.EButtons.Hide)
            c_Find.SetColumnNames(zColumnNames)
            SetButtonEnableState(True, True, False, False)

            SetPanel(c_Find, EAutoPosition.Fill)

            ' The dialog size is set to 400 and 480 with a fixed sizing policy.
            SetDlgSizeAndPosition(400, 480, ESizingPolicy.FixedSize, 0, -1)

        End Sub

        Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
            MyBase.OnActivated(e)

            ' Focus is moved into the panel on every activation, not only the first.
            c_Find.FocusAppropriatly()
        End Sub

        Protected Overrides Function Event_OK() As EEventBtnResult

            ' The panel's settings are written to the registry when OK is pressed, before the base
            ' OK handling decides the result.
            c_Find.PutSettingsToRegistry()

            Return MyBase.Event_OK()

        End Function

        Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
            MyBase.OnClosed(e)
            ' Unregisters both the dialog name and the panel name once the dialog closes, pairing
            ' with the SetWinName call in the constructor.
            Me.ClearWinName()

        End Sub
        Friend ReadOnly Property p_sFindText() As String
            Get
                Return Me.c_Find.p_sFindText
            End Get
        End Property

        Friend ReadOnly Property p_ComparisonRules() As general.EComparisonRules
            Get
                Return Me.c_Find.p_ComparisonRules
            End Get
        End Property

    End Class
End Namespace
