Namespace UI_calc
    Partial Friend Class WDualExpEditor
        ''' <summary>
        ''' Both_OnlySummary offers the expression editor and the list wizard with a summary;
        ''' OnlyWiz_NoSummary offers only the wizard, without a summary.
        ''' </summary>
        Friend Enum EListWizardStatus
            Both_OnlySummary
            OnlyWiz_NoSummary
        End Enum
    End Class
End Namespace
