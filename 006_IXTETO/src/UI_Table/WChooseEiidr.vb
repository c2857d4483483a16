' Shows the objects of a calc.ZObj in a list box and reports the user's choice. SetList wraps each
' object in a CObjDisplay, so the list shows p_sInstanceTitle while still holding the object, and
' p_objSelected unwraps the current selection again. A change of selection copies the shown title
' into the c_lblSelected label and raises Event_SelectionChanged. A double-click raises
' Event_SelectionDoubleClicked.
Imports IXTETO.General

Namespace UI_Table
    Partial Friend Class WChooseEiidr

        Public Event Event_SelectionDoubleClicked As EventType_NoArgs
        Public Event Event_SelectionChanged As EventType_NoArgs

        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call

        End Sub
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            ' Child window names are built by appending a fixed suffix to this control's name, so
            ' they stay unique under each parent name.
            c_lbEiids.SetWinName(sWinName & ".c_lbEiids")
            c_lblSelected.SetWinName(sWinName & ".c_lblSelected")
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_lbEiids.ClearWinName()
            c_lblSelected.ClearWinName()
        End Sub

        Public Overridable Sub OnSelectionChanged()
            RaiseEvent Event_SelectionChanged(Me, New System.EventArgs)
        End Sub

        Public Overridable Sub OnSelectionDoubleClicked()
            RaiseEvent Event_SelectionDoubleClicked(Me, New System.EventArgs)
        End Sub

        Private Sub c_lbEiids_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lbEiids.DoubleClick
            OnSelectionDoubleClicked()
        End Sub

        Private Sub c_lbEiids_Event_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lbEiids.Event_SelectedIndexChanged
            ' SelectedItem is Nothing when nothing is selected, for example after SetList clears
            ' the list, and the label is then emptied.
            If c_lbEiids.SelectedItem IsNot Nothing Then
                c_lblSelected.Text = c_lbEiids.SelectedItem.ToString
            Else
                c_lblSelected.Text = ""
            End If
            OnSelectionChanged()
        End Sub

        Public ReadOnly Property p_objSelected() As calc.IObj
            Get
                If c_lbEiids.SelectedItem IsNot Nothing Then
                    ' DirectCast works because SetList adds only CObjDisplay items, so every item
                    ' in the list is one.
                    Return DirectCast(c_lbEiids.SelectedItem, CObjDisplay).m_obj
                End If
                Return Nothing
            End Get
        End Property

        Public Sub SetList(ByVal zo As calc.ZObj)
            ' Clearing first makes each call replace the list rather than append to it.
            c_lbEiids.items.Clear()
            For Each obj As calc.IObj In zo
                c_lbEiids.items.Add(New CObjDisplay(obj))
            Next
        End Sub

        Public Class CObjDisplay
            Public m_obj As calc.IObj
            Public Overrides Function ToString() As String
                Return m_obj.p_sInstanceTitle
            End Function
            Public Sub New(ByVal obj As calc.IObj)
                m_obj = obj
            End Sub
        End Class

        ''' <summary>
        ''' Clicking the label raises the selection event again even though the selection has not
        ''' changed.
        ''' </summary>
        Private Sub c_lblSelected_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lblSelected.Click
            OnSelectionChanged()
        End Sub

    End Class
End Namespace
