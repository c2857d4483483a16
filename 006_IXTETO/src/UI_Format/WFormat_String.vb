' A settings page picks a string format mode with three radio buttons and exposes the choice as a
' format string: "M" for multi-line, "S" for single-line and "" for automatic. The constructor
' checks Automatic, so reading p_FormatString before any assignment gives "".
Option Explicit On
Option Strict On

Imports TestScript.CheckState
Imports IXTETO.Macro
Imports IXTETO.general
Imports IXTETO.Button
Imports IXTETO.Checking

Namespace UI_Format
Partial Friend Class WFormat_String
    Inherits UI_Page.CMargined
    Implements IFormatEdit

    ''' <summary>
    ''' Returns an empty string in every state, so this page never reports its selection as invalid.
    ''' </summary>
    Public Function GetReasonForInvalidIfAny() As String Implements IFormatEdit.GetReasonForInvalidIfAny
        Return ""
    End Function

    ''' <summary>
    ''' Child names are built from the given name, e.g. "Fmt" gives "Fmt.rbMultiLine",
    ''' "Fmt.rbSingleLine" and "Fmt.rbAutomatic".
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_rbMultiLine.SetWinName(sWinName & ".rbMultiLine")
        c_rbSingleLine.SetWinName(sWinName & ".rbSingleLine")
        c_rbAutomatic.SetWinName(sWinName & ".rbAutomatic")
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_rbMultiLine.ClearWinName()
        c_rbSingleLine.ClearWinName()
        c_rbAutomatic.ClearWinName()
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        c_rbAutomatic.p_Checked = True

    End Sub

    Public Property p_FormatString() As String Implements IFormatEdit.p_FormatString
        Get
            ' Multi-line is tested first; when neither Multi-line nor Single-line is checked, as
            ' with Automatic, the result is "".
            Return _
                If(c_rbMultiLine.Checked, _
                "M", _
                If(c_rbSingleLine.Checked, _
                    "S", _
                    "" _
                ) _
            )
        End Get
        Set(ByVal value As String)
            ' Matching is exact, so any other value, including "", Nothing or "m", selects
            ' Automatic and reads back as "".
            Select Case value
                Case "M"
                    c_rbMultiLine.p_Checked = True
                Case "S"
                    c_rbSingleLine.p_Checked = True
                Case Else
                    c_rbAutomatic.p_Checked = True
            End Select
        End Set
    End Property
End Class
End Namespace
