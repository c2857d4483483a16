' Keeps a tab strip in step with the views that the store's global and local display managers hold
' for the current context element type, and adds the Add View and help buttons at its top right.
' Update_try first calls ApplyViewsToDisplay, which compares the sum of the two managers' update
' versions with a cached sum and rebuilds the view tabs only when the two differ. A click on Add
' View runs MakeNewView_Val. It checks write permissions, asks for a name and globality, and hands
' the new view to the store. If a tab with that view's name then exists, it is selected and put
' into view edit mode.
Option Strict On
Option Explicit On

Imports TestScript

Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Element
Imports IXTETO.Reports
Imports IXTETO.UI_Page
Imports IXTETO.GenericUI
Imports IXTETO.UI_User
Imports IXTETO.UI_Clause
Imports IXTETO.UI_General
Imports IXTETO.UI_Commands
Imports IXTETO.UI_Help
Imports IXTETO.Store

Namespace UI_Tabbed
Friend MustInherit Class WTabs_Updatable_Bound
Inherits WTabs_Updatable

Protected WithEvents m_btnNewView As CTriButton
''' <summary>
''' Builds the button's window name from this control's name plus ".btnNewView". It does nothing
''' while the name is empty or before AddViewButton has made the button, which is why both
''' SetWinName and AddViewButton call it.
''' </summary>
Public Sub SetWinName_btnNewView()
If p_sWinName <> "" AndAlso m_btnNewView IsNot Nothing Then _
    m_btnNewView.SetWinName(p_sWinName & ".btnNewView")
End Sub
Public Overrides Sub SetWinName(ByVal sWinName As String)
MyBase.SetWinName(sWinName)
SetWinName_btnNewView()
End Sub
Public Overrides Sub ClearWinName()
MyBase.ClearWinName()
If m_btnNewView IsNot Nothing Then _
    m_btnNewView.ClearWinName()
End Sub

Friend Overrides Function Update_try(ByVal ua As CUpdateArgs) As ETryOpenResult
Update_try = ETryOpenResult.OK
' The views are applied to the tabs before the base update runs, so the base update works over the
' refreshed set of tabs.
If Update_try = ETryOpenResult.OK Then
    ApplyViewsToDisplay()
End If
If Update_try = ETryOpenResult.OK Then _
    Update_try = MyBase.Update_try(ua)
End Function

''' <summary>
''' Returns Nothing here, so AddHelpButton adds no button unless a subclass overrides this. The call
''' comes from this class's constructor, which runs before a subclass's own field initializers and
''' constructor body.
''' </summary>
Public Overridable Function GetHelpButton() As CHelpBtn
Return Nothing
End Function
Protected m_HelpButton As CHelpBtn
Protected m_postionalbleHelpButton As CPositionable
''' <summary>
''' The help button is anchored top right with a zero offset. The positionable is returned so the
''' constructor can keep it.
''' </summary>
Public Function AddHelpButton() As CPositionable
m_HelpButton = GetHelpButton()
If m_HelpButton IsNot Nothing Then
    Controls.Add(m_HelpButton)
    Return AddNewPostionable(New CPositionable(m_HelpButton, EXOrigin.Right, EYOrigin.Top, New Point(0, 0)))
End If
Return Nothing
End Function

Public Function AddViewButton() As CPositionable
'DON'T REMOVE THIS AS THE UnittestUDS starts to fail
m_btnNewView = New CTriButton("Add View", g_fontButtons, g_colorViewButtons, 80, "Add a view to this display.", g_ivgButtons)
m_btnNewView.ForeColor = Drawing.Color.White
m_btnNewView.Height = g_fontButtons.Height + 8
m_btnNewView.p_bTakesFocus = True
SetWinName_btnNewView()
AddViewButton = AddViewButton(m_btnNewView, 0)
End Function
''' <summary>
''' The button is added hidden and stays hidden until SetViewBtnVisibility shows it. It is anchored
''' top right with a zero offset.
''' </summary>
Public Function AddViewButton(ByVal btn As CTriButton, ByRef iRight As Integer) As CPositionable
Controls.Add(btn)
btn.p_bDim = False
btn.Visible = False
AddViewButton = AddNewPostionable(New CPositionable(btn, EXOrigin.Right, EYOrigin.Top, New Point(0, 0)))
End Function
''' <summary>
''' Each button is checked for Nothing, because the help button is absent when GetHelpButton returns
''' Nothing.
''' </summary>
Public Sub SetViewBtnVisibility(ByVal bButtonsVisible As Boolean)
If m_btnNewView IsNot Nothing Then _
    m_btnNewView.Visible = bButtonsVisible
If m_HelpButton IsNot Nothing Then _
    m_HelpButton.Visible = bButtonsVisible
End Sub

Private Sub m_btnNewView_Click(sender As Object, e As EventArgs) Handles m_btnNewView.Click
MakeNewView_Val()
End Sub
Protected Sub MakeNewView_Val()
' Global-view permission is checked without user review. Its only effect is to limit the dialog to
' local views.
Dim bHasGlobalViewPermission As Boolean = m_store.AffirmWritePermissions(EUserPermissions.GlobalViews, CStore.EReviewWithUser.No)
If m_store.AffirmWritePermissions(EUserPermissions.none, CStore.EReviewWithUser.Yes) Then ' see if the storeview is read_only.
    ' The blank view is made before the dialog is shown. If it comes back as Nothing, no dialog
    ' appears.
    Dim cv As GenericUI.CView = WPage_Paras_Element.MakeBlankView(m_store, p_etContext, Nothing, -1000)
    If cv IsNot Nothing Then
        SetFeedBackFlag(FBrabeVikFeatureFlags.CreateNewView)
        Using dlg As New WGenericDlg_NewView(m_store, New Collection, "")
        If Not bHasGlobalViewPermission Then
            dlg.p_Globality = EGlobality.Local
            dlg.DisableGlobalitySelection()
        End If
        dlg.ShowDialog(FindForm)
        If dlg.p_Result = EGenericDlgResult.OK Then
            ' After OK, the subclass parts and the auto-recalc choice are added to the blank view,
            ' which gives the carrier that then receives the name and globality.
            Dim cvc As IXTETO.Reports.CViewCarrier = WSheet.AddSubClassBitsToView(cv, dlg.p_bAutoRecalc, -10000L)
            gAssert(cvc IsNot Nothing, "")
            If cvc IsNot Nothing Then
                cvc.m_sName = dlg.p_sViewName
                cvc.m_Globality = dlg.p_Globality
                Dim eOpenResult As EOpenResult
                Dim sErrorMessage As String = ""

                ' The store may fill sErrorMessage. That message is shown further down whatever
                ' the result.
                eOpenResult = m_store.AddNewViewToDisplayManagement_Val_Att(cvc, p_etContext, cvc.m_Globality, sErrorMessage)
                If eOpenResult = EOpenResult.OK Then
                    ' The tab is looked up by the view's name. The DirectCast expects that tab's
                    ' control to be a WTabUp_Page_View.
                    Dim tab As IXTETO.UI_Tabbed.WTab = FindTabByViewName(cvc.m_sName)
                    If tab IsNot Nothing Then
                        SelectTab(tab.p_sKey)
                        With DirectCast(tab.p_control, WTabUp_Page_View)
                            .SetViewEditMode(EViewEditMode.Yes)
                            .SetUnsavedChanges(EUnsavedChanges.Yes)
                        End With
                    End If
                End If
                If sErrorMessage <> "" Then MyMsgBox(m_store, Nothing, sErrorMessage, MsgBoxStyle.OkOnly, "Error creating new view.", Nothing)
            End If
        End If
        End Using
    End If
End If
End Sub

''' <summary>
''' Holds the combined version that was in effect at the last rebuild, and -1 before any rebuild.
''' </summary>
Private m_iCachedCombinedViewVersion As Int32 = -1
Protected m_colorTabFadeTop As Color = Color.White
Protected m_colorTabFadeBot As Color = Color.FromArgb(255, 220, 220, 255)
''' <summary>
''' Each display manager is fetched once per globality and then kept. A Nothing result is fetched
''' again on the next call.
''' </summary>
Protected m_dmBoundLocal As CDisplayManager
Protected m_dmBoundGlobal As CDisplayManager
Public Sub ApplyViewsToDisplay()
If p_etContext IsNot Nothing Then
    If m_dmBoundLocal Is Nothing Then _
        m_dmBoundLocal = m_store.GetDisplayManager(p_etContext, EGlobality.Local)
    If m_dmBoundGlobal Is Nothing Then _
        m_dmBoundGlobal = m_store.GetDisplayManager(p_etContext, EGlobality.Global)

    ' For example, a global version of 3 and a local version of 5 give 8. Tabs are rebuilt only if
    ' the cached value is not 8.
    Dim iCombinedViewVersion As Int32 = 0
    If Not m_dmBoundGlobal Is Nothing Then _
        iCombinedViewVersion += m_dmBoundGlobal.p_UpdateVerion
    If Not m_dmBoundLocal Is Nothing Then _
        iCombinedViewVersion += m_dmBoundLocal.p_UpdateVerion
    If m_iCachedCombinedViewVersion <> iCombinedViewVersion Then
        ' Views are keyed by the unique ID of their view element. The IDs must be distinct across
        ' both managers, because Collection.Add throws on a repeated key.
        Dim zTabsGatheredOrDeleted As New Collection
        Dim zTabsGathered As New Collection
        Dim zStVws As Collection
        If m_dmBoundGlobal IsNot Nothing Then
            zStVws = m_dmBoundGlobal.GetViews
            For Each vw As CViewCarrier_eiid In zStVws
                zTabsGathered.Add(vw, vw.m_eiidView.p_iUniqueID.ToString)
            Next
        End If
        If m_dmBoundLocal IsNot Nothing Then
            zStVws = m_dmBoundLocal.GetViews
            For Each vw As CViewCarrier_eiid In zStVws
                zTabsGathered.Add(vw, vw.m_eiidView.p_iUniqueID.ToString)
            Next
        End If

        Dim zNeededTabs As New Collection
        ' A view tab is dropped when its view element is unoccupied or no longer listed. Otherwise
        ' its key is taken out of zTabsGathered, which leaves only the views that still need a
        ' tab. For example, tabs for views 7 and 9 against listed views 9 and 12 remove tab 7,
        ' keep tab 9 and add a tab for 12.
        For Each tab As WTab In p_zTabs
            If IsType(tab.p_control, GetType(WTabUp_Page_View)) Then
                Dim tup As WTabUp_Page_View = DirectCast(tab.p_control, WTabUp_Page_View)
                Dim sEiid_View As String = tup.p_eiidView.p_iUniqueID.ToString
                If Not IsEiidOccupied(tup.p_eiidView) Then
                    zTabsGatheredOrDeleted.Add(tab)
                Else
                    If Not zTabsGathered.Contains(sEiid_View) Then
                        zTabsGatheredOrDeleted.Add(tab)
                    Else
                        zTabsGathered.Remove(sEiid_View)
                    End If
                End If
            End If
        Next
        ' Tabs are removed after the scan, so p_zTabs is not changed while it is being enumerated.
        For Each tab As WTab In zTabsGatheredOrDeleted
            RemoveTab(tab, WTabs.EWithTearDown.Yes)
        Next
        For Each stvw As CViewCarrier_eiid In zTabsGathered
            If stvw.m_sName <> "***@@@***" Then
                Dim tup As New WTabUp_Page_View(m_store, m_env, p_etContext, stvw, m_ViewEditMode)

                tup.Font = g_fontTabs
                If p_eiidContext IsNot Nothing Then _
                    tup.SetContext(p_eiidContext)

                ' Revealed events are suspended only around AddTabWithKey. The tab's key is the
                ' view's unique ID string.
                p_bSuspendRevealedEvent = True
                Dim Tab As WTab = AddTabWithKey(tup, stvw.m_sName, stvw.m_eiidView.p_iUniqueID.ToString, Nothing)
                Tab.SetColorMode(m_colorTabFadeTop, m_colorTabFadeBot)
                p_bSuspendRevealedEvent = False
            End If
        Next
        ' The cache is updated only after a rebuild, so the next call with the same sum does
        ' nothing.
        m_iCachedCombinedViewVersion = iCombinedViewVersion
    End If
End If
End Sub

Public Sub New(ByVal store As CStore, ByVal env As IEnv)
MyBase.New(store, env)
' Runs after the base constructor, so an overriding GetHelpButton can use the store.
Me.m_postionalbleHelpButton = AddHelpButton()
End Sub
End Class
End Namespace
