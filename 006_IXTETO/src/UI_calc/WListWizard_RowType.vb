' Lets the user pick one element type from a drop-down list inside a wizard page. The constructor
' fills the list from the store's data dictionary, leaving out types tagged as system or
' non-listable, sorted by name, and then selects a prompt entry. Callers read or set the choice
' through p_odSelected or SetRowType. Every selection change is reported to the owning wizard so
' it can re-evaluate its enabling state.
Option Strict On
Option Explicit On

Imports ixteto.calc
Imports ixteto.Element
Imports ixteto.general
Imports ixteto.Store
Imports System.Windows.Forms
Imports ixteto.UI_General
Imports ixteto.UI_help

Namespace UI_calc
Friend Class WListWizard_RowType
	Inherits UI_Page.CMargined
	''' <summary>
	''' Combo item wrapping one object definition; its text is the definition's name, or a prompt
	''' when it holds none, and it sorts by that name.
	''' </summary>
	Private Class CRowType
		Implements IComparable
        Public Sub New(ByVal od As IObjDef)
            m_od = od
        End Sub
        Public m_od As calc.IObjDef
        Public Overrides Function ToString() As String
            If m_od IsNot Nothing Then
                Return m_od.p_sName
            Else
                Return "Please select one."
            End If
        End Function
		Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
			If modGeneral.IsType(obj, GetType(CRowType)) Then
				Return String.Compare(Me.m_od.p_sName, DirectCast(obj, CRowType).m_od.p_sName)
			End If
		End Function
	End Class
	''' <summary>
	''' Each child's window name is this page's name plus a fixed suffix, for example "W" gives
	''' "W.cbRowType".
	''' </summary>
	Public Overrides Sub SetWinName(ByVal sWinName As String)
		MyBase.SetWinName(sWinName)
		c_gbRotType.SetWinName(sWinName & ".gbRotType")
		c_lblTitle.SetWinName(sWinName & ".lblTitle")
		Label1.SetWinName(sWinName & ".Label1")
		c_cbRowType.SetWinName(sWinName & ".cbRowType")
	End Sub
	Public Overrides Sub ClearWinName()
		MyBase.ClearWinName()
		c_gbRotType.ClearWinName()
		c_lblTitle.ClearWinName()
		Label1.ClearWinName()
		c_cbRowType.ClearWinName()
	End Sub


	''' <summary>
	''' Selects the first listed type whose id matches; when nothing matches, the current selection
	''' stays as it was.
	''' </summary>
	Public Sub SetRowType(ByVal uidListType As Long)
		For Each tp As CRowType In c_cbRowType.Items.Itterator
			If tp.m_od IsNot Nothing AndAlso tp.m_od.p_id = uidListType Then
				c_cbRowType.SelectedItem = tp
				Exit For
			End If
		Next
	End Sub

    ''' <summary>
    ''' Owning wizard, told about every selection change.
    ''' </summary>
    Private m_wiz As WGenericDlg_Wizard_ListExp
    Public Sub New(ByVal store As CStore, ByVal env As IEnv, ByVal wiz As WGenericDlg_Wizard_ListExp)
        ' This call is required by the Windows Form Designer.
        m_wiz = wiz
        m_store = store
        InitializeComponent()
        MyInitializeControls()

        Dim re As New Collection 'Row for comparison are ordered by name so we need 2 passes, 1st to puth them into the collection and 2nd to extract to array for sort operation 
        ' Only types carrying neither tag are collected; they are then copied to an array so
        ' Array.Sort can order them by name before they are added.
        For Each dt As CElementType In store.m_dbs.m_DataDictionary.m_zTypes
            '' List type =    all types except hidden ones and the SYsten ones
            If dt.IsTag("Tag_System") = False AndAlso dt.IsTag("Tag_NonListable") = False Then
                re.Add(New CRowType(dt))
            End If
        Next
        If re.Count > 0 Then
            Dim fila(re.Count - 1) As CRowType
            Dim i As Integer = 0
            For Each tp As CRowType In re
                fila(i) = tp
                i += 1
            Next
            Array.Sort(fila)
            For i = 0 To re.Count - 1
                c_cbRowType.Items.Add(fila(i))
            Next
        End If
        c_cbRowType.p_bIsTextEditable = False
        ' Starts on a prompt entry with no definition, shown as "Please select one.".
        c_cbRowType.SelectedItem = New CRowType(Nothing)
    End Sub
    Public Sub MyInitializeControls()
        c_cbRowType.Dock = DockStyle.Fill
        c_cbRowType.Location = New System.Drawing.Point(3, 19)
        c_cbRowType.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        c_cbRowType.Name = "c_cbRowType"
        c_cbRowType.Size = New System.Drawing.Size(282, 24)
        c_cbRowType.TabIndex = 0
        c_gbRotType.Controls.Add(c_cbRowType)
        Controls.Add(New CHelpBtn(m_store, k_linkdescListWizard_RowType_Only, Width - 16, c_lblTitle, EPosFlags.None))
    End Sub
    ''' <summary>
    ''' The getter returns Nothing when nothing is selected; the setter matches by reference, so a
    ''' different object with the same id selects nothing.
    ''' </summary>
    Public Overloads Property p_odSelected() As calc.IObjDef
        Get
            Dim tp As CRowType = DirectCast(c_cbRowType.SelectedItem, CRowType)
            If tp IsNot Nothing Then Return tp.m_od
        End Get
        Set(ByVal Value As calc.IObjDef)
            For Each tp As CRowType In c_cbRowType.Items.Itterator
                If tp.m_od Is Value Then c_cbRowType.SelectedItem = tp
            Next
        End Set
    End Property
    ''' <summary>
    ''' The wizard is optional here; with none set, changes are simply not reported.
    ''' </summary>
    Private Sub c_cbRowType_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbRowType.SelectedValueChanged
        If m_wiz IsNot Nothing Then m_wiz.Event_EnablingInvallidated()
    End Sub
End Class
End Namespace
