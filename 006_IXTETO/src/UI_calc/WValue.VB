Option Strict On
Option Explicit On 

Imports IXTETO.General
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.Element
Imports IXTETO.Parser
Imports IXTETO.Store


Namespace UI_calc

    Partial Friend Class WValue
        Inherits IXTETO.UI_Page.CMargined


        Public Event Event_Navigate As EventType_Navigate
        Public Event Event_PreferedHeightChanged As EventType_NoArgs
        Public Event Event_TermChanged As EventType_NoArgs

        Private WithEvents c_btnSubExp As CBtn_Expression = New CBtn_Expression

        Private WithEvents c_cmboTerm As CCombo_Ref

        Private WithEvents c_FunctionCall As WTerm_FunctionCall

        Friend Sub SetTopEnumType(ByVal ent As CEnumType)
            If Not c_cmboTerm Is Nothing Then
                Me.c_cmboTerm.SetTopEnumType(ent)
            End If
        End Sub
        Friend Sub SetTopObjEnumType(ByVal odEnum As IXTETO.calc.IObjDef)
            If Not Me.c_cmboTerm Is Nothing Then
                Me.c_cmboTerm.SetTopEnumObjType(odEnum)
            End If

        End Sub

        Public ReadOnly Property p_bIsolatedExp() As Boolean
            Get
                Return m_bIsolatedExp
            End Get
        End Property

        Friend Sub SetToolTip(ByVal sTitle As String, ByVal sCaption As String)
            Me.p_ToolTip.ToolTipTitle = sTitle
            Me.p_ToolTip.SetToolTip(Me, sCaption)
            If Not Me.c_cmboTerm Is Nothing Then
                Me.p_ToolTip.SetToolTip(Me.c_cmboTerm, sCaption)
            End If
        End Sub

        Public ReadOnly Property p_bShowingError() As Boolean
            Get
                Select Case m_ValueMode
                    Case EValueMode.Func
                        Return Me.c_FunctionCall.p_bShowingError
                    Case EValueMode.NonFunc
                        Return Not m_sErrorShowing = ""
                    Case Else
                        gStop()
                        Return False
                End Select
            End Get
        End Property


        Public Property p_sSymbolIgnored() As String
            Get
                Return Me.c_cmboTerm.p_sSymbolIgnored
            End Get
            Set(value As String)
                Me.c_cmboTerm.p_sSymbolIgnored = value
            End Set
        End Property

        Friend Function MakeCheckState() As TestScript.CCheckState

            Dim cs As New TestScript.CCheckState("WValue", Nothing)

            If m_ValueMode = EValueMode.Func Then
                cs.AddSubState(Me.c_FunctionCall.MakeCheckState, 0)
            Else
                cs.AddSubState(Me.c_cmboTerm.MakeCheckState(CComboBox.EComboCheckStatePart.TextOnly), 0)
                If Me.c_wlblErrorr.Visible Then
                    cs.AddSubState(Me.c_wlblErrorr.Text, 0)
                End If

            End If

            Return cs

        End Function
        Private Sub SetErrorLabelWinName()
            If Not Me.c_wlblErrorr Is Nothing And Not Me.p_sWinName Is Nothing Then
                Me.c_wlblErrorr.SetWinName(Me.p_sWinName & ".Error")
            End If

        End Sub
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)

            CType(Me.c_btnSubExp, CBtn).SetWinName(sWinName & ".btnExp")
            CType(Me.c_cmboTerm, CComboBox).SetWinName(sWinName & ".cmbRefTerm")
            Me.c_FunctionCall.SetWinName(sWinName & ".Function")
            SetErrorLabelWinName()

        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            CType(Me.c_btnSubExp, CBtn).ClearWinName()
            CType(Me.c_cmboTerm, CComboBox).ClearWinName()
            If Not Me.c_wlblErrorr Is Nothing Then
                Me.c_wlblErrorr.ClearWinName()
            End If
            Me.c_FunctionCall.ClearWinName()
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            If Not Me.c_cmboTerm Is Nothing Then
                FocusOn(Me.c_cmboTerm)
            End If

        End Sub
        Protected Overridable Sub OnNavigate(ByVal e As CEventArgs_Navigate)
            RaiseEvent Event_Navigate(Me, e)
        End Sub

        Friend Property p_AllwaysLoaded() As Boolean
            Get
                Return m_bAllwaysReturnATerm
            End Get
            Set(ByVal value As Boolean)
                If Not m_bAllwaysReturnATerm = value Then
                    m_bAllwaysReturnATerm = value
                    OnTermChanged()
                End If
            End Set
        End Property

        Friend Sub ClearSelection()
            Me.c_cmboTerm.ClearTextSelection()

        End Sub

        Protected Sub OnTermChanged()
            RaiseEvent Event_TermChanged(Me, New EventArgs)

        End Sub

        Dim m_env As calc.IEnv

        Dim m_SymbolSuplier As ISymbolSuplier

        Dim m_default As calc.CDefault

        Dim m_store As CStore

        Dim m_ValueMode As EValueMode = EValueMode.NonFunc

        Dim m_term As calc.CTerm

        Dim m_SyntaxType As ESyntaxType = ESyntaxType.Mathematical
        Dim m_dtRequired As New calc.CDataType(calc.EDataType.none)

        Dim m_sOldTermText As String = ""
        Dim m_sOldText As String = ""

        Dim m_bEmptyIsError As Boolean = False

        Dim m_bAllwaysReturnATerm As Boolean = False

        Dim m_uidThis As Int64 = 0

        Friend Function GetTerm() As IXTETO.calc.CTerm
            Return m_term

        End Function

        Friend Sub SetEmptyIsError()
            m_bEmptyIsError = True
            Me.ReviewError()
        End Sub

        Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal SymbolSuplier As ISymbolSuplier, ByVal odContext As calc.IObjDef, ByVal SyntaxType As ESyntaxType, ByVal dtRequired As calc.CDataType, ByVal d As calc.CDefault, ByVal uidThis As Int64, ByVal IsolatedExp As EIsolatedExp)

            MyBase.new()

            m_uidThis = uidThis
            If IsolatedExp = EIsolatedExp.Yes Then
                m_bIsolatedExp = True
            End If

            m_SymbolSuplier = SymbolSuplier

            Me.c_cmboTerm = New CCombo_Ref
            With Me
                .p_bPaintBackground = True
                .SetAllMargins(1)
                .SetBorder(1, Color.LightGray)

                m_env = env
                m_store = store

                m_SyntaxType = SyntaxType
                m_dtRequired = dtRequired
                Me.m_default = d

                c_FunctionCall = New WTerm_FunctionCall(store, env, SymbolSuplier, Nothing, odContext, dtRequired, uidThis)
                Me.c_wlblErrorr = New WLabel

                .SuspendLayout()
                Me.Controls.Add(c_cmboTerm)
                With c_cmboTerm
                    .Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left
                    .Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                    CType(c_cmboTerm, CComboBox).Text = ""
                    .Font = Me.Font
                    CType(c_cmboTerm, CMargined).p_BorderStyle = System.Windows.Forms.BorderStyle.None

                End With

                Me.Controls.Add(c_FunctionCall)
                Me.Controls.Add(c_btnSubExp)

                .ResumeLayout(False)

                SetContextElementType(odContext)

                c_wlblErrorr.Visible = False
                c_wlblErrorr.ForeColor = Color.Red
                c_wlblErrorr.Font = New Font(Me.Font, FontStyle.Bold)
                Controls.Add(Me.c_wlblErrorr)

                If Me.m_default IsNot Nothing Then
                    SetComboTermText(Me.m_default.m_sDefaultTerm)
                    Me.c_cmboTerm.ClearSelection()
                    ReviewTerm()
                End If

            End With

        End Sub

        Public ReadOnly Property p_uidContext() As Int64
            Get
                If Me.m_odContext Is Nothing Then
                    Return 0
                Else
                    Return m_odContext.p_id
                End If
            End Get
        End Property
        Public Sub SetRequiredType(ByVal dt As calc.CDataType)
            Dim bChang As Boolean
            If Not m_dtRequired Is Nothing Then
                If Not dt Is Nothing Then
                    bChang = Not m_dtRequired.IsExactlyTheSameAs(dt)
                Else
                    bChang = True
                End If
            Else
                If Not dt Is Nothing Then
                    bChang = True
                End If
            End If

            If bChang Then
                m_dtRequired = dt

                With Me.c_cmboTerm
                    .SetUp(m_store, m_env, m_SymbolSuplier, New calc.CDataType(calc.EDataType.Obj, Me.p_uidContext), m_SyntaxType, EIncEnvirons.yes, m_dtRequired, CCombo_Ref.ComboEditable.yes, m_uidThis)

                End With

                OnTermChanged()
            End If
        End Sub

        Friend ReadOnly Property p_iNonErroredHeight() As Integer
            Get
                Dim VOverhead As Integer = 2
                Return c_cmboTerm.Height + 2 * VOverhead + p_VOverhead

            End Get
        End Property
        Dim m_bFormatting As Boolean = False

        Public Sub Format()
            If Not m_bFormatting And m_SymbolSuplier.p_bFormatEnabled Then
                m_bFormatting = True

                Dim vGap As Integer = 2

                Dim vTopEdge As Integer = Me.p_TopEdge + vGap

                Select Case Me.m_ValueMode
                    Case EValueMode.Func

                        c_cmboTerm.Location = New System.Drawing.Point(-10000, 0)

                        c_FunctionCall.Location = New System.Drawing.Point(Me.p_LeftEdge, vTopEdge)

                        c_FunctionCall.Width = Me.p_HGap
                        c_FunctionCall.Format()
                        vTopEdge = c_FunctionCall.Bottom
                        c_wlblErrorr.Left = -10000
                        c_btnSubExp.Location = New System.Drawing.Point(-10000, 0)



                    Case EValueMode.NonFunc

                        Dim left As Integer

                        left = Me.p_LeftEdge
                        If Me.p_bIsolatedExp Then
                            Me.c_btnSubExp.Location = New System.Drawing.Point(left, vTopEdge)
                            left = c_btnSubExp.Right + vGap
                        Else
                            Me.c_btnSubExp.Location = New System.Drawing.Point(-10000, 0)
                        End If

                        c_cmboTerm.Location = New System.Drawing.Point(left, vTopEdge)
                        c_cmboTerm.Size = New System.Drawing.Size(Me.p_RightEdge - left, 17)

                        c_FunctionCall.Location = New System.Drawing.Point(-10000, 0)
                        vTopEdge = c_cmboTerm.Bottom + vGap

                        Me.c_wlblErrorr.Location = New System.Drawing.Point(Me.p_LeftEdge, vTopEdge)
                        Me.c_wlblErrorr.Width = Me.p_HGap
                        c_wlblErrorr.Height = c_wlblErrorr.p_iPreferredHeight
                        If m_sErrorShowing <> "" Then
                            c_wlblErrorr.Text = m_sErrorShowing
                            Me.c_wlblErrorr.Visible = True
                            vTopEdge = Me.btm(Me.c_wlblErrorr) + vGap
                        Else
                            Me.c_wlblErrorr.Visible = False
                        End If

                End Select

                Me.m_iPrefredHeight = vTopEdge + Me.p_BottomGap


                m_bFormatting = False

            End If
        End Sub

        Public ReadOnly Property p_status() As EValuStatus
            Get
                If m_term Is Nothing Then
                    Return EValuStatus.Empty
                End If


                If m_term.IsOkToExecute(p_dtContext, "") Then
                    Return EValuStatus.Loaded
                Else
                    Return EValuStatus.LoadedWithError
                End If
            End Get
        End Property

        Protected Sub OnPreferedHeightChanged()
            RaiseEvent Event_PreferedHeightChanged(Me, New EventArgs)
        End Sub

        Friend Sub SetComboTermText(ByVal sText As String)
            CType(c_cmboTerm, CComboBox).Text = sText
        End Sub

        Public Sub SetTerm(ByVal term As IXTETO.calc.CTerm)
            If term Is Nothing Then
                m_term = Nothing
                Me.SetComboTermText("")

                Me.m_ValueMode = EValueMode.NonFunc

            Else
                m_term = CType(term.WithoutReduntantOuter, calc.CTerm)

                Dim tf As calc.CTermFunction = term.GetTermFunction

                If Not tf Is Nothing And term.m_sSymbol Is Nothing And Not Me.p_bIsolatedExp Then

                    Me.c_FunctionCall.SetFunctionTerm(CType(tf, calc.CTermFunction))
                    Me.m_ValueMode = EValueMode.Func

                Else

                    Dim col As Collection
                    If Not Me.p_bIsolatedExp Then
                        col = New Collection()
                    End If

                    SetComboTermText(term.MakeSyntax(m_env, col, calc.EExpType.Exp, calc.CTerm.ERecursiveCall.No))
                    Me.m_ValueMode = EValueMode.NonFunc
                End If
            End If


            ReviewError()

            Me.ForeColor = Color.Black

        End Sub

        Friend ReadOnly Property p_dtContext As IXTETO.calc.CDataType
            Get
                Return New calc.CDataType(calc.EDataType.Obj, Me.p_uidContext)
            End Get
        End Property

        Friend Sub ReviewError(Optional ByRef sError As String = "")
            If sError = "" Then
                sError = ReviewTermForError(m_env, m_term, m_dtRequired, m_bEmptyIsError, Me.p_dtContext)

            End If

            m_sErrorShowing = sError


        End Sub
        Friend Function ReviewTerm(Optional ByVal RefreshDepth As ERefreshDepth = ERefreshDepth.LocalOnly) As String

            Dim sError As String = ""

            If Not m_bUpdatingTerm Then
                m_bUpdatingTerm = True

                Dim coll As Collection
                If Not m_SymbolSuplier Is Nothing And Not Me.p_bIsolatedExp Then
                    coll = Me.m_SymbolSuplier.p_zSymbols("")
                End If

                If m_ValueMode = EValueMode.NonFunc Then

                    Dim term As IXTETO.calc.CTerm = gMakeTermFromString(m_env, CType(c_cmboTerm, CComboBox).Text, New calc.CDataType(calc.EDataType.Obj, Me.p_uidContext), m_SyntaxType, sError, coll, m_dtRequired, Me.m_uidThis)

                    If sError <> "" Then
                        m_term = New IXTETO.calc.CTermError(m_env, m_dtRequired, sError, CType(c_cmboTerm, CComboBox).Text)

                    Else
                        If Not term Is Nothing Then
                            If Not term.GetTermFunction Is Nothing Then
                                Me.SetTerm(term)
                            Else
                                Dim sTermSynt As String = ""
                                If Not m_term Is Nothing Then
                                    sTermSynt = m_term.p_syntax
                                End If
                                If sTermSynt <> term.p_syntax Then
                                    m_term = CType(term, IXTETO.calc.CTerm)
                                End If

                            End If
                        Else
                            m_term = term
                        End If

                    End If

                ElseIf m_ValueMode = EValueMode.Func Then

                    If RefreshDepth = ERefreshDepth.AllTheWay Then
                        c_FunctionCall.ReviewTerm(ERefreshDepth.AllTheWay)
                    End If

                    m_term = CType(c_FunctionCall.GetTerm, calc.CTerm)

                Else
                    gStop
                End If

                If sError <> "" AndAlso m_term Is Nothing Then
                    If m_bAllwaysReturnATerm OrElse m_bEmptyIsError Then
                        m_term = New IXTETO.calc.CTermError(m_env, m_dtRequired, "Missing value", "")
                    End If
                End If

                Me.ReviewError(sError)
                c_cmboTerm.ClearTextSelection()
                m_bUpdatingTerm = False

            End If

            Return sError

        End Function

        Dim m_bUpdatingTerm As Boolean = False

        Dim m_sErrorShowing As String = ""

        Dim m_bIsolatedExp As Boolean = False


        Public Sub TextMightHaveChanged()

            If Not Me.c_cmboTerm Is Nothing Then
                If m_sOldText.Trim <> CType(Me.c_cmboTerm, CComboBox).Text.Trim Then
                    m_sOldText = CType(Me.c_cmboTerm, CComboBox).Text
                    Me.OnTermChanged()
                End If
            End If

        End Sub

        Dim m_odContext As calc.IObjDef

        Friend ReadOnly Property p_tdContext() As calc.CDataType
            Get
                Return New calc.CDataType(calc.EDataType.Obj, Me.p_uidContext)
            End Get
        End Property

        Public ReadOnly Property GetAppropriateBackColor() As Color
            Get
                If m_odContext Is Nothing Then
                    Return System.Drawing.Color.LightGray
                Else
                    If Me.p_bIsolatedExp Then
                        Return System.Drawing.Color.Ivory
                    Else
                        Return Color.White
                    End If
                End If


            End Get
        End Property

        Friend Sub SetContextElementType(ByVal odContext As IXTETO.calc.IObjDef)
            If m_odContext IsNot odContext Then
                m_odContext = odContext

                With Me.c_cmboTerm
                    Dim SS As ISymbolSuplier

                    If Not Me.p_bIsolatedExp Then
                        SS = Me.m_SymbolSuplier
                    End If
                    .SetUp(m_store, m_env, SS, New calc.CDataType(calc.EDataType.Obj, Me.p_uidContext), m_SyntaxType, EIncEnvirons.yes, m_dtRequired, CCombo_Ref.ComboEditable.yes, m_uidThis)

                End With
                Me.OnTermChanged()
            End If
            Me.Enabled = (Not m_odContext Is Nothing)
            CType(Me.c_cmboTerm, CComboBox).BackColor = Me.GetAppropriateBackColor
            Me.BackColor = Me.GetAppropriateBackColor

        End Sub

        Private Sub c_cmboTerm_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles c_cmboTerm.Event_Navigate
            e.m_NavSource = ENavSource.EditControl
            Me.OnNavigate(e)
        End Sub

        Private Sub c_cmboTerm_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cmboTerm.SelectedValueChanged
            Me.OnTermChanged()
        End Sub

        Private Sub c_cmboTerm_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cmboTerm.DropDown
            c_cmboTerm.ForeColor = Color.Black
        End Sub

        Private Sub c_cmboTerm_Event_ReturnPressed(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cmboTerm.Event_ReturnPressed
            FocusOn(Me)
        End Sub

        Private Sub c_cmboTerm_EditFinished(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_EditFinished) Handles c_cmboTerm.EditFinished
            TextMightHaveChanged()
        End Sub

        Private Sub c_btnSubExp_Evant_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnSubExp.Evant_Clicked
            If Not Me.m_odContext Is Nothing Then

                Dim dlg As New WGenericDlg_EditExpression(Me.m_store, m_env, Me.p_sWinName & ".sub", Me.m_term, m_odContext, m_uidThis, Me.m_dtRequired, "", EForceSymbolic.Yes)
                dlg.ShowDialog(Me.FindForm, New System.Drawing.Point(Me.FindForm.Left + 50, Me.FindForm.Top + 50))
                If dlg.p_Result = EGenericDlgResult.OK Then
                    If Not dlg.p_term Is Nothing Then
                        CType(dlg.p_term, calc.CTerm).p_bSymbolRoot = True
                    End If
                    Me.SetTerm(dlg.p_term)
                    OnTermChanged()
                End If

            End If

        End Sub

        Private Sub c_FunctionCall_Event_GotoExpressionSignaled(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_FunctionCall.Event_GotoExpressionSignaled
            Me.SetTerm(Nothing)
            Me.OnTermChanged()
        End Sub

        Private Sub c_FunctionCall_Event_TermChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_FunctionCall.Event_TermChanged
            Me.OnTermChanged()
        End Sub
    End Class

End Namespace
