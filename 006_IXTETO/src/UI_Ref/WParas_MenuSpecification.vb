' Provides a paragraph page for menu specifications with one button that appends a new menu
' specification paragraph on each click. Each appended paragraph gets the store, environment,
' context object definition and target uid captured by the constructor, plus an id from a counter
' kept per page.
Namespace UI_Ref
Friend Class WParas_MenuSpecification
    Inherits UI_Page.WPage_Paras

    Private m_idWinNameNext As Integer = 0
    Private m_uidTarget As Long = 0
    Private m_env As calc.IEnv
    Private m_odContext As calc.IObjDef

    ''' <summary>
    ''' Returns the counter before incrementing it, so a new page hands out 0, then 1, then 2, and
    ''' no id repeats on one page.
    ''' </summary>
    Friend Function GetNextWinNameId() As Integer
        GetNextWinNameId = m_idWinNameNext
        m_idWinNameNext += 1
    End Function
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
    End Sub

    Sub New(ByVal store As Store.CStore, ByVal env As calc.IEnv, ByVal odContext As calc.IObjDef, ByVal uidTarget As Long)
        MyBase.New(store, "", "", BorderStyle.FixedSingle)
        m_uidTarget = uidTarget
        m_env = env
        m_odContext = odContext
        c_btnAddSubMenu = AddButton("Add Submenu", System.Drawing.Color.FromArgb(255, 200, 200, 255), 100, UI_Page.EBrightness.Bright, "Adds a new sub menu to the drop down list.")

        ' No data overhead and zero margins put the paragraphs flush inside the one-pixel black
        ' border set next.
        p_iDataHeightOverhead = 0
        SetAllMargins(0)
        SetBorder(1, System.Drawing.Color.Black)
        p_colorGrid = System.Drawing.Color.White
        BackColor = System.Drawing.Color.White

        p_IsNameVisible = False
        p_IsHintVisible = False
    End Sub
    Private WithEvents c_btnAddSubMenu As UI_page.CFlatButton
    Private Sub c_btnAddSubMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnAddSubMenu.Click
        ' Each click takes a fresh id from the counter, so every paragraph added by this page gets
        ' a different id.
        Dim pm As New CPara_MenuSpecification(m_store, m_env, m_odContext, GetNextWinNameId(), m_uidTarget)
        AddParagraph(pm, Nothing)
    End Sub
End Class
End Namespace
