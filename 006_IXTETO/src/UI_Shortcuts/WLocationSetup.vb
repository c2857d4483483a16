' A page that lets the user choose between a local and a global setting with two radio buttons. A
' check change on either button raises Event_SelectionChanged so the owner can react. SetGlobality
' presets the choice from a Reports.EGlobality value and then locks both buttons. For Ambiguous it
' leaves both buttons untouched and enabled.
Namespace UI_Shortcuts
Public Class WLocationSetup
    Inherits IXTETO.UI_Page.CMargined

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        ' Each child is named after the page with its own suffix, so the page name "Loc" gives
        ' "Loc.rbLocal".
        c_rbLocal.SetWinName(sWinName & ".rbLocal")
        c_rbGlobal.SetWinName(sWinName & ".rbGlobal")
        c_groupbox.SetWinName(sWinName & ".groupbox")
        Label1.SetWinName(sWinName & ".Label1")
        Label2.SetWinName(sWinName & ".Label2")
        c_tnName.SetWinName(sWinName & ".tnName")
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_rbLocal.ClearWinName()
        c_rbGlobal.ClearWinName()
        c_groupbox.ClearWinName()
        Label1.ClearWinName()
        Label2.ClearWinName()
        c_tnName.ClearWinName()
    End Sub

#Region " Properties and Events "

#Region " Event_SelectionChanged "
    Friend Event Event_SelectionChanged As IXTETO.general.EventType_NoArgs

    ''' <summary>
    ''' Raised from both radio buttons' CheckedChanged handlers, so listeners must read the buttons
    ''' themselves to learn which one is now selected.
    ''' </summary>
    Public Sub OnSelectionChanged(ByVal e As System.EventArgs)
        RaiseEvent Event_SelectionChanged(Me, e)
    End Sub
#End Region
#End Region 'Properties and Events

#Region " Implementation "
#Region " Events "
    Private Sub c_rbLocal_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbLocal.CheckedChanged
        OnSelectionChanged(New System.EventArgs)
    End Sub

#Region " c_rbGlobal "
    Private Sub c_rbGlobal_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rbGlobal.CheckedChanged
        OnSelectionChanged(New System.EventArgs)
    End Sub
#End Region

#End Region 'Events

#Region " Globality "
    ''' <summary>
    ''' Global or Local checks the matching button and then disables both, so the user cannot change
    ''' a known value. Ambiguous returns before the disable step, leaving the user free to pick.
    ''' </summary>
    Friend Sub SetGlobality(ByVal Globality As Reports.EGlobality)
        Select Case Globality
            Case Reports.EGlobality.Global

                c_rbGlobal.p_Checked = True
            Case Reports.EGlobality.Local

                c_rbLocal.p_Checked = True
            Case Reports.EGlobality.Ambiguous
                Exit Sub
        End Select
        c_rbGlobal.Enabled = False
        c_rbLocal.Enabled = False

    End Sub

#End Region 'Globality

#End Region 'Implementation
End Class
End Namespace
