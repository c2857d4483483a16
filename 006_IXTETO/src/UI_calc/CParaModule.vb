' Provides two calculation-editing controls. WExpression stacks a hint naming the context row
' type, a WTerm_Calculation term editor, and a read-only box at the bottom showing the full syntax
' of the current term. It checks that term's return type against the required types. When the term
' editor reports a change, the syntax box is refreshed and the change is raised again as
' Event_TermChanged. CPara_TermArg is a paragraph for one argument of a calculation that wraps a
' WValue. It forwards that value's term changes to a representative, and its navigation and
' preferred-height changes to the page.
Imports IXTETO.UI_Page
Imports IXTETO.calc
Imports Ixteto.calc.CPropDef
Imports IXTETO.general
Imports IXTETO.general.CSSVGrid
Imports IXTETO.Parser
Imports Ixteto.Parser.modParse
Imports IXTETO.Store
Imports IXTETO.UI_Page.CPagePanel
Imports IXTETO.general.modGeneral
Imports IXTETO.general.modGenerlPublic
Imports IXTETO.Element
Imports IXTETO.GenericUI.modGenericUI
Imports IXTETO.UI_General
Imports IXTETO.GenericUI
Imports IXTETO.UI_General.WDirty


Namespace UI_calc
Friend Class WExpression
    Inherits CMargined
    Public Event Event_TermChanged As EventType_NoArgs
    Friend ReadOnly Property p_bUnusedSymbols() As Boolean
        Get
            ' False also when the term editor hasn't been created.
            Return Not c_term Is Nothing AndAlso c_term.p_bUnusedSymbols
        End Get
    End Property
    Friend Sub EnableFormat(ByVal bState As Boolean)
        Me.c_term.EnableFormat(bState)
    End Sub
    Public ReadOnly Property p_term() As calc.CTerm
        Get
            If Not Me.c_term Is Nothing Then
                ' c_term exists from the constructor onward, so after construction this is the
                ' term editor's current term.
                p_term = c_term.GetTerm
            Else
                p_term = Nothing
            End If
        End Get
    End Property

    Friend Function MakeCheckState() As TestScript.CCheckState
        ' Sub-states are appended in a fixed order: the term's syntax or "No term", then the
        ' displayed expression text, then the term editor's own check state.
        Dim cs As New TestScript.CCheckState("CalcPage", Nothing)
        If p_term IsNot Nothing Then
            cs.AddSubState(p_term.p_syntax, 0)
        Else
            cs.AddSubState("No term", 0)
        End If

        cs.AddSubState(c_tbExpression.Text, 0)
        cs.AddSubState(c_term.MakeCheckState(), 0)
        Return cs
    End Function

    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        ' Child window names are this control's name plus fixed suffixes.
        Me.c_tbExpression.SetWinName(sWinName & ".tbExp")
        Me.c_term.SetWinName(p_sWinName & ".wterm")
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        Me.c_tbExpression.ClearWinName()
        Me.c_term.ClearWinName()
    End Sub

    ''' <summary>
    ''' Holds the read-only expression box. Reformat places it at the bottom with a fixed height.
    ''' </summary>
    Protected c_gbExpression As New GroupBox

    Protected WithEvents c_tbExpression As CTextBox = New CTextBox(BorderStyle.None)


    Protected WithEvents c_term As WTerm_Calculation
    Protected Sub OnTermChanged(ByVal e As System.EventArgs)
        RaiseEvent Event_TermChanged(Me, e)
    End Sub
    Friend ReadOnly Property m_dbs() As Element.CDataBase
        Get
            Return m_store.m_dbs
        End Get
    End Property

    Public Sub ClearSelection()
        Me.c_tbExpression.ClearSelection()
        Me.c_term.ClearSelection()
    End Sub

    Protected c_hint As New Label

    Private m_uidThis As Int64 = 0
    Private m_env As IEnv
    Private m_dtRequired As calc.CDataType
    Private m_ForceSymbolic As EForceSymbolic
    Private m_odContext As calc.IObjDef
    Public Sub New( _
                               ByVal store As Store.CStore, _
                               ByVal env As IEnv, _
                               ByVal term As calc.CTerm, _
                               ByVal odContext As calc.IObjDef, _
                               ByVal dtRequired As calc.CDataType, _
                               ByVal sHint As String, _
                                ByVal FS As EForceSymbolic, _
                               ByVal uidThis As Int64)
        ' Order matters here. The first SetTermText runs before c_term exists, so p_term is
        ' Nothing and the box shows its placeholder. The term editor is then created and the text
        ' set again from the real term. odContext must not be Nothing, because its name is read
        ' straight away.
        MyBase.New()
        SetAllMargins(0)
        p_iBottomMargin = 0
        m_store = store
        m_env = env
        m_dtRequired = dtRequired
        m_ForceSymbolic = FS
        m_uidThis = uidThis
        sHint = "Context row type : '%t'"
        c_hint.Text = sHint.Replace("%t", odContext.p_sName)
        c_hint.Font = New Font(Me.Font.FontFamily, 12, FontStyle.Bold)
        Me.Controls.Add(c_hint)
        m_odContext = odContext
        SetTermText()
        Dim sTip As String = "Context row type : '" & odContext.p_sName & "'"
        If Not m_dtRequired.p_bIsNone Then
            sTip &= vbCr & "Expression must return type(s) : " & MakeDataTypeList(m_store, m_dtRequired) & ""
        End If
        With Me.c_tbExpression
            ' The expression font is 1.3 times the control's font size, rounded to a whole number;
            ' 8.25 gives 11.
            .Font = New Font(Me.Font.FontFamily, CInt(Me.Font.Size * 1.3), FontStyle.Regular, Me.Font.Unit)
            .Multiline = True
            .p_ReadOnly = True
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left
            .p_BorderStyle = BorderStyle.None
            .Dock = DockStyle.Fill
            .BackColor = Color.FromKnownColor(KnownColor.Control)
        End With
        Me.c_gbExpression.Controls.Add(Me.c_tbExpression)
        Me.c_gbExpression.Text = "Resultant expression in full."
        Me.Controls.Add(c_gbExpression)
        Me.c_term = New WTerm_Calculation(m_store, m_env, term, odContext, m_dtRequired, m_ForceSymbolic, m_uidThis)
        Me.Controls.Add(Me.c_term)
        c_term.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Me.SetTermText()
        Me.ClearSelection()
        ' Done last, after the term editor is built, added and its selection cleared.
        Me.c_term.ReviewTerm()
    End Sub
    Friend Function GetTerm() As calc.CTerm
        GetTerm = Me.p_term

    End Function

    ''' <summary>
    ''' Returns an error message despite the Boolean-like name; an empty string means valid. Without
    ''' a term, or without a return type, it returns "Syntax Error". Otherwise the error from the
    ''' type lookup comes first, then the type's own error, and last a check that the type can be
    ''' cast to one of the required types. The type lookup uses the context object definition as the
    ''' row type.
    ''' </summary>
    Friend ReadOnly Property p_bIsTermVallid() As String
        Get
            If p_term Is Nothing Then
                Return "Syntax Error"
            Else
                Dim dt As calc.CDataType
                Dim sError As String = ""
                dt = p_term.GetReturnType(New calc.CDataType(EDataType.Obj, m_odContext.p_id), sError)
                If dt Is Nothing Then Return "Syntax Error"
                If sError = "" And dt.p_sError <> "" Then sError = dt.p_sError
                If sError = "" AndAlso Not dt.CanBeCastToAnyOf(Me.m_dtRequired) Then
                    sError = "Expression does not return the correct type."
                End If
                Return sError
            End If
        End Get
    End Property

    ''' <summary>
    ''' The placeholder is shown both when there is no term and when the term's syntax is empty.
    ''' </summary>
    Friend Sub SetTermText()
        If Me.p_term Is Nothing Then
            Me.c_tbExpression.Text = "No term has been defined yet."
        Else
            Me.c_tbExpression.Text = Me.p_term.MakeSyntax(m_store, Nothing, EExpType.Exp, calc.CTerm.ERecursiveCall.No)
            If Me.c_tbExpression.Text = "" Then
                Me.c_tbExpression.Text = "No term has been defined yet."
            End If
        End If
    End Sub
    Friend Overrides Sub Reformat()
        Dim y, x As Integer

        MyBase.Reformat()

        ' Layout happens only when there is horizontal room. The hint spans the top, the group box
        ' takes the last 60 pixels, and the term editor fills the space between with a 6-pixel
        ' gap. For example, top edge 0 and a hint 20 high give y=22. A bottom edge of 400 puts the
        ' box at 340, so the term editor is 340-6-22=312 high.
        If (Not (Me.c_gbExpression Is Nothing)) And Me.p_HGap > 0 Then
            y = Me.p_TopEdge
            Me.c_hint.Left = Me.p_LeftEdge
            Me.c_hint.Top = y
            Me.c_hint.Height = c_hint.PreferredHeight
            Me.c_hint.Width = Me.p_HGap
            y = c_hint.Bottom + 2
            Me.c_gbExpression.Location = New System.Drawing.Point(Me.p_LeftEdge, Me.p_BottomEdge - 60)
            c_gbExpression.Size = New System.Drawing.Size(Me.p_HGap, 60)


            If Not (c_term Is Nothing) Then
                x = c_gbExpression.Top - 6 - y
                Me.c_term.Location = New System.Drawing.Point(Me.p_LeftEdge, y)
                Me.c_term.Size = New System.Drawing.Size(Me.p_HGap, x)
            End If
        End If
    End Sub
    Protected Overrides Sub OnResize(ByVal eventargs As System.EventArgs)
        MyBase.OnResize(eventargs)
        ' Every resize redoes the layout and then clears the selections in both children.
        Me.Reformat()
        Me.ClearSelection()
    End Sub
    Private Sub c_Exp_Event_TermChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_term.Event_TermChanged
        If p_term Is Nothing Then
            Me.c_tbExpression.Text = ""
        Else
            Me.c_tbExpression.Text = p_term.MakeSyntax(m_store, Nothing, EExpType.Exp, calc.CTerm.ERecursiveCall.No)
        End If
        ' The text is rebuilt from the new term, with a placeholder whose wording differs slightly
        ' from SetTermText's. The change is raised again to this control's own listeners only
        ' after the text is updated.
        If Me.c_tbExpression.Text = "" Then
            Me.c_tbExpression.Text = "No term has been defined"
        End If

        Me.OnTermChanged(e)
    End Sub

End Class

Friend Class CPara_TermArg
    Inherits CPara_termbase
    ''' <summary>
    ''' Created in the constructor and never replaced, so the members use it without null checks.
    ''' </summary>
    Private WithEvents c_value As WValue
    Friend m_arg As calc.CArgument
    Public ReadOnly Property p_bShowingError() As Boolean
        Get
            Return Me.c_value.p_bShowingError
        End Get
    End Property

    Friend Overrides Function MakeCheckState(ByVal PageStateBit As UI_Page.EPageStateBit) As TestScript.CCheckState
        Dim cs As TestScript.CCheckState = MyBase.MakeCheckState(PageStateBit)
        ' A disabled argument records a fixed marker instead of its value's state.
        If Me.Enabled Then
            cs.AddSubState(c_value.MakeCheckState(), 0)
        Else
            cs.AddSubState("Dissabled", 0)
        End If
        Return cs
    End Function

    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        Me.c_value.SetWinName(sWinName & ".value")
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        Me.c_value.ClearWinName()
    End Sub
    Private m_uidThis As Int64 = 0
    Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)

    End Sub

    Friend Overrides Sub ClearSelection()
        Me.c_value.ClearSelection()
    End Sub
    Friend Sub SetContextElementType(ByVal odContext As calc.IObjDef)
        c_value.SetContextElementType(odContext)
    End Sub
    Sub New( _
                            ByVal store As Store.CStore, _
                            ByVal env As IEnv, _
                            ByVal SymbolSuplier As ISymbolSuplier, _
                            ByVal arg As calc.CArgument, _
                            ByVal odContext As calc.IObjDef, _
                            ByVal uidThis As Int64)
        MyBase.New(store, env, System.Drawing.FontStyle.Regular)
        m_uidThis = uidThis
        SetAllMargins(4)
        Me.m_arg = arg
        Me.m_SymbolSuplier = SymbolSuplier
        SetNameAndHint(arg.m_sDisplay, "")
        Dim iso As EIsolatedExp = EIsolatedExp.No
        ' An argument that refers to a context argument (index 0 or more) gets an isolated
        ' expression.
        If arg.m_iRefContextArg >= 0 Then iso = EIsolatedExp.Yes
        Me.c_value = New WValue(store, env, Me.m_SymbolSuplier, odContext, ESyntaxType.Mathematical, arg.m_dtRequired, arg.m_Default, uidThis, iso)
        ' An empty value counts as an error. The value stays loaded, and the paragraph has a fixed
        ' size, with the argument's display name and hint as tooltips on both the paragraph and
        ' the value.
        Me.c_value.SetEmptyIsError()
        c_value.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        c_value.p_AllwaysLoaded = True
        Me.Controls.Add(Me.c_value)
        p_bResizable = False
        SetToolTip(arg.m_sDisplay, arg.m_sHint)
        c_value.SetToolTip(arg.m_sDisplay, arg.m_sHint)
    End Sub
    Friend Sub ReivewError(ByRef sError As String)
        Me.c_value.ReviewError(sError)
    End Sub
    Friend Sub SetTerm(ByVal term As calc.CTerm)
        Me.c_value.SetTerm(term)
    End Sub

    Friend Overrides Sub ReformatToPosition(ByVal iWidth As Integer)
        Static iFontHeight As Integer = Font.Height
        Dim hSubLineGap As Integer = 2
        ' Layout happens only when the symbol supplier has formatting enabled. The name label is
        ' fixed at 75 wide, and the value fills the rest after a 2-pixel gap: a label from 4 to 79
        ' puts the value at 81. The value is formatted before its height is read, so its preferred
        ' height is current. The hint label is moved far off-screen so it isn't seen.
        If Not c_value Is Nothing And Me.m_SymbolSuplier.p_bFormatEnabled Then
            Me.Width = iWidth
            Me.c_lblName.Top = MyBase.p_TopEdge
            Me.c_lblName.Left = MyBase.p_LeftEdge
            Me.c_lblName.Width = 75
            Me.c_lblName.Height = Me.c_lblName.p_iPreferredHeight


            Dim x = MyBase.p_TopEdge
            Dim y As Integer

            Me.c_value.Location = New System.Drawing.Point(Me.c_lblName.Right + hSubLineGap, x)
            Me.c_value.Width = Me.p_RightEdge - (Me.c_lblName.Right + hSubLineGap)
            Me.c_value.Format()

            Me.c_value.Height = Me.c_value.m_iPrefredHeight
            y = Me.c_value.Bottom
            Dim xHintOffset As Integer = CInt((Me.p_VGap - Me.c_lblHint.Height) / 2)
            Me.c_lblHint.Location = New System.Drawing.Point(-10000, 0)

            ' The paragraph's height follows the value's bottom, plus the sub-line gap and the
            ' bottom gap.
            Me.Height = y + hSubLineGap + p_BottomGap
        End If
    End Sub
    Public ReadOnly Property p_status() As EValuStatus
        Get
            p_status = c_value.p_status
        End Get
    End Property
    Friend ReadOnly Property p_OnwardRefObjDef() As IObjDef
        Get
            ' Only a loaded value yields a referenced type, taken in the value's own context. For
            ' any other status the property returns Nothing.
            If Me.p_status = EValuStatus.Loaded Then
                p_OnwardRefObjDef = Me.p_term.GetReferantElementType(c_value.p_tdContext, m_env)
            End If
        End Get
    End Property
    Public ReadOnly Property p_term() As calc.CTerm
        Get
            Return Me.c_value.GetTerm
        End Get
    End Property
    Friend Function GetFlatListReferenceType() As calc.IObjDef
        Return Me.p_OnwardRefObjDef
    End Function
    Private Sub c_value_Event_Navigate(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_Navigate) Handles c_value.Event_Navigate

        Me.OnNavigate(e)
    End Sub
    Private Sub c_value_Event_PreferedHeightChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_value.Event_PreferedHeightChanged

        ' A change in the value's preferred height asks the page to reformat, which in turn lays
        ' this paragraph out again.
        If Not m_pageParent Is Nothing Then
            m_pageParent.OnReformatRequestedByContents(New System.EventArgs)
        End If
    End Sub

    Friend Sub ReviewTerm(Optional ByVal RefreshDepth As ERefreshDepth = ERefreshDepth.LocalOnly)
        ' With the default LocalOnly depth nothing is reviewed; only AllTheWay passes through to
        ' the value.
        If RefreshDepth = ERefreshDepth.AllTheWay Then
            c_value.ReviewTerm(ERefreshDepth.AllTheWay)
        End If
    End Sub

    Public Sub OnTermChanged()
        ' Term changes go to the term-event representative when one is set, and are dropped
        ' otherwise.
        If Not m_TermEventRepresentative Is Nothing Then
            m_TermEventRepresentative.OnTermChanged(New System.EventArgs)
        End If
    End Sub

    Private Sub c_value_Event_TermChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_value.Event_TermChanged
        OnTermChanged()
    End Sub
End Class

End Namespace
