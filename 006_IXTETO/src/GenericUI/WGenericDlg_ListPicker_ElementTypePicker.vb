' Lets the user pick an element type by name from a list dialog: the constructor fills the list
' from the data dictionary and sets a window name, OnClosed clears that name, and p_etSelected
' maps the chosen name back to its type.
Imports IXTETO.Element
Imports IXTETO.Store

Namespace GenericUI
Friend Class WGenericDlg_ListPicker_ElementTypePicker
	Inherits WGenericDlg_ListPicker

    Private m_dd As CDataDictionary

    Public Sub New(ByVal store As CStore, ByVal dd As CDataDictionary, ByVal sWinName As String)
        MyBase.New( store, "Select a row type to create.", "")
		m_dd = dd

        Dim et As CElementType
        Dim dictEnum As System.Collections.IDictionaryEnumerator = dd.m_zTypes.GetEnumerator()
        While dictEnum.MoveNext()
            et = CType(dictEnum.Current, CElementType)
            ' Types tagged as hidden or as system are left out, so they cannot be picked here.
            If Not et.IsTag("Tag_HiddenElementType") And Not et.IsTag("Tag_System") Then
                AddItem(et.m_sName)
            End If
        End While
        AddHelpLink(UI_Help.modHelp.k_linkdescHelpLink_Table_Intro)
		SetWinName(sWinName)
	End Sub

	Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
		MyBase.OnClosed(e)
		ClearWinName()
	End Sub

    Public ReadOnly Property p_etSelected As CElementType
        Get
            Dim sSelected As String = CStr(p_Selected)
            ' No selection gives Nothing; otherwise the name is looked up in the dictionary kept
            ' from the constructor.
            If sSelected IsNot Nothing Then
                Return m_dd.GetElementType(sSelected)
            End If
            Return Nothing
        End Get
    End Property
End Class
End Namespace
