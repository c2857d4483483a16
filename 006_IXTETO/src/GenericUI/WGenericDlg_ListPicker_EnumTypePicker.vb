' Lists every enum type in the given data dictionary by name and maps the picked name back to its
' enum type through the same dictionary; unlike the element-type picker, nothing is filtered out.
Imports IXTETO.General
Imports IXTETO.Element
Imports IXTETO.Store

Namespace GenericUI
Friend Class WGenericDlg_ListPicker_EnumTypePicker
	Inherits WGenericDlg_ListPicker

    Private m_dd As CDataDictionary

    Public Sub New(ByVal store As CStore, ByVal dd As CDataDictionary)
        MyBase.New(store, "Select a row type to create.", "")
        m_dd = dd

        Dim et As CEnumType
        For Each et In dd.p_zEnumTypes
            AddItem(et.m_sName)
        Next
    End Sub

    Public ReadOnly Property p_entSelected As CEnumType
        Get
            Dim sSelected As String = CStr(p_Selected)
            ' Nothing here means no entry was picked.
            If sSelected IsNot Nothing Then
                Return m_dd(sSelected)
            End If
            Return Nothing
        End Get
    End Property
End Class
End Namespace
