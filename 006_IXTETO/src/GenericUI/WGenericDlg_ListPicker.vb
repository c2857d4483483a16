' Wraps a WListPicker in a generic dialog whose panel it fills, with OK, Cancel and Hide buttons
' and with the dialog's own name and hint lines hidden. Callers fill the list through AddItem and
' read the choice back through p_Selected. The selection-changed handler keeps the first button
' enable flag in step with whether anything is selected.
Imports System

Imports IXTETO.UI_DataDesign
Imports IXTETO.GenericUI
Imports IXTETO.Element
Imports IXTETO.UI_Page
Imports IXTETO.UI_General
Imports IXTETO.general
Imports IXTETO.Store
Imports IXTETO.Act_Shared
Imports IXTETO.CodeTree

Namespace GenericUI
Class WGenericDlg_ListPicker
	Inherits WGenericDlg_SafeFromGarbageCollection
	
	'RelTarget,
	'RelSource
	'	CODE TREE
	
	
	Protected WithEvents c_ListPicker As WListPicker
	
	
	
	''' <summary>
	''' Forwards the window name to the embedded picker with a '.types' suffix, so the picker must
	''' already exist when this is called.
	''' </summary>
	Friend Overrides Sub SetWinName( _
	ByVal sWinName As String)
		
		MyBase.SetWinName(sWinName)
		
		c_ListPicker.SetWinName(sWinName & ".types")
		
	End Sub
	Friend Overrides Sub ClearWinName()
		
		MyBase.ClearWinName()
		
		c_ListPicker.ClearWinName()
		
	End Sub
	
	'RelTarget,
	'RelSource
	'	GENERAL
	Public ReadOnly Property p_RowType() As ERowType
		Get
			Return c_ListPicker.p_RowType
		End Get
	End Property
	
	
	Public ReadOnly Property p_sNew() As String
		Get
			Return c_ListPicker.p_sNew
		End Get
	End Property
	
	
	
	
	'DataTypes,
	'Create,
	'RelTarget,
	'RelSource
	'	CONSTRUCTOR
	Public Sub New( _
	ByVal store As CStore, _
	ByVal sName As String, _
	ByVal sHint As String)
		MyBase.New(store)
		
		Me.p_IsHintVisible = False
		Me.p_IsNameVisible = False
		
		c_ListPicker = New WListPicker()
		Me.SetPanel(c_ListPicker, EAutoPosition.Fill)
		
		Me.SetButtons(EButtons.OK, EButtons.Cancel, EButtons.Hide)
		Me.SetButtonEnableState(True, True, False, False)
		
		Me.SetNameAndHint(sName, sHint)
		
		Me.SetDlgSizeAndPosition(450, 350, ESizingPolicy.Resisable, 0, -1)
		
	End Sub
	
	
	
	
	'Create
	'	Lists
	
	
	
	'DataTypes,
	'RelSource
	Friend ReadOnly Property p_Selected() As Object
		Get
			Return c_ListPicker.c_lbList.SelectedItem
		End Get
	End Property
	
	
	'RelTarget
	Friend Sub AddItem( _
	ByVal item As Object)
		
		c_ListPicker.c_lbList.Items.Add(item)
		
	End Sub
	'Create
	'	Event Handlers
	
	
	'RelTarget
	Private Sub c_TypePicker_Event_SelectionChanged( _
	ByVal sender As Object, _
	ByVal e As System.EventArgs) Handles c_ListPicker.Event_SelectionChanged
		
		' Only the first enable flag follows the selection and turns off when no item is selected;
		' the second flag stays on.
		Me.SetButtonEnableState(Not (Me.p_Selected Is Nothing), True, False, False)
		
	End Sub
	
End Class
End Namespace
