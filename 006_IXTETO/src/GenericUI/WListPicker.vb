' Lets the user either pick an existing entry from a list or type a new name. Two radio buttons
' switch which input is enabled. p_RowType and p_sNew report the outcome, and list selection
' changes are forwarded as Event_SelectionChanged.
Imports IXTETO.general
Imports IXTETO.calc.modCalc
Imports IXTETO.UI_General.modStd_Resize
Namespace GenericUI
    Public Class WListPicker
        Event Event_SelectionChanged As EventType_NoArgs

        ''' <summary>
        ''' Returns the typed text trimmed, e.g. "  Sales " gives "Sales", whichever mode is
        ''' selected.
        ''' </summary>
        Public ReadOnly Property p_sNew() As String
            Get
                Return c_tbNew.Text.Trim
            End Get
        End Property
        ''' <summary>
        ''' Each child is named by adding a suffix to this control's name, e.g. "dlg.picker" gives
        ''' "dlg.picker.List".
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            Label1.SetWinName(sWinName + ".Label1")
            c_lbList.SetWinName(sWinName + ".List")
            c_rbNew.SetWinName(sWinName + ".rbNew")
            c_rbExisting.SetWinName(sWinName + ".rbExisting")
            c_tbNew.SetWinName(sWinName + ".tbNew")
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            Label1.ClearWinName()
            c_lbList.ClearWinName()
            c_rbNew.ClearWinName()
            c_rbExisting.ClearWinName()
            c_tbNew.ClearWinName()
        End Sub
        ''' <summary>
        ''' Returns Novel whenever the Existing button is not checked.
        ''' </summary>
        Public ReadOnly Property p_RowType() As ERowType
            Get
                If c_rbExisting.Checked Then
                    Return ERowType.Existing
                End If
                Return ERowType.Novel
            End Get
        End Property
        ''' <summary>
        ''' Starts in Existing mode with the new-name box disabled.
        ''' </summary>
        Public Sub New()
            Me.InitializeComponent()
            Me.c_rbExisting.p_Checked = True
            c_tbNew.Enabled = False
        End Sub

        Private Sub OnSelectionChanged(ByVal e As EventArgs)
            RaiseEvent Event_SelectionChanged(Me, e)
        End Sub
        Private Sub c_lbList_Event_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lbList.Event_SelectedValueChanged
            OnSelectionChanged(New EventArgs)
        End Sub

        ''' <summary>
        ''' Acts only when the button is now checked.
        ''' </summary>
        Private Sub c_rbExisting_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbExisting.Click
            If c_rbExisting.Checked Then
                c_lbList.Enabled = True
                c_tbNew.Enabled = False
            End If

        End Sub

        Private Sub c_rbNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbNew.Click
            If c_rbNew.Checked Then
                c_lbList.Enabled = False
                c_tbNew.Enabled = True
            End If

        End Sub
    End Class
End Namespace
