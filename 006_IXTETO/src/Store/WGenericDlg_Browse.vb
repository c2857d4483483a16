' Shows a resizable dialog around a WBrowser so the user can pick a row, optionally limited to a
' target element type and starting from a root element. The browser's selection events decide
' whether the first button is enabled, and a disconnection closes the dialog as Cancel. After
' closing, callers read the chosen element id and component list definition from the browser.
' Window names are passed on to the browser when registering and cleared on close.
Imports IXTETO.general

Namespace Store
Friend Class WGenericDlg_Browse
    Inherits WGenericDlg_SafeFromGarbageCollection

    Private m_eiidRoot As Element.CEIID
    Private WithEvents m_UserControlRequestor As New UI_General.CUserControlRequestor
    Private m_etTarget As Element.CElementType
    Private WithEvents c_browser As WBrowser

#Region "methods overrides"
    ''' <summary>
    ''' The base close runs first, then both window names are unregistered and the browser's node
    ''' tree is cleared.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        'unregister from primary window and close children
        MyBase.OnClosed(e)
        ClearWinName()
        Me.c_browser.ClearNodeTree()
    End Sub
    Friend Overrides Sub SetWinName(ByVal sWinName As String)
        'set name for this window and primary window and register this win
        MyBase.SetWinName(sWinName)
        ' The browser is registered under a derived name, so "Pick" becomes "Pick.browser".
        Me.c_browser.SetWinName(sWinName & ".browser")
    End Sub
    Friend Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        Me.c_browser.ClearWinName()
    End Sub
#End Region


    Public Sub New(ByVal store As CStore, ByVal etTarget As Element.CElementType, ByVal sWinName As String, Optional ByVal eiidRoot As Element.CEIID = Nothing)
        MyBase.New(store)

        gAssert(Not store Is Nothing, "")
        Me.m_store = store
        ' The browser must be created before SetWinName runs at the end, because the override
        ' names the browser too.
        Me.m_eiidRoot = eiidRoot
        Me.m_etTarget = etTarget

        '-------------------------- create browser
        Me.c_browser = New WBrowser(store, eiidRoot, etTarget)

        '----------------------------------------- set window properties
        'set browser size / position attributes
        Me.SetPanel(Me.c_browser, UI_General.EAutoPosition.Fill)

        'set name and hint
        Dim sHint As String
        Dim sName As String
        If Not etTarget Is Nothing Then
            sName = "Select row : " & etTarget.p_sName
        Else
            sName = "Select any row"
        End If
        sHint = "Browse around using the plus and minus signs until you find the row you are looking for.  Then click on the row to select it and hit OK."
        Me.SetNameAndHint(sName, sHint)

        'set buttons
        Me.SetButtons(UI_Page.EButtons.OK, _
                        UI_Page.EButtons.Cancel, _
                        UI_Page.EButtons.Hide)
        ' Starts with the first button disabled; the selection handler enables it only while the
        ' browser reports the selection as returnable.
        Me.SetButtonEnableState(False, True, False, False)

        'set size 
        Me.SetDlgSizeAndPosition(500, 500, UI_General.ESizingPolicy.Resisable, 0, -1)

        'register window
        Me.SetWinName(sWinName)
    End Sub


    Private Sub c_browser_Event_Disconnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_browser.Event_Disconnected
        ' A lost connection ends the dialog as if the user had cancelled.
        Me.CloseWithResult(UI_General.EGenericDlgResult.Cancel)
    End Sub

    Private Sub c_browser_Event_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_browser.Event_SelectionChanged
        Me.SetButtonEnableState(Me.c_browser.p_bIsCurrentSelectionRefurnable, True, False, False)
    End Sub

    Public ReadOnly Property p_eiidSelected() As Element.CEIID
        Get
            ' Read live from the browser, so it reflects whatever is selected at the time of the
            ' call.
            Return Me.c_browser.p_eiidAparantSelection
        End Get
    End Property

    Public ReadOnly Property p_rcldSelected() As CRecursiveCompListDef
        Get
            Return Me.c_browser.m_rcldSelected
        End Get
    End Property

    Protected Overrides Function Event_OK() As UI_General.EEventBtnResult
        Return MyBase.Event_OK()
    End Function
End Class
End Namespace
