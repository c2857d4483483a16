Imports IXTETO.calc
Imports IXTETO.UI_Page

Namespace UI_calc
    ''' <summary>
    ''' Property sheet page that edits one expression with the calculation editor. m_termResult
    ''' follows the editor, so the owner reads the edited term from it when it applies the sheet.
    ''' </summary>
    Friend Class WProps_Term
        Inherits WProps

        Private WithEvents c_Exp As WExpression
        Friend m_termResult As CTerm

        Public Sub New(ByVal store As Store.CStore, ByVal env As IEnv, ByVal odContext As IObjDef, ByVal uidThis As Int64, ByVal sID As String, ByVal sTitle As String, ByVal sHint As String, ByVal term As CTerm, ByVal dtRequired As CDataType, ByVal parentProperties As WGenericDlg_EPContainer)
            MyBase.New(store, sID, sTitle, parentProperties)
            If term IsNot Nothing Then term = term.Clone
            m_termResult = term
            c_Exp = New WExpression(store, env, term, odContext, dtRequired, sHint, EForceSymbolic.No, uidThis)
            c_Exp.Dock = DockStyle.Fill
            Me.Controls.Add(c_Exp)
            c_Exp.EnableFormat(True)
            Height = 300
        End Sub

        ''' <summary>
        ''' The page has no width of its own: like the expression editor's own dialog, it fills its
        ''' tab (centred, it was 0 wide and the tab looked empty).
        ''' </summary>
        Friend Overrides ReadOnly Property p_AutoPosition() As UI_General.EAutoPosition
            Get
                Return UI_General.EAutoPosition.Fill
            End Get
        End Property

        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_Exp.SetWinName(sWinName & ".Exp")
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_Exp.ClearWinName()
        End Sub

        Friend Overrides Sub Reformat()
            ReformatVerticalNameBodyHint(c_Exp, CNamed.EBodyResize.WidthAndHeight)
        End Sub

        ''' <summary>
        ''' Valid while the editor reports no error for its expression.
        ''' </summary>
        Public Overrides ReadOnly Property p_IsVallid() As Boolean
            Get
                Return c_Exp.p_bIsTermVallid = ""
            End Get
        End Property

        Private Sub c_Exp_Event_TermChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_Exp.Event_TermChanged
            m_termResult = c_Exp.p_term
            If m_propertiesParent IsNot Nothing Then m_propertiesParent.ReviewButtenEnabling()
        End Sub
    End Class
End Namespace
