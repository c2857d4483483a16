' Edits a calculation term through a single-line text box with an expression button beside it,
' parsing typed text into a CTerm against the object context and keeping the current term in
' m_term. Typed edits arrive through the text box's EditFinished event: a Validating edit is
' parsed and offered to listeners as a proposed value, and a Final edit is parsed, stored through
' SetValue and followed by a calculation-invalidated event. The button opens a modal dialog whose
' resulting term goes through the same sequence of a Validating event, then either Final or Abort.
' SetValue writes the term's syntax into the text box and records it in m_sOldEditText, so a text
' box edit that leaves the text unchanged is ignored. Reformat lays the text box out on the left
' and the button on the right edge, both centred vertically.
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.calc
Imports IXTETO.Parser
Imports IXTETO.calc.modUICalc
Imports IXTETO.UI_Commands
Imports IXTETO.calc.CUpdateArgs
Imports IXTETO.UI_General.EFinality
Imports IXTETO.UI_General.modControl
Imports IXTETO.UI_General.modUI_General
Imports IXTETO.general.modGeneral
Imports IXTETO.general.EOpenResult
Imports IXTETO.UI_Page

Namespace UI_calc
	Class CTermEdit
		Inherits CMargined
		Implements IMyControl

		'Interface ** IEditable

		Friend Event Event_Navigate As EventType_Navigate
		Public Event Event_PreferredHeightChanged As EventType_NoArgs Implements IMyControl.Event_PreferredHeightChanged
		Public Event EditFinsihed As EventType_EditFinished Implements IEditable.EditFinsihed
		Public Event EditStarted As EventType_NoArgs Implements IMyControl.EditStarted
		Friend Event Event_CalculationInvalidated As EventType_CalculationInvalidated Implements IEditable.Event_CalculationInvalidated
		Public Event Event_EditValueChanged As EventType_NoArgs Implements IEditable.Event_EditValueChanged
		''' <summary>
		''' Raised together with Event_Navigate in OnNavigate, so subscribers through the IEditable
		''' interface and direct Friend subscribers both receive every navigation.
		''' </summary>
		Private Event Event_Navigate1 As EventType_Navigate Implements IEditable.Event_Navigate
		Public Event Event_QueryText As EventType_QueryText Implements IEditable.Event_QueryText

#Region " TermEdit**"

		Friend Event Event_TermTextChanged As EventType_NoArgs

		Private WithEvents m_btnExp As New CBtn_Expression
		Private WithEvents m_tbEdit As New CTextBox(BorderStyle.None)
		''' <summary>
		''' Set only while the expression dialog is open; the text box EditFinished handler does
		''' nothing while it is not Nothing.
		''' </summary>
		Private m_EditExpression As ITermEdit
		Private m_context As Object

		Public Property p_EditContext() As Object Implements IEditable.p_EditContext
			Get
				Return m_context
			End Get
			Set(ByVal value As Object)
				m_context = value
			End Set
		End Property

		Public ReadOnly Property p_sText() As String
			Get
				Return m_tbEdit.Text
			End Get
		End Property
		' declarations
		Public Sub ClearHost() Implements IEditable.ClearHost
			' N/I
		End Sub
		''' <summary>
		''' The text box and button are added as child controls, and margins are set to zero, so
		''' Reformat measures their positions from the control's own edges.
		''' </summary>
		Sub New(ByVal store As IXTETO.Store.CStore, ByVal Env As IEnv, odContext as IObjDef, ByVal bs As BorderStyle)
			m_store = store
			m_env = Env
			m_odContext = odContext
			p_bPaintBackground = True
			m_btnExp.p_bTalesFocus = True
			Me.Controls.Add(m_btnExp )
			m_tbEdit.p_BorderStyle = BorderStyle.None
			Me.Controls.Add(m_tbEdit)
			Me.BackColor = Color.White	
			Me.SetAllMargins(0)
		End Sub

		Public Overridable Sub OnTermTextChanged()
			RaiseEvent Event_TermTextChanged(Me, New System.EventArgs())
		End Sub

		Friend Sub ClearText()
			m_tbEdit.Text = ""
		End Sub

		Public Property p_bListWizard() As Boolean 
			Get
				Return m_bListWizard
			End Get
			Set(ByVal value As Boolean)
				m_bListWizard = value
			End Set
		End Property
		''' <summary>
		''' Inverts the text box's read-only flag, so setting False makes the text read-only while
		''' the button stays usable.
		''' </summary>
		Friend Property p_bTextEditable() As Boolean
			Get
				Return Not m_tbEdit.p_ReadOnly
			End Get
			Set(ByVal Value As Boolean)
				m_tbEdit.p_ReadOnly = Not Value
			End Set
		End Property

		Friend Sub SetEnv(ByVal env As IEnv)
			If Not m_env Is env Then
				m_env = env
			End If
		End Sub
		Public Function UpdateDesign_try( _
			ByVal ua As calc.CUpdateArgs, ByRef Changed As EChanged) As ETryOpenResult _
			Implements IMyControl.UpdateDesign_try

			Return ETryOpenResult.OK					' N/I
		End Function
		'End Interface
		Public Overrides Property BackColor() As System.Drawing.Color
			Get
				Return MyBase.BackColor
			End Get
			Set(ByVal Value As System.Drawing.Color)
				MyBase.BackColor = Value
			End Set
		End Property

		Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
			MyBase.OnParentChanged(e)

			' Copies the new parent's Enabled state, which in turn runs OnEnabledChanged and sets
			' the text box colours.
			If Not Me.Parent Is Nothing Then
				' used to set enabled
				Me.Enabled = Me.Parent.Enabled
			End If
		End Sub

		Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
			MyBase.OnEnabledChanged(e)

			' Disabled uses the global disabled colours; re-enabling copies this control's own
			' colours back onto the text box.
			If Not Enabled Then
				m_tbEdit.ForeColor = g_colorDissabledForeground
				m_tbEdit.BackColor = g_colorDissabledBackground
			Else
				m_tbEdit.ForeColor=ForeColor
				m_tbEdit.BackColor=BackColor
			End If
		End Sub

		Public Property p_dtRequired() As CDataType
			Get
				Return m_dtRequired
			End Get
			Set(ByVal Value As CDataType)
				m_dtRequired = Value
				' The term is cleared only when the current one no longer fits; for example, if
				' the term returns a number and the new required type still accepts numbers, the
				' term and text stay as they are.
				If Me.p_IsTermValid = False Then
					'SetTerm only if current term is invalid
					SetTermAndFormatWithoutRecalc(Nothing, "")   '>> CodeRef 54353749
				End If
			End Set
		End Property
		'End Interface
		'@CodeRef 54353749
#Region " TermEdit**"
		''' <summary>
		''' True only when term, required type and context are all set, the term's return type in
		''' the context resolves with no error, and that type can be cast to the required type; any
		''' missing piece gives False.
		''' </summary>
		Public ReadOnly Property p_IsTermValid() As Boolean
			Get
				Dim bIsValid As Boolean
				Dim dt As CDataType
				Dim sError As String

				If Not m_term Is Nothing And Not m_dtRequired Is Nothing And Not m_odContext Is Nothing Then
					' Check Term syntax
					sError = ""
					dt = m_term.GetReturnType(New CDataType(EDataType.Obj, m_odContext.p_id), sError)
					If Not dt Is Nothing And sError = "" Then
						' Check Term is of a valid type
						bIsValid = dt.CanBeCastToAnyOf(m_dtRequired)
					End If
				End If
				Return bIsValid
			End Get
		End Property
#End Region
		Protected overrides  Sub OnBackColorChanged(ByVal e As EventArgs)
			Mybase.OnBackColorChanged(e)
			m_tbEdit.BackColor=BackColor
			' The button gets Color.Empty rather than the new colour, so it does not keep a fixed
			' copy of this control's background.
			m_btnExp.BackColor = Color.Empty
		End Sub

		Public Property p_sTypedFormat() As String Implements IMyControl.p_sTypedFormat
			Get
				Return ""	' N/I
			End Get
			Set(ByVal Value As String)
				' N/I
			End Set
		End Property

		Public Sub SetCmdManamgerReposotory(ByVal cmr As CCmdManager_Repository) Implements ICmdRepositor.SetCmdManamgerReposotory
			m_CmdManagerRepository = cmr
			Me.Event_CmdManamgerReposotoryChanged()
		End Sub
		Public Overridable Sub Event_CmdManamgerReposotoryChanged()
			' N/I
		End Sub

		Public ReadOnly Property p_bIsOkToUpdate() As Boolean Implements IMyControl.p_bIsOkToUpdate
			Get
				Return True
			End Get
		End Property

		Public ReadOnly Property p_sCheckStateText() As String Implements IMyControl.p_sCheckStateText
			Get
				Return m_tbEdit.Text
			End Get
		End Property

		Friend Overloads Overrides Sub Rennder(ByVal g As Graphics, ByVal offset As EOffset) Implements IRender.Rennder
			MyBase.Rennder(g, offset)
			gStop()
		End Sub

		Protected Overridable Sub OnEditFinished(ByVal e As CEventArgs_EditFinished)
			RaiseEvent EditFinsihed(Me,e)
		End Sub

		''' <summary>
		''' Handles only the "Focus" action itself, returning an empty string; every other action
		''' goes to the base class.
		''' </summary>
		Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck As Byte()) As String
			Dim sOut As String

			sOut=""
			Select Case idAct
				Case "Focus"
					FocusOn(Me)
				Case Else
					sOut=MyBase.DoAct(idAct, arg, bufferAck)
			End Select
			Return sOut
		End Function

		Public Overrides Sub SetWinName(ByVal sWinName As String)
			' Child names are built by suffix, so a window named "X" gives "X.m_tbEdit" and
			' "X.m_btnExp".
			MyBase.SetWinName(sWinName)
			m_tbEdit.SetWinName(sWinName & ".m_tbEdit")
			m_btnExp.SetWinName(sWinName & ".m_btnExp")
		End Sub

		Public Overrides Sub ClearWinName()
			MyBase.ClearWinName()
			m_tbEdit.ClearWinName()
			m_btnExp.ClearWinName()
		End Sub

		''' <summary>
		''' Without a context the object type is built with id 0.
		''' </summary>
		Private ReadOnly Property p_dtcContext() As CDataType
			Get
				Dim context As Long = 0
				If Not p_odContext Is Nothing Then
					context = p_odContext.p_id
				End If
				Return New CDataType(EDataType.Obj, context)
			End Get

		End Property
		''' <summary>
		''' Gives the object definition only when the term's return type includes the Obj or
		''' ObjCollection flag; it is looked up by element type, and Nothing is returned for simple
		''' types, parse errors or no term.
		''' </summary>
		Friend ReadOnly Property p_RefObjDef() As IObjDef
			Get
				Dim sError As String
				Dim dt As CDataType
				Dim objdef As IObjDef

				objdef = Nothing
				If Not m_term Is Nothing Then
					' get the dataType
					sError = ""
					dt = m_term.GetReturnType(Me.p_dtcContext, sError)

					If Not dt Is Nothing And sError = "" Then
						' if it is an object
						If (dt.m_dt And (EDataType.Obj Or EDataType.ObjCollection)) <> EDataType.none Then
							' return the object def
							objdef = Me.m_env.GetObjDef(dt.p_uidElementType, EGhost.No)
						End If
					End If
				End If
				Return objdef
			End Get
		End Property
		''' <summary>
		''' Never returns Nothing: a type-check error becomes a CDataType built from that error
		''' text, and a missing term or missing type becomes "Syntax Error.".
		''' </summary>
		Friend Function MakeDataType() As CDataType
			Dim sError As String
			Dim dt As CDataType

			dt = Nothing
			If Not m_term Is Nothing Then
				' get the dataType
				sError = ""
				dt = m_term.GetReturnType(Me.p_dtcContext, sError)
				If sError <> "" Then
					dt = New CDataType(sError)
				End If
			End If

			If dt Is Nothing Then
				dt = New CDataType("Syntax Error.")
			End If
			Return dt
		End Function

		''' <summary>
		''' Returns EDataType.none when there is no term or the return type cannot be resolved
		''' without error.
		''' </summary>
		Friend ReadOnly Property p_DataType() As EDataType
			Get
				Dim dt As CDataType
				Dim sError As String
				Dim dat As EDataType

				dat = EDataType.none
				If Not m_term Is Nothing Then
					' get the dataType
					sError = ""
					dt = m_term.GetReturnType(Me.p_dtcContext, sError)

					If Not dt Is Nothing And sError = "" Then
						Return dt.m_dt
					End If
				End If
				Return dat
			End Get
		End Property
#Region " Interface ** IControlFocusTarget "

		Public ReadOnly Property p_controlFocusTarget() As Control
			Get
				Return m_tbEdit
			End Get
		End Property

		Public Sub Test_Validate(ByVal ua As CUpdateArgs)
			' N/I
		End Sub

#End Region

		Friend Property p_odContext() As IObjDef
			Get
				Return m_odContext
			End Get
			Set(ByVal Value As IObjDef)
				m_odContext = Value
			End Set
		End Property

		Public ReadOnly Property p_term() As CTerm
			Get
				Return m_term
			End Get
		End Property
		
		''' <summary>
		''' Stores the term and rewrites the text box; no recalculation or events are raised here,
		''' so callers raise the invalidation themselves.
		''' </summary>
		Friend Sub SetTermAndFormatWithoutRecalc(ByVal term As CTerm, Optional ByVal sFormat As String = "")
			Me.SetValue(term)
		End Sub

		Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
			MyBase.OnGotFocus(e)
			' Focus arriving on the container is passed on to the text box.
			FocusOn(m_tbEdit)
		End Sub

		''' <summary>
		''' For example, with p_HGap 200 and a button 20 wide, the text box gets width 200 - (20 +
		''' 4) = 176. With p_VGap 25 and height 20, it sits (25 - 20) / 2 = 2.5, floored to 2, below
		''' the top edge.
		''' </summary>
		Friend Overrides Sub Reformat()
			Const iGap As Integer = 4

			MyBase.Reformat()
			m_tbEdit.Height=m_tbEdit.p_iPreferredHeight
			m_tbEdit.Left = Me.p_LeftEdge
			m_tbEdit.Top = Me.p_TopEdge + CInt(Int((Me.p_VGap - m_tbEdit.Height) / 2))
			m_tbEdit.Width = Me.p_HGap - (m_btnExp.Width + iGap)
			m_btnExp.Left = Me.p_RightEdge - m_btnExp.Width
			m_btnExp.Top = Me.p_TopEdge + CInt(Int((Me.p_VGap - m_btnExp.Height) / 2))
		End Sub
		Private Sub m_tbEdit_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_tbEdit.LocationChanged
			' N/I
		End Sub
		Private Sub m_tbEdit_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_tbEdit.SizeChanged
			' N/I
		End Sub
		Protected Overloads Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
			' Layout is redone before the base handler runs, so anything the base raises sees the
			' children already in place.
			Me.Reformat()
			MyBase.OnSizeChanged(e)
		End Sub
		Private Sub RelaodTextFromTerm()
			If m_term Is Nothing Then
				m_tbEdit.Text = ""
			Else
				m_tbEdit.Text = m_term.p_syntax
			End If
		End Sub
		''' <summary>
		''' Parses the current text without changing m_term and returns Nothing if parsing reports
		''' an error or yields nothing.
		''' </summary>
		Public Function GetTermAsCurrentlyDisplayed() As CTerm
			Dim sError As String
			Dim term As CTerm

			sError = ""
			term = gMakeTermFromString(m_env, m_tbEdit.Text, p_dtcContext, ESyntaxType.Mathematical, sError, Nothing, _
				 New CDataType(EDataType.Simple), p_dtcContext.p_uidElementType)

			If Not term Is nothing  And sError = "" Then
				return term
			Else
				return nothing
			End If
		End Function

		Private Sub m_tbEdit_EditFinished(ByVal sender as Object, ByVal e As CEventArgs_EditFinished) Handles m_tbEdit.EditFinished
			' Skipped while the expression dialog is open, and when the text still equals the
			' syntax last written by SetValue, so focus changes without a real edit raise nothing.
			If m_EditExpression Is Nothing And m_tbEdit.Text <> m_sOldEditText Then
				If e.m_Finality = EFinality.Validating Then
					Dim sError As String

					m_sLastEditedSyntax = m_tbEdit.Text
					sError = ""
					Dim newTerm as CTerm = gMakeTermFromString(m_env, m_tbEdit.Text, p_dtcContext, ESyntaxType.Mathematical, sError, Nothing, _
						 New CDataType(EDataType.Simple), p_dtcContext.p_uidElementType)

					' The parser can return Nothing without reporting an error; this is still
					' treated as a syntax error.
					If sError = "" And newTerm Is Nothing Then sError = "Syntax Error"
					If sError <> "" Then
						e.m_bOK = False
						e.m_sError = sError
					End If
					'@CodeRef 13135
					' don't modify tbEdit.Text when being validated
					If e.m_bOK  Then
						' The parsed term is swapped in as the proposed value only while listeners
						' run, then the caller's original value is restored, leaving the text and
						' m_term untouched during validation.
						Dim tmp As Object = e.m_valueProposed

						e.m_valueProposed =  newTerm
						OnEditFinished(e)
						e.m_valueProposed = tmp
					End If
				Elseif e.m_Finality = EFinality.Final Then
					m_sLastEditedSyntax = m_tbEdit.Text
					SetTermAndFormatWithoutRecalc( gMakeTermFromString(m_env, m_tbEdit.Text, p_dtcContext, ESyntaxType.Mathematical, "", Nothing, _
						New CDataType(EDataType.Simple), p_dtcContext.p_uidElementType) , "")
					OnCalcInvallidated_val()
					OnEditFinished(e)
				Else
					' Other finalities are passed straight through without parsing.
					OnEditFinished(e)
				End If
			End If
		End Sub							
		''' <summary>
		''' Returns whatever result a listener wrote into the arguments, or the arguments' initial
		''' value if nobody handles the event.
		''' </summary>
		Protected Function OnCalcInvallidated_val() As EOpenResult
			Dim argsVal As New CEventArgs_val
			RaiseEvent Event_CalculationInvalidated(Me, argsVal)
			Return argsVal.m_eor
		End Function
		Private Sub m_tbEdit_Event_Navigate(ByVal sender as Object, ByVal e As CEventArgs_Navigate) Handles m_tbEdit.Event_Navigate
			' Add some info about who sent this event and raise it
			e.m_NavSource = ENavSource.EditControl
			OnNavigate(e)
		End Sub
		Public Overloads Sub OnNavigate(ByVal e As CEventArgs_Navigate)
			RaiseEvent Event_Navigate(Me, e)
			RaiseEvent Event_Navigate1(Me, e)
		End Sub
		Public ReadOnly Property p_control() As Control Implements IMyControl.p_control
			Get
				Return Me
			End Get
		End Property
		Public ReadOnly Property p_bIsResizeAvailable() As Boolean Implements IHeightControled.p_bIsResizeAvailable
			Get
				Return False
			End Get
		End Property
		''' <summary>
		''' The taller of the text box's preferred height and the button height, plus vertical
		''' overhead; for example 18 and 22 with overhead 4 give 26.
		''' </summary>
		Public ReadOnly Property p_iPreferredHeight() As Integer Implements IMyControl.p_iPreferredHeight
			Get
				Dim i As Integer = m_tbEdit.p_iPreferredHeight
				If i < m_btnExp.Height Then
					i = m_btnExp.Height
				End If
				Return i + Me.p_VOverhead
			End Get
		End Property
		#End Region


		Private ReadOnly Property p_dtcRequired() As CDataType
			Get
				return m_dtRequired
			End Get
		End Property
		''' <summary>
		''' Falls back to the context object definition when no separate one has been set.
		''' </summary>
		Public Property p_odThis() as IObjDef
		  Get
				if not m_odThis is Nothing
					Return m_odThis
				Else
					return m_odContext
				End If
			End Get
		  Set
				m_odThis = Value
			End Set
		End Property
		Private Sub m_btnExp_Evant_Clicked(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_btnExp.Evant_Clicked
			' Create a Generic Dialogue to edit the expression
			If m_bListWizard Then
				m_EditExpression = New WGenericDlg_Wizard_ListExp(m_store, m_env, Me.p_odContext, WGenericDlg_Wizard_ListExp.EWithSummary.No, m_term)       
			ElseIf p_odContext Is Nothing Then
				Exit Sub
			Else
				' p_odThis falls back to p_odContext.
				m_EditExpression = New WGenericDlg_EditExpression(m_store, m_env, "TermEdit", m_term, p_odContext, p_odThis.p_id, p_dtcRequired, "", EForceSymbolic.No)

			End If
			' Shown modally, so the code below runs only after the dialog closes.
			m_EditExpression.ShowDialog(Me)

			If m_EditExpression.p_Result = EGenericDlgResult.OK Then
				Dim term As CTerm
				Dim e1 As CEventArgs_EditFinished

				m_sLastEditedSyntax = ""
				term = m_EditExpression.GetTerm

				' The dialog's term is first offered as a Validating edit; listeners can reject it
				' by clearing m_bOK and setting m_sError.
				e1 = New CEventArgs_EditFinished(EFinality.Validating, term)
				OnEditFinished(e1)

				' On acceptance the term is stored and the calculation invalidated before the same
				' arguments are raised again as Final; on rejection the error is shown and the
				' edit is raised as Abort.
				If e1.m_bOK Then
					SetTermAndFormatWithoutRecalc(term, "")
					OnCalcInvallidated_val()
					e1.m_Finality = EFinality.Final
				Else
					MyMsgBox(e1.m_sError, MsgBoxStyle.OkOnly, "Error", Nothing)
					e1.m_Finality = EFinality.Abort
				End If
				OnEditFinished(e1)
			End If
			' Released on every outcome, including Cancel, and cleared so typed edits are handled
			' again.
			m_EditExpression.Dispose_()
			m_EditExpression = Nothing
		End Sub

		Public Sub Test_Validate1(ByVal ua As CUpdateArgs) Implements IUpdateBubbleConsumer.Test_Validate
			' N/I
		End Sub
		
		Public Overridable Function Update_try( _
			ByVal ua As calc.CUpdateArgs) As ETryOpenResult _
			Implements IUpdateBubbleConsumer.Update_try
			
			Return ETryOpenResult.OK						' N/I
		End Function
		Public Shadows Property p_BorderStyle() As BorderStyle Implements IEditable.p_BorderStyle
			Get
				Return MyBase.p_BorderStyle
			End Get
			Set(ByVal Value As BorderStyle)
				MyBase.p_BorderStyle = Value
			End Set
		End Property
		Private ReadOnly Property p_controlFocusTarget1() As Control Implements IEditable.p_controlFocusTarget
			Get
				Return m_tbEdit
			End Get
		End Property
		Public ReadOnly Property p_FieldSize() As EFormatterSize Implements IEditable.p_FieldSize
			Get
				Return EFormatterSize.SingleLine
			End Get
		End Property
		Private m_sLastEditedSyntax As String = ""
		Private m_sOldEditText As String = ""
		Private m_odThis As IObjDef = Nothing
		Private m_dtRequired As CDataType = New CDataType(EDataType.AnyCalcType)

		''' <summary>
		''' Keeps a reference to the current term so ReinstateProtectedValue can restore it later
		''' through SetValue, text included.
		''' </summary>
		Public Sub ProtectCurrentValue() Implements IEditable.ProtectCurrentValue
			m_ProtectedTerm = m_term
		End Sub

		''' <summary>
		''' Recording the text as old text keeps the EditFinished handler from treating text written
		''' here as a user edit.
		''' </summary>
		Private Sub SetTextBoxText(ByVal sText As String)
			m_tbEdit.Text = sText
			m_sOldEditText = sText
		End Sub

		Private Sub SetTextBoxTextFromTerm()
			If m_term Is Nothing Then
				SetTextBoxText("")
			Else
				SetTextBoxText(m_term.p_syntax)
			End If
		End Sub

		Public Sub ReinstateProtectedValue() Implements IEditable.ReinstateProtectedValue
			Me.SetValue(m_ProtectedTerm)
		End Sub

		Public Sub SetFlags(ByVal MyControlFlags As EMyControlFlags, ByVal bState As Boolean) Implements IEditable.SetFlags
			' N/I
		End Sub

		Public ReadOnly Property p_Value() As Object Implements IMyControl.p_Value
			Get
				Return m_term
			End Get
		End Property

		''' <summary>
		''' Nothing clears the term and text; a value that is not a CTerm fails the CType
		''' conversion.
		''' </summary>
		Public Sub SetValue(ByVal value As Object) Implements IValued.SetValue
			m_term = CType(value, CTerm)
			SetTextBoxTextFromTerm()
		End Sub

		Public Shadows Property p_font() As Font Implements IMyControl.p_font
			Get
				Return Font
			End Get
			Set(ByVal Value As Font)
				Font = Value
			End Set
		End Property

		''' <summary>
		''' Font changes are copied to both children so their sizes, and therefore the preferred
		''' height, follow the control's font.
		''' </summary>
		Protected Overloads Overrides Sub OnFontChanged(ByVal e As EventArgs)
			MyBase.OnFontChanged(e)
			m_tbEdit.Font=Font
			m_btnExp.Font=Font
		End Sub

		''' <summary>
		''' Raised for every text change, including those written by SetValue, not only for
		''' keystrokes.
		''' </summary>
		Private Sub m_tbEdit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_tbEdit.TextChanged
			OnTermTextChanged()
		End Sub

		Private m_env As IEnv
		Private m_term As CTerm
		Private m_ProtectedTerm As CTerm
		Private m_odContext As IObjDef
		Private m_store As IXTETO.Store.CStore
		Private m_bListWizard As Boolean
		Protected m_CmdManagerRepository As CCmdManager_Repository
	End Class
End Namespace
