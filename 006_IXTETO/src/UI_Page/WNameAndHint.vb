' A page control with a name box and a hint box. Init fills both boxes and keeps the store that
' name checks need. Every change to the name text raises Event_NameChanged. When focus leaves the
' name box, Validating checks the text according to m_NameLabling. The user can then stay in the
' box to correct it, or the box goes back to the last accepted name. SetWinName and ClearWinName
' pass a dotted name down to each child control.
Imports IXTETO.UI_General
Imports IXTETO.general
Namespace UI_Page
Public Class WNameAndHint
    Inherits IXTETO.UI_Page.CMargined

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        ' Each child gets the page's name plus its own suffix, so the page name "Page" gives
        ' "Page.Label2".
        Label2.SetWinName(sWinName & ".Label2")
        c_tbName.SetWinName(sWinName & ".tbName")
        Label3.SetWinName(sWinName & ".Label3")
        GroupBox1.SetWinName(sWinName & ".GroupBox1")
        c_tbHint.SetWinName(sWinName & ".tbHint")
        Label5.SetWinName(sWinName & ".Label5")
    End Sub
    Public Overrides Sub ClearWinName()
        ' Clears the same children that SetWinName names.
        MyBase.ClearWinName()
        Label2.ClearWinName()
        c_tbName.ClearWinName()
        Label3.ClearWinName()
        GroupBox1.ClearWinName()
        c_tbHint.ClearWinName()
        Label5.ClearWinName()
    End Sub

#Region " Properties "
#Region " Event_NameChanged "
    Public Event Event_NameChanged As IXTETO.general.EventType_NoArgs
    ''' <summary>
    ''' Fires for every TextChanged on the name box, including text set through Init or the p_sName
    ''' setter when it differs from the current text.
    ''' </summary>
    Friend Overridable Sub OnNameChanged(ByVal e As System.EventArgs)
        RaiseEvent Event_NameChanged(Me, e)
    End Sub
#End Region 'Event_NameChanged
#End Region 'Properties

#Region " Implementation "
    ''' <summary>
    ''' Set only when a letter or digit is typed. Backspace, spaces and punctuation leave it
    ''' unchanged.
    ''' </summary>
    Private m_bChangedByUser As Boolean = False
    ''' <summary>
    ''' The text restored when the user cancels a failed check. Only the p_sName setter and a
    ''' passing validation set it; Init does not.
    ''' </summary>
    Private m_sLastAcceptedName As String
    ''' <summary>
    ''' Chooses which check Validating runs. With None, any text is accepted.
    ''' </summary>
    Friend m_NameLabling As ENameLabeling = ENameLabeling.None
    ''' <summary>
    ''' Store passed to IsValidLabel. It is set in Init, so Init must run before a Label or
    ''' SpacedLabel check.
    ''' </summary>
    Private m_env As IXTETO.Store.CStore

#Region " Init "
    Friend Sub Init(ByVal store As IXTETO.Store.CStore, ByVal sNameProperty As String, ByVal sHintProperty As String)
        c_tbHint.Text = sHintProperty
        c_tbName.Text = sNameProperty
        m_env = store
    End Sub
#End Region 'Init

    Private Sub c_tbName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tbName.TextChanged
        OnNameChanged(New System.EventArgs)
    End Sub
    Private Sub c_tbName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles c_tbName.KeyPress

        ' Only these characters count as a user edit, so "a" or "7" sets the flag but Delete does
        ' not.
        If Char.IsLetterOrDigit(e.KeyChar) Then
            m_bChangedByUser = True
        End If

    End Sub
    Private Sub GroupBox1_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupBox1.Leave

    End Sub

#Region " p_sName "
    Friend Property p_sName() As String
        Get
            Return c_tbName.Text

        End Get
        Set(ByVal Value As String)
            c_tbName.Text = Value
            ' Records the value as accepted without checking it, so a later Cancel in Validating
            ' reverts to this value.
            m_sLastAcceptedName = Value
        End Set
    End Property

#End Region 'p_sName
    Private Sub c_tbName_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles c_tbName.Validating
        Dim sError As String = ""
        ' An empty sError means valid. Label rejects spaces and SpacedLabel allows them.
        Select Case m_NameLabling
            Case ENameLabeling.None
                'Do nothing
            Case ENameLabeling.Label
                sError = IXTETO.Calc.IsValidLabel(m_env, c_tbName.Text, EAllowSpaces.No, "label")
            Case ENameLabeling.SpacedLabel
                sError = IXTETO.Calc.IsValidLabel(m_env, c_tbName.Text, EAllowSpaces.Yes, "label")
        End Select

        If sError = "" Then
            m_sLastAcceptedName = c_tbName.Text

        ElseIf MyMsgBox(sError, MsgBoxStyle.OkCancel, "There is a problem with this name.") = MsgBoxResult.Ok Then
            e.Cancel = True
        Else
            c_tbName.Text = m_sLastAcceptedName
        End If
    End Sub

#End Region 'Implementation

End Class
End Namespace
