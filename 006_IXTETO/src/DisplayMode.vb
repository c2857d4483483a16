Option Strict On
Option Explicit On
''' <summary>
''' A Compound Control of three Radio Buttons which offers the user to set the display mode of a treeview (or treeview alike class).
''' </summary>
''' <remarks>
''' A display mode class-based indicates the TreeView whether it should show 
''' the content of a List, a Page (of a list), or both.<BR/>
''' All controls hosting a treeview offer a context menu to enable the selection of the treeview content. When clicking on those menus, treeview-related
''' events are raised to indicate the changes to the classes that host the treeview. <BR/>
''' In addition to a context menu, the user (or developper) would be very happy to have a conventional on-screen button to indicate the property.
''' For that purpose, this control has been designed. It is made up of three 'radio button'. We basically intercept the 'click' command to catch
''' the buttons into a 'Click' subroutine. Then we synchronise the three buttons into a property named p_DisplayMode of Enum Type EDisplayMode.<BR/>
''' The add an extra level, we intercept the 'LeavingListMode' stage. This enables us to clean the list-mode extra context menu in CTreeView,
''' which allows the user to export the list to Excel.<BR/><BR/>
''' 
''' All controls (at least, all controls at this levels) holding a treeview can be attributed with a DisplayMode:<BR/>
''' - CTreeBrowser (treeview + property grid + display mode)<BR/>
''' - WDataBaseBrowser (treeview + display mode).
''' </remarks>
Public Class DisplayMode

#Region "Event: LeavingListMode"
  Public Event Event_LeavingListMode As IXTETO.general.EventType_NoArgs
  Protected Overridable Sub OnleavingListMode()
    RaiseEvent Event_LeavingListMode(Me, New System.EventArgs())
  End Sub
#End Region
#Region "p_DisplayMode As EDisplayMode"
  Public Property p_DisplayMode() As EDisplayMode
    Get
      If c_rbLists.Checked Then
        Return EDisplayMode.List
      ElseIf c_rbPages.Checked Then
        Return EDisplayMode.Page
      Else
        ' Any state with neither List nor Page checked reads as All.
        Return EDisplayMode.All
      End If
    End Get
    Set(ByVal MyDisplayMode As EDisplayMode)
      Select Case MyDisplayMode
        Case EDisplayMode.List
          Me.c_rbLists.Checked = True
        Case EDisplayMode.Page
          Me.c_rbPages.Checked = True
        Case EDisplayMode.All
          Me.c_rbCombined.Checked = True
      End Select
      ' Setting the mode from code updates the remembered mode without raising the event. Only
      ' user clicks report leaving List mode.
      m_OldDisplayMode = MyDisplayMode
    End Set
  End Property
#End Region
#Region "RaiseLeavingListModeIfNecessary"
  Private Sub RaiseLeavingListModeIfNecessary()
    ' Fires only on a move out of List. m_OldDisplayMode must still hold the mode from before the
    ' click, so the handlers call this before updating it.
    If m_OldDisplayMode = EDisplayMode.List And p_DisplayMode <> EDisplayMode.List Then
      OnleavingListMode()
    End If
  End Sub
#End Region
#Region "Three Buttons: Click"
  ''' <summary>
  ''' Starts as List even though the designer checks Page. Until p_DisplayMode is set, the first
  ''' user click on Page or Both therefore raises Event_LeavingListMode.
  ''' </summary>
  Private m_OldDisplayMode As EDisplayMode = EDisplayMode.List


  Private Sub c_rbPages_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbPages.Click
    RaiseLeavingListModeIfNecessary()
    Me.m_OldDisplayMode = Me.p_DisplayMode
  End Sub

  Private Sub c_rbCombined_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbCombined.Click
    RaiseLeavingListModeIfNecessary()
    Me.m_OldDisplayMode = Me.p_DisplayMode
  End Sub

  Private Sub c_rbLists_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbLists.Click
    ' Clicking List never raises the event. It only records the new mode.
    Me.m_OldDisplayMode = Me.p_DisplayMode
  End Sub
#End Region
End Class
