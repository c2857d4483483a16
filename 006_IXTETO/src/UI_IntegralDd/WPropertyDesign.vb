Option Strict Off
Option Explicit On

Imports IXTETO.Types.eExpContext
Imports IXTETO.eFlowProcessingType
Imports IXTETO.Types.eNodeSubType
Imports IXTETO.Types.eNodeType
Imports IXTETO.general
Imports IXTETO.Types.eNodeMode
Namespace UI_IntegralDd
Partial Friend Class WPropertyDesign
    Inherits IXTETO.UI_Page.CMargined

    ''' <summary>
    ''' Names the text fields, so what is typed into them is recorded and played back.
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        ' Each text box's name is the page name plus a dot and the field's own suffix, so "Design"
        ' gives "Design.tbFieldMarker" and the four fields stay distinct under one page.
        c_tbFieldMarker.SetWinName(sWinName & ".tbFieldMarker")
        c_tbFieldHint.SetWinName(sWinName & ".tbFieldHint")
        c_tbNewRowType.SetWinName(sWinName & ".tbNewRowType")
        c_tbFixedTextLength.SetWinName(sWinName & ".tbFixedTextLength")
    End Sub

    ''' <summary>
    ''' Clears the names of the same four text boxes that SetWinName names, so a text field added
    ''' there must also be added here.
    ''' </summary>
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_tbFieldMarker.ClearWinName()
        c_tbFieldHint.ClearWinName()
        c_tbNewRowType.ClearWinName()
        c_tbFixedTextLength.ClearWinName()
    End Sub
End Class
End Namespace
