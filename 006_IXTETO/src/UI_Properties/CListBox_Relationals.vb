Imports System.Drawing
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports DllWrapperBasic
Imports TestScript
Imports Microsoft.VisualBasic.ControlChars
Imports IXTETO.general
Imports IXTETO.UI_DataSouce

Imports IXTETO.Obsolete.TestCmd.CUtility
Imports IXTETO.Obsolete.TestCmd
Imports IXTETO.Obsolete.TestCmd.TestActors
Imports IXTETO.UI_Page
Imports IXTETO.Properties
Imports IXTETO.calc
Imports IXTETO.Element


Namespace UI_Properties
''' <summary>
''' List box of relational entries. Each loop converts every item to its loop variable's type, so an
''' item of another type throws InvalidCastException.
''' </summary>
Friend Class CListBox_Relationals
    Inherits CListBox
#Region "Re-Direct to Tree"

#End Region

    Sub New()
    End Sub

    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)


    End Sub

    ''' <summary>
    ''' Sub-states follow list order, and each is added with 0.
    ''' </summary>
    Friend Overrides Function MakeCheckState() As CCheckState
        Dim CheckState As New CCheckState("CListBox", Nothing)
        Dim rel As CRelational
        For Each rel In items
            CheckState.AddSubState(rel.MakeCheckState, 0)
        Next
        Return CheckState
    End Function

    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        Dim relational_child As CRelational_Child
        For Each relational_child In items
            ' Entries without a relational window are skipped.
            If Not relational_child.m_relationalWindow Is Nothing Then
                relational_child.m_relationalWindow.ClearWinName()
            End If

        Next
    End Sub

    ''' <summary>
    ''' The job of this function is to add a relationalwindow and containter and return thecontainer.  The returned container is used to insert controls
    ''' into the recational window
    ''' </summary>
    ''' <param name="r"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function AddRelationalChild(ByVal r As IRelational) As CRelational_Child
        'error 547
        'there is only one relational added to propertiestate when object drawing form with 
        'no row selected
        'B0590
        gAssert(Not r Is Nothing, "")

        ' The entry is appended at the end of the list, and the caller fills the returned
        ' container with controls.
        Dim rc As New CRelational_Child(r)
        items.Add(rc)
        Return rc
    End Function
    Friend Function GetSelectedRelational() As IRelational
        ' A negative index means no selection, and Nothing is returned before SelectedItem is
        ' read.
        If SelectedIndex < 0 Then
            Return Nothing
        End If
        ' SelectedItem is assigned to CRelational_Child by implicit conversion, so a selected item
        ' of another type throws.
        Dim rc As CRelational_Child = SelectedItem
        If rc Is Nothing Then
            Return Nothing
        Else
            gAssert(Not rc.m_Relational Is Nothing, "")
            Return rc.m_Relational
        End If
    End Function
    Friend Sub SetSelectedRational(ByVal sRelational As String)
        SetSelectedItem(sRelational)
    End Sub
End Class
End Namespace
