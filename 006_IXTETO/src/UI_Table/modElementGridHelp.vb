Imports IXTETO.UI_General

Namespace UI_Table
Friend Module modElementGridHelp

    'Links go on commands then also go in the body through the popup.
    Friend k_linkdescElementGrid_Sorting As New CLinkDesc("Sorting", "10048", EAddHelpWith.Yes)
    Friend k_linkdescElementGrid_Filtering As New CLinkDesc("Filtering", "10047", EAddHelpWith.Yes)
    Friend k_linkdescElementGrid_Intro As New CLinkDesc("Table", "10045", EAddHelpWith.Yes)

End Module '__________________________________________________________________________
End Namespace
