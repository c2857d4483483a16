' Combines the update-bubble consumer, window-naming and command-repository contracts with the
' hooks a hosted sheet control needs. These cover an opening check that returns ETryOpenResult, a
' Boolean closing check that takes a closure reason, unable-to-continue and
' calculation-invalidated events, garbage marking, a missed-recalc notice, printing at a given
' width and test check-state capture.
Imports IXTETO.UI_Page, IXTETO.general

Namespace UI_General
    Friend Interface ISheetControl
        Inherits general.IUpdateBubbleConsumer, IWinName, ICmdRepositor

        Event Event_UnableToContinue As EventType_NoArgs
        Event Event_CalculationInvalidated As EventType_CalculationInvalidated
        Function Event_Try_Opening() As ETryOpenResult
        Function Event_Closing(ByVal ReasonForClosure As EReasonForClosure) As Boolean
        ReadOnly Property GetControl() As System.Windows.Forms.Control
        Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As Calc.CUpdateArgs)
        Sub Event_MissedRecalc()
        Function MakeDocumentForPrinting(ByVal pd As Printing.PrintDocument, ByVal iWidth As Int32) As Object
        Function MakeCheckState() As TestScript.CCheckState
        ReadOnly Property p_bIsPrintable() As Boolean
    End Interface
End Namespace
