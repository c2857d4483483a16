' A labelled dropdown that lists the seven ESummary choices in a fixed order under a right-aligned
' label; p_SelectedSummary reads the choice back as the enum.
Imports ixteto.UI_General
Imports ixteto.general
Imports ixteto.Store


Namespace UI_Table
    Friend Class CLabelAndDropdown_Summary
        Inherits CLabelAndDropDown


        Sub New(ByVal store As CStore)
            MyBase.New(store)
            m_DropDown.Items.Add(ESummary.Total)
            m_DropDown.Items.Add(ESummary.Mean)
            m_DropDown.Items.Add(ESummary.Highest)
            m_DropDown.Items.Add(ESummary.Lowest)
            m_DropDown.Items.Add(ESummary.Variance)
            m_DropDown.Items.Add(ESummary.StdDev)
            m_DropDown.Items.Add(ESummary.Median)
            c_label.p_TextAllign = ETextAllign.Right
        End Sub

        ''' <summary>
        ''' Items were added as ESummary values, so the selected item casts straight back; with no
        ''' selection, Total is returned, the same as the first entry.
        ''' </summary>
        ReadOnly Property p_SelectedSummary() As ESummary
            Get
                If p_SelectedItem IsNot Nothing Then
                    Return CType(p_SelectedItem, ESummary)
                Else
                    Return ESummary.Total
                End If
            End Get
        End Property
    End Class

End Namespace
