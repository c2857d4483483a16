Option Strict On
Option Explicit On
''' <summary>
''' Pops up a modal dialogue to allow the user to input database tcp/ip locators.
''' </summary>
''' <remarks>
''' The Generic Dialogue form is a model in which OK and CANCEL are at the disposal of the System Developper 
''' to perform decisions to execute postprocessing of the action. On the top of it, a prompt label and a 
''' memo fieldreferred to as name and hint are dedicated to combine context making -this supports the 
''' interface with assistance and translation tools.
''' </remarks>
Friend Class WGenericDlg_DatabaseBrowser
  Inherits IXTETO.Store.WGenericDlg_SafeFromGarbageCollection

#Region "Members and WindowsName Overides for inheriting classes"
  Private WithEvents c_DatabaseBrowser As WDatabaseBrowser

  Public ReadOnly Property p_sDatabaseName() As String
    Get
      Return c_DatabaseBrowser.p_sName
    End Get
  End Property

  Friend Overrides Sub SetWinName(ByVal sWinName As String)
    MyBase.SetWinName(sWinName)
    c_DatabaseBrowser.SetWinName(sWinName & ".Browser")
  End Sub
  Friend Overrides Sub ClearWinName()
    MyBase.ClearWinName()
    c_DatabaseBrowser.ClearWinName()
  End Sub

#End Region
#Region "Constructor"
  Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
    MyBase.OnClosed(e)
    ' Runs after the base close handling, and also clears the browser's ".Browser" name.
    ClearWinName()
  End Sub
  Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
    MyBase.OnClosing(e)
    ' Runs while the form is still closing, so the browser's connection is dropped however the
    ' dialog ends: OK, Cancel or the close box.
    c_DatabaseBrowser.EnsureDisconnected("")
  End Sub
  Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal sTitle As String, ByVal DbLocator As CDbLocator)
    MyBase.New(store)

    'Construct the Page

    c_DatabaseBrowser = New WDatabaseBrowser(store)

    ' Must come after c_DatabaseBrowser is created, because the override also names the browser,
    ' here as "DatabaseBrowser.Browser".
    SetWinName("DatabaseBrowser")

    SetNameAndHint("TCP/IP Connection to a Database.", "")

    p_IsHintVisible = False
    p_IsNameVisible = False
    SetButtonPackage(IXTETO.UI_Page.EButtonPackage.OKCancel)
    ' OK is enabled only while the browser reports p_bIsLoaded. The settings-changed handler
    ' repeats this call so the button keeps tracking that state.
    SetButtonEnableState(c_DatabaseBrowser.p_bIsLoaded, True, False, False)
    SetPanel(c_DatabaseBrowser, IXTETO.UI_General.EAutoPosition.Centre)
    SetDlgSizeAndPosition(420, 620, IXTETO.UI_General.ESizingPolicy.FixedSize, 0, -1)
  End Sub

#End Region
#Region "Properties"
  Public Property p_DbLocator() As CDbLocator
    Get
      ' With no browser, the locator reads as Nothing and writes are ignored. p_GrandPath
      ' behaves the same way.
      If c_DatabaseBrowser IsNot Nothing Then
        Return c_DatabaseBrowser.p_DbLocator
      End If
      Return Nothing
    End Get
    Set(ByVal value As CDbLocator)
      If c_DatabaseBrowser IsNot Nothing Then
        c_DatabaseBrowser.p_DbLocator = value
      End If
    End Set
  End Property
  Public Property p_GrandPath() As IXTETO.Storage.CGrandPath
    Get
      If c_DatabaseBrowser IsNot Nothing Then
        Return c_DatabaseBrowser.p_GrandPath
      End If
      Return Nothing
    End Get
    Set(ByVal value As IXTETO.Storage.CGrandPath)
      If c_DatabaseBrowser IsNot Nothing Then
        c_DatabaseBrowser.p_GrandPath = value
      End If
    End Set
  End Property

#End Region
#Region "Buttons"
  Protected Overrides Function Event_OK() As IXTETO.UI_General.EEventBtnResult
    Return MyBase.Event_OK()
  End Function

#End Region
#Region "Unsubscribe"
  Public Sub AddPreviousSuccesfullDbLocator(ByVal DbLocator As CDbLocator)
    ' Records the locator given by the caller.
    c_DatabaseBrowser.UpdatePreviousDbLocators(DbLocator)
  End Sub
#End Region

  Private Sub c_DatabaseBrowser_Event_NameDoubleClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_DatabaseBrowser.Event_NameDoubleClicked
    ' Double-clicking a name acts the same as pressing OK.
    DoOkClicked()
  End Sub

  Private Sub c_DatabaseBrowser_Event_SettingsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_DatabaseBrowser.Event_SettingsChanged
    SetButtonEnableState(c_DatabaseBrowser.p_bIsLoaded, True, False, False)
  End Sub

End Class
