' Declares the event arguments that carry an item, an event kind and a result, and a dialog that
' hosts a WListManager panel. Edit and New requests from the panel go out to this dialog's own
' subscribers through OnListManager. Afterwards the dialog checks m_result and closes itself with
' that result if a handler changed it from OK. Callers fill the list with ClearItems and AddItem
' and read it back after closing. p_zItems returns a fresh copy, while p_zDeletedItems returns the
' panel's own collection of removed items.
Option Explicit On 
Option Strict On

Namespace UI_General

   ''' <summary>
   ''' Passed by reference to every handler. For a Create request, the handler supplies the new
   ''' object by setting m_item, and it may set m_result to close the dialog.
   ''' </summary>
   Friend Class CEventArgs_ListManager
      Inherits System.EventArgs
      Friend m_item As Object
      Friend m_ListManager_Event As EListManager_Event
      ''' <summary>
      ''' OK means "stay open"; any other value makes the dialog close with that result once
      ''' handlers return.
      ''' </summary>
      Friend m_result As EGenericDlgResult = EGenericDlgResult.OK
      Public Sub New(ByVal item As Object, ByVal ListManager_Event As EListManager_Event)
         m_item = item
         m_ListManager_Event = ListManager_Event
      End Sub

   End Class

   Friend Class WGenericDlg_ListManager
      Inherits IXTETO.Store.WGenericDlg_SafeFromGarbageCollection

      Friend Event Event_ListManager As EventType_ListManager

      '******************************************************************************************
      '* Main
      '*
      '******************************************************************************************
      Protected WithEvents c_ListManager As WListManager

      '******************************************************************************************
      '* Clears all the stuff (the one beside buttons)
      '*
      '******************************************************************************************
      Public Sub ClearItems()
         c_ListManager.c_listbox.SelectedItem = Nothing  'clear off this field at the same time, otherwise a dangling reference...
         c_ListManager.c_listbox.Items.Clear()

      End Sub
      '******************************************************************************************
      '* Add an Item to the list
      '*
      '******************************************************************************************
      Public Sub AddItem(ByVal item As Object)
         Call c_ListManager.c_listbox.Items.Add(item)
      End Sub

      '******************************************************************************************
      '* Constructor
      '*
      '******************************************************************************************
      Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal sName As String, ByVal sHint As String, _
                     ByVal bEdit As Boolean, ByVal bDelete As Boolean, ByVal bNew As Boolean)

         MyBase.New(store)

         ' The three flags only control whether the Edit, Delete and New buttons are visible
         ' inside the panel.
         c_ListManager = New WListManager(bEdit, bDelete, bNew)

         Call SetPanel(c_ListManager, EAutoPosition.Fill)

         Call SetButtons(UI_Page.EButtons.OK, UI_Page.EButtons.Cancel, UI_Page.EButtons.Hide)

         Call SetButtonEnableState(True, True, False, False)

         Call SetNameAndHint(sName, sHint)

      End Sub


      '******************************************************************************************
      '* Returns all the items
      '*
      '******************************************************************************************
      Public ReadOnly Property p_zItems() As Collection
         Get
            ' Built anew on each read, so adding to or removing from the returned Collection does
            ' not change the list box.
            Return c_ListManager.p_zItems
         End Get
      End Property
      Public ReadOnly Property p_zDeletedItems() As Collection
         Get
            ' Not a copy: this is the panel's live collection. It grows with every Delete click,
            ' and ClearItems does not empty it.
            Return c_ListManager.m_zDeletedItems
         End Get
      End Property
      '******************************************************************************************
      '* We should close if this button is pressed
      '*
      '******************************************************************************************
      Private Sub c_ListManager_Event_ListManager(ByVal sender As Object, ByVal e As CEventArgs_ListManager) Handles c_ListManager.Event_ListManager
         ' Subscribers run first and synchronously, and only then is the result checked. A handler
         ' that sets m_result to Cancel makes CloseWithResult(Cancel) run.
         Call OnListManager(e)
         If e.m_result <> EGenericDlgResult.OK Then
            Call CloseWithResult(e.m_result)
         End If
      End Sub

      ''' <summary>
      ''' A derived dialog can override this to handle requests itself; if it skips the base call,
      ''' outside subscribers are never notified.
      ''' </summary>
      Protected Overridable Sub OnListManager(ByVal e As CEventArgs_ListManager)
         RaiseEvent Event_ListManager(Me, e)
      End Sub

   End Class
End Namespace
