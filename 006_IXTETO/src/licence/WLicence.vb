' A licence page that shows a status message picked by nag type and collects a 20-character key
' split over five 4-character text boxes. Typing or pasting into the first box drives the split: a
' 20-character paste, once its dashes are removed, is spread over all five boxes through
' p_sLicenceKey, and a filled box passes focus to the next. p_sLicenceKey reads the boxes back as
' one string, and p_bIsClear is built on it. SetWinName and ClearWinName pass the page's name down
' to each child control.
Imports IXTETO.UI_General
Imports IXTETO.general.modGeneral
Imports System.Windows.Forms

Namespace licence
Public Class WLicence
    Inherits IXTETO.UI_Page.CMargined

    ''' <summary>
    ''' Each child gets the page name plus its own suffix, so "Main" gives "Main.Key1"; the base
    ''' class is named first.
    ''' </summary>
    Public Overloads Overrides Sub SetWinName( _
        ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_lblNag.SetWinName(sWinName & ".c_lblNag")
        c_txtKey1.SetWinName(sWinName & ".Key1")
        c_txtKey2.SetWinName(sWinName & ".Key2")
        c_txtKey3.SetWinName(sWinName & ".Key3")
        c_txtKey4.SetWinName(sWinName & ".Key4")
        c_txtKey5.SetWinName(sWinName & ".Key5")
        Label1.SetWinName(sWinName & ".Label1")
        LicenceKey.SetWinName(sWinName & ".LicenceKey")
        Label2.SetWinName(sWinName & ".Label2")
        c_btnClearnLicenceKey.SetWinName(sWinName & ".btnClearnLicenceKey")
    End Sub
    Public Overloads Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_lblNag.ClearWinName()
        c_txtKey1.ClearWinName()
        c_txtKey2.ClearWinName()
        c_txtKey3.ClearWinName()
        c_txtKey4.ClearWinName()
        c_txtKey5.ClearWinName()
        Label1.ClearWinName()
        LicenceKey.ClearWinName()
        Label2.ClearWinName()
        c_btnClearnLicenceKey.ClearWinName()
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Chains to the parameterless constructor so the controls exist before their labels are set;
    ''' idaysTogo is only used in the in-trial message.
    ''' </summary>
    Public Sub New(ByVal NagType As ENagType, ByVal idaysTogo As Integer, ByVal sLicenceKey As String)
        Me.New()
        c_lblHome.Enabled = True
        c_lblBuy.Enabled = True

        'Let's do the nagstream bit...
        Select Case NagType
            Case ENagType.InTrialPeriod
                c_lblNag.Text = "This copy has " & idaysTogo.ToString & " day(s) to of free trial remaining."
                c_lblFreeTrial.Enabled = False
            Case ENagType.TrialPeriodExpired
                c_lblNag.Text = "The free trial period for this copy has expired.  This this " & _
                    "copy can only be used to read existing databases. You must get " & _
                    "a full licence from " & _
                    "www.shop.example/order in order to use it to create or make changes " & _
                    "to any data base."
                c_lblFreeTrial.Enabled = False
            Case ENagType.Unregistered
                c_lblNag.Text = "This copy is unregistered and can only be used to read existing databases. " & _
                    "It can not be used to make any changes.   You can get a licence key from " & _
                    "www.shop.example/freetrial which will give you a 30 day free trial."
                c_lblFreeTrial.Enabled = True
            Case ENagType.FullyLicenced
                c_lblNag.Text = "This copy is fully licenced and can be be used to create, read and change databases."
                c_lblFreeTrial.Enabled = False
            ' A nag type outside the four cases only trips a debug assertion and leaves the
            ' message label as it was.
            Case Else
                Debug.Assert(False)
        End Select
    End Sub

    ''' <summary>
    ''' The getter joins the five boxes, so five full boxes give 20 characters and return the key,
    ''' while any shorter total returns "", and a partly typed key reads as no key.
    ''' </summary>
    Friend Property p_sLicenceKey() As String
        Get
            Dim tmpStr As String
            tmpStr = c_txtKey1.Text & c_txtKey2.Text & c_txtKey3.Text & c_txtKey4.Text & c_txtKey5.Text
            If tmpStr.Length = 20 Then
                Return tmpStr
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            ' A non-empty value must have at least 20 characters, or Substring throws; each
            ' 4-character slice is upper-cased into its box, and characters past the twentieth are
            ' ignored.
            If Value <> "" Then
                c_txtKey1.Text = Value.Substring(0, 4).ToUpper
                c_txtKey2.Text = Value.Substring(4, 4).ToUpper
                c_txtKey3.Text = Value.Substring(8, 4).ToUpper
                c_txtKey4.Text = Value.Substring(12, 4).ToUpper
                c_txtKey5.Text = Value.Substring(16, 4).ToUpper
            Else
                c_txtKey1.Text = ""
                c_txtKey2.Text = ""
                c_txtKey3.Text = ""
                c_txtKey4.Text = ""
                c_txtKey5.Text = ""
            End If
        End Set
    End Property
    ''' <summary>
    ''' True whenever the key is incomplete, not only when every box is empty.
    ''' </summary>
    Friend ReadOnly Property p_bIsClear() As Boolean
        Get
            Return p_sLicenceKey = ""
        End Get
    End Property

    ''' <summary>
    ''' Emptying the boxes raises their TextChanged handlers again, but at length 0 none of them
    ''' moves focus.
    ''' </summary>
    Private Sub c_btnClearnLicenceKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnClearnLicenceKey.Click
        c_txtKey1.Text = ""
        c_txtKey2.Text = ""
        c_txtKey3.Text = ""
        c_txtKey4.Text = ""
        c_txtKey5.Text = ""
    End Sub

    ''' <summary>
    ''' Pasting "ABCD-EFGH-IJKL-MNOP-QRST" gives 24 characters, which become 20 once the dashes are
    ''' removed, and the setter then fills all five boxes.
    ''' </summary>
    Private Sub c_txtKey1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_txtKey1.TextChanged
        ' Handle Paste
        Dim tmpStr As String = c_txtKey1.Text
        ' Dashes are only removed once more than four characters are present, so a single typed
        ' dash stays.
        If tmpStr.Length > 4 Then
            tmpStr = tmpStr.Replace("-", "")
        End If
        If tmpStr.Length = 20 Then
            p_sLicenceKey = tmpStr
        ElseIf tmpStr.Length >= 4 Then
            c_txtKey1.Text = tmpStr.Substring(0, 4)
            FocusOn(c_txtKey2)
        End If
    End Sub

    ''' <summary>
    ''' Boxes two to four only move focus at exactly four characters; box five has no handler, so
    ''' focus stays there.
    ''' </summary>
    Private Sub c_txtKey2_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_txtKey2.TextChanged
        If c_txtKey2.Text.Length = 4 Then
            FocusOn(c_txtKey3)
        End If
    End Sub

    Private Sub c_txtKey3_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_txtKey3.TextChanged
        If c_txtKey3.Text.Length = 4 Then
            FocusOn(c_txtKey4)
        End If
    End Sub

    Private Sub c_txtKey4_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_txtKey4.TextChanged
        If c_txtKey4.Text.Length = 4 Then
            FocusOn(c_txtKey5)
        End If
    End Sub
End Class
End Namespace
