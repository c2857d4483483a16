' Runs a list box with Edit, Delete and New buttons and reports what the user does to its owner.
' Changing the selection raises Event_SelectionChanged and enables Edit and Delete only while an
' item is selected. Delete works locally: it moves the item into m_zDeletedItems and raises no
' event. Edit and New raise Event_ListManager. For New, the handler's m_item is inserted at the
' current selection.
Namespace UI_General
   Partial Friend Class WListManager

      '******************************************************************************************
      Friend Event Event_SelectionChanged As IXTETO.general.EventType_NoArgs
      Friend Event Event_ListManager As EventType_ListManager
      ''' <summary>
      ''' Holds removed items in removal order; nothing in this class ever clears it.
      ''' </summary>
      Friend m_zDeletedItems As New Collection

   Public Sub New()
      InitializeComponent()
   End Sub

   ''' <summary>
   ''' Chains to the parameterless constructor first so the controls exist before they are
   ''' configured. Edit and Delete stay disabled until a selection exists, whatever the visibility
   ''' flags say.
   ''' </summary>
   Public Sub New(ByVal bEdit As Boolean, ByVal bDelete As Boolean, ByVal bNew As Boolean)
      Me.New()
      c_btnEdit.Enabled = False
      c_btnDelete.Enabled = False
      c_btnEdit.Visible = bEdit
      c_btnDelete.Visible = bDelete
      c_btnNew.Visible = bNew
   End Sub

   ''' <summary>
   ''' Copies the items in display order into a new Collection on every read.
   ''' </summary>
   Friend ReadOnly Property p_zItems() As Collection
      Get
         Dim z As New Collection
         Dim item As Object
         For Each item In c_listbox.Items
            z.Add(item)
         Next item
         Return z
      End Get
   End Property

   Protected Sub OnListManager(ByVal e As CEventArgs_ListManager)
      RaiseEvent Event_ListManager(Me, e)
   End Sub

   Protected Sub OnSelectionChanged(ByVal e As System.EventArgs)
      RaiseEvent Event_SelectionChanged(Me, e)
   End Sub

   '**************************************************************************************************************
   '* When the user changes the highlight, change the instructions
   '*
   '**************************************************************************************************************
   Private Sub c_listbox_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_listbox.SelectedValueChanged
      ' Listeners are notified before the buttons are updated below.
      OnSelectionChanged(e)

      If c_listbox.SelectedItem Is Nothing Then
         c_btnEdit.Enabled = False
         c_btnDelete.Enabled = False
      Else
         c_btnEdit.Enabled = True
         c_btnDelete.Enabled = True
      End If
   End Sub

   '**************************************************************************************************************
   '* Delete an item
   '*
   '**************************************************************************************************************
   Private Sub c_btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnDelete.Click
      ' The assert states the precondition; the If still guards release runs where the assert may
      ' not stop execution.
      IXTETO.general.gAssert(c_listbox.SelectedItem IsNot Nothing, "")
      If Not c_listbox.SelectedItem Is Nothing Then
         'if there is an object selected and its not the empty one
         Dim item As Object = c_listbox.SelectedItem
         c_listbox.Items.Remove(item)
         ' No event reports the deletion; owners find it through m_zDeletedItems.
         m_zDeletedItems.Add(item)
      End If
   End Sub

   '**************************************************************************************************************
   '* edit item
   '*
   '**************************************************************************************************************
   Private Sub c_btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnEdit.Click
      IXTETO.general.gAssert(c_listbox.SelectedItem IsNot Nothing, "")
      If Not c_listbox.SelectedItem Is Nothing Then
         'if there is an object selected and its not the empty one
         OnListManager(New CEventArgs_ListManager(c_listbox.SelectedItem, EListManager_Event.Edit))
      End If
   End Sub

   '**************************************************************************************************************
   '* Creates a new box and starts to edit it.
   '*
   '**************************************************************************************************************
   Private Sub c_btnNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnNew.Click
      ' m_item starts as Nothing; if no handler sets it, the click adds nothing.
      Dim arg As New CEventArgs_ListManager(Nothing, EListManager_Event.Create)
      OnListManager(arg)
      If arg.m_item IsNot Nothing Then
         ' Inserts before the selected row, so with index 2 selected the new item takes index 2
         ' and the old one moves to 3. With no selection, SelectedIndex is -1 and is clamped to 0,
         ' so the new item goes to the top.
         Dim i As Int32 = c_listbox.SelectedIndex
         If i < 0 Then
            i = 0
         End If
         'Insert one before the
         c_listbox.Items.Insert(i, arg.m_item)
      End If
   End Sub

   End Class
End Namespace
