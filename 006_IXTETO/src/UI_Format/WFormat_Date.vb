Option Strict On
Option Explicit On 

Imports System
Imports IXTETO.general
Imports System.ComponentModel
Imports IXTETO.UI_General
Imports IXTETO.Parser
Imports System.Drawing
Imports IXTETO.UI_Page

Namespace UI_Format
  ''' <summary>
  ''' Editor for a date/time format string, built from two combo boxes of culture-ordered choices
  ''' plus a 24-hour switch. The string is kept in m_sFormat and shown on a fixed sample date.
  ''' </summary>
  Public Class WFormat_Date
    Inherits CMargined
    Implements IFormatEdit

    ''' <summary>
    ''' Empty means valid, and every combination the controls can produce is accepted.
    ''' </summary>
    Public Function GetReasonForInvalidIfAny() As String Implements IFormatEdit.GetReasonForInvalidIfAny
      Return "" ' Always valid.
    End Function

    Public Overrides Sub SetWinName(ByVal sWinName As String)
      MyBase.SetWinName(sWinName)
      Label9.SetWinName(sWinName & ".Label9")
      Label11.SetWinName(sWinName & ".Label11")
      c_cb24Hour.SetWinName(sWinName & ".cb24Hour")
      c_cbDateFormat.SetWinName(sWinName & ".cbDateFormat")
      c_lbExample.SetWinName(sWinName & ".lbExample")
      GroupBox1.SetWinName(sWinName & ".GroupBox1")
      GroupBox2.SetWinName(sWinName & ".GroupBox2")
      c_cbTimeFormat.SetWinName(sWinName & ".cbTimeFormat")
      Label1.SetWinName(sWinName & ".Label1")
    End Sub
    Public Overrides Sub ClearWinName()
      MyBase.ClearWinName()
      Label9.ClearWinName()
      Label11.ClearWinName()
      c_cb24Hour.ClearWinName()
      c_cbDateFormat.ClearWinName()
      c_lbExample.ClearWinName()
      GroupBox1.ClearWinName()
      GroupBox2.ClearWinName()
      c_cbTimeFormat.ClearWinName()
      Label1.ClearWinName()
    End Sub

    Private Function AddDateDescValue(ByVal cb As UI_General.CComboBox, ByVal sFDesc As String) As String
      Dim fd As New CFormatDesc(sFDesc)
      Dim sFormatString As String = m_LocalDateFormatOrder.MakeFormatString(fd, "/")
      ' The item text is a fixed date rendered in this format, so each choice shows what it looks
      ' like. The CFormatDesc is kept as the value and rebuilt into a format string when selected.
      cb.Items.Add(New CItem_Value(New Date(633732768000000000).ToString(sFormatString), fd))
      Return sFormatString
    End Function
    Private Function AddTimeDescValue(ByVal cb As UI_General.CComboBox, ByVal sFDesc As String) As String
      Dim fd As New CFormatDesc(sFDesc)
      Dim sFormatString As String = m_LocalTimeFormatOrder.MakeFormatString(fd, ":")
      cb.Items.Add(New CItem_Value(New Date(81450000000).ToString(sFormatString), fd))
      Return sFormatString
    End Function
    ''' <summary>
    ''' Keeps the characters of sUnord in the order they first occur in sOrd, once each. For
    ''' example, pattern "d MMMM yyyy" gives "dMy". A run of three or more d is the weekday name,
    ''' not the day, so "dddd, MMMM d, yyyy" gives "Mdy".
    ''' </summary>
    Public Shared Function MakeOrder(ByVal sUnord As String, ByVal sOrd As String) As String
      Dim sRes As String = ""
      Dim txt As New IXTETO.Parser.SText(sOrd)
      While Not txt.p_bIsAtEnd
        Dim c As Char = txt.p_At
        If txt.SkipRepeats() < 3 OrElse c <> "d"c Then
          If sUnord.IndexOf(c) >= 0 AndAlso sRes.IndexOf(c) < 0 Then sRes &= c
        End If
      End While
      Return sRes
    End Function
    Private Shared Function MakeLocalTimeFormatOrder() As WFormat_Date.CFormatOrder
      Dim fo As New WFormat_Date.CFormatOrder(MakeOrder("hHms", Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongTimePattern))
      ' H is folded to h so one set of time choices matches both clocks. UpdateFormat turns h back
      ' into H when 24 hour is checked.
      fo.Replace("H"c, "h"c)
      Return fo
    End Function
    Private Shared Function MakeLocalDateFormatOrder() As WFormat_Date.CFormatOrder
      Return New WFormat_Date.CFormatOrder(MakeOrder("dMy", Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern))
    End Function
    Public Shared Function GetDefaultLocalDateTimeFormat() As String
      Dim fo As WFormat_Date.CFormatOrder = MakeLocalDateFormatOrder()
      Dim fo1 As WFormat_Date.CFormatOrder = MakeLocalTimeFormatOrder()
      Dim sRes As String = fo.MakeFormatString(New WFormat_Date.CFormatDesc("dMMMyy"), "/")
      sRes &= " "
      sRes &= fo1.MakeFormatString(New WFormat_Date.CFormatDesc("hhmm"), ":")
      ' The default is always the 12-hour form with an am/pm marker.
      sRes &= " " & "tt"
      Return sRes
    End Function

    Public Sub New()
      MyBase.New()
      'This call is required by the Windows Form Designer.
      InitializeComponent()

      '
      ' Build date formats list box
      '
      m_LocalDateFormatOrder = MakeLocalDateFormatOrder()
      m_LocalTimeFormatOrder = MakeLocalTimeFormatOrder()

      ' Index 0 is always "None." with an empty description, which yields an empty format string.
      ' ReviewCmdEnabling and SetFormat rely on that index.
      c_cbDateFormat.Items.Add(New CItem_Value("None.", New WFormat_Date.CFormatDesc("")))
      AddDateDescValue(c_cbDateFormat, "dMMMyy")
      AddDateDescValue(c_cbDateFormat, "dMMMMyyyy")
      AddDateDescValue(c_cbDateFormat, "dMMMyyyy")
      AddDateDescValue(c_cbDateFormat, "dMyyyy")
      AddDateDescValue(c_cbDateFormat, "dMyy")
      AddDateDescValue(c_cbDateFormat, "ddMMyyyy")
      AddDateDescValue(c_cbDateFormat, "ddMMyy")
      AddDateDescValue(c_cbDateFormat, "MMMyy")
      AddDateDescValue(c_cbDateFormat, "MMMyyyy")
      AddDateDescValue(c_cbDateFormat, "MMMMyyyy")
      AddDateDescValue(c_cbDateFormat, "yyyy")
      AddDateDescValue(c_cbDateFormat, "yy")

      c_cbTimeFormat.Items.Add(New CItem_Value("None.", New WFormat_Date.CFormatDesc("")))
      AddTimeDescValue(c_cbTimeFormat, "hhmm")
      AddTimeDescValue(c_cbTimeFormat, "hm")
      AddTimeDescValue(c_cbTimeFormat, "hms")
      AddTimeDescValue(c_cbTimeFormat, "hhmmss")

      ' This must run after the lists are filled, because SetFormat selects items by index.
      SetDefaultFormat()

      ' The size is in pixels, not points.
      Font = New Drawing.Font(Font.FontFamily, 11, Drawing.FontStyle.Regular, GraphicsUnit.Pixel)
    End Sub

    Friend Sub SetDefaultFormat()
      SetFormat("")
    End Sub
    '-----------------------------------------------------------------------
    ' Interface IFormatEdit
    '-----------------------------------------------------------------------
    Private m_sFormat As String = ""
    Public Property p_FormatString() As String Implements IFormatEdit.p_FormatString
      Get
        Return m_sFormat
      End Get
      Set(ByVal Value As String)
        SetFormat(Value)
      End Set
    End Property

    Private Sub UpdateExample()
      c_lbExample.Text = Format_DateTimeToString(New Date(633694410350000000), m_sFormat)
    End Sub
    Private m_LocalDateFormatOrder As WFormat_Date.CFormatOrder
    Private m_LocalTimeFormatOrder As WFormat_Date.CFormatOrder
    ''' <summary>
    ''' If no item's generated string equals sLocalFormat, the selection is left as it was.
    ''' SetFormat sets it to None beforehand.
    ''' </summary>
    Private Function SelectLocalFormat(ByVal sLocalFormat As String, ByVal cb As UI_General.CComboBox, ByVal fo As WFormat_Date.CFormatOrder, ByVal cSeparator As Char) As String
      Dim i As Int32
      For i = 0 To cb.Items.Count - 1
        Dim fd As WFormat_Date.CFormatDesc = CType(CType(cb.Items(i), CItem_Value).p_value, WFormat_Date.CFormatDesc)
        Dim sF As String = fo.MakeFormatString(fd, cSeparator)
        If sF = sLocalFormat Then
          cb.SelectedIndex = i
          Return Nothing
        End If
      Next
      Return Nothing
    End Function
    Private Function GetLocalFormat(ByVal cb As UI_General.CComboBox, ByVal indexItem As Int32, ByVal fo As WFormat_Date.CFormatOrder, ByVal cSeparator As Char) As String
      Dim fd As WFormat_Date.CFormatDesc = CType(CType(cb.Items(indexItem), CItem_Value).p_value, WFormat_Date.CFormatDesc)
      Return fo.MakeFormatString(fd, cSeparator)
    End Function
    Private Function GetSelectedLocalFormat(ByVal cb As UI_General.CComboBox, ByVal fo As WFormat_Date.CFormatOrder, ByVal cSeparator As Char) As String
      If cb.SelectedIndex >= 0 Then Return GetLocalFormat(cb, cb.SelectedIndex, fo, cSeparator)
      Return ""
    End Function
    Private Sub UpdateFormat()
      Dim sRes As String = ""
      sRes &= GetSelectedLocalFormat(c_cbDateFormat, m_LocalDateFormatOrder, "/"c)
      ' The space is added only when both a date part and a time part exist, so neither end has a
      ' stray space.
      If sRes <> "" AndAlso GetSelectedLocalFormat(c_cbTimeFormat, m_LocalTimeFormatOrder, ":"c) <> "" Then sRes &= " "

      Dim sTimeFormat As String = GetSelectedLocalFormat(c_cbTimeFormat, m_LocalTimeFormatOrder, ":"c)
      ' Example: date "d/MMM/yy" with time "hh:mm" gives "d/MMM/yy HH:mm" when 24 hour is checked,
      ' and "d/MMM/yy hh:mm tt" otherwise.
      If sTimeFormat <> "" Then
        If c_cb24Hour.Checked Then
          sTimeFormat = sTimeFormat.Replace("h"c, "H"c)
        Else
          sTimeFormat = sTimeFormat & " " & "tt"
        End If
      End If
      sRes &= sTimeFormat

      m_sFormat = sRes
      ReviewCmdEnabling()
      UpdateExample()
    End Sub
    Private Sub ReviewCmdEnabling()
      ' The switch is off only for "None." and stays on when nothing is selected.
      c_cb24Hour.Enabled = (c_cbTimeFormat.SelectedIndex <> 0)
    End Sub
    Private Sub SetFormat(ByVal sFormat As String)
      ' An empty input is replaced by the default; if that is also empty or blank, every control
      ' is left unchanged.
      If sFormat = "" Then sFormat = Format_GetDefaultFormatString(EFormatType.DateTime)
      ' Changing the checkbox or combos below runs the change handlers, which can rebuild
      ' m_sFormat from the controls.
      m_sFormat = sFormat
      sFormat = sFormat.Trim()
      If sFormat = "" Then
        ' None format - "" - So None choice.
      Else
        Dim bHour24 As Boolean = False
        ' Set 24 hour clock on as default.
        c_cb24Hour.Checked = True
        ' Set Date/Time format to 'None'
        ' so the default string does nothing.
        c_cbDateFormat.SelectedIndex = 0
        c_cbTimeFormat.SelectedIndex = 0
        ' Parts are split on spaces. Any part containing y, M or d is a date part. A bare "tt"
        ' means 12-hour; any other part is a time part.
        While (sFormat <> "") ' Parse all parts - the same tag can be parsed several times.
          Dim i As Int32 = sFormat.IndexOf(" "c)
          Dim sPart As String
          If i = -1 Then
            sPart = sFormat
            sFormat = ""
          Else
            sPart = sFormat.Substring(0, i)
            sFormat = sFormat.Substring(i, sFormat.Length - i).Trim()
          End If
          If sPart.IndexOf("y"c) <> -1 Or sPart.IndexOf("M"c) <> -1 Or sPart.IndexOf("d"c) <> -1 Then
            SelectLocalFormat(sPart, c_cbDateFormat, m_LocalDateFormatOrder, "/"c)
          Else
            If sPart = "tt" Then         ' Am/Pm command.
              c_cb24Hour.Checked = False ' Meaning there is a 'tt' meaning we are NOT 24h
            Else
              sPart = sPart.Replace("H"c, "h"c)  ' h for am/pm...
              Dim b24Hour As Boolean = True
              ' A trailing tt in any case means 12-hour and is stripped before matching. A later
              ' time part resets the switch, so the last one wins.
              If sPart.Length >= 2 AndAlso sPart.Substring(sPart.Length - 2, 2).ToLower() = "tt" Then
                b24Hour = False
                sPart = sPart.Substring(0, sPart.Length - 2)
              End If
              c_cb24Hour.Checked = b24Hour  ' Meaning there is NO 'tt' in the command so we can use this information if set...
              SelectLocalFormat(sPart, c_cbTimeFormat, m_LocalTimeFormatOrder, ":"c)
            End If
          End If
        End While
      End If
      ReviewCmdEnabling()
      UpdateExample()

    End Sub


    '---------------------------------------------------
    ' Message
    '---------------------------------------------------
    Private Sub c_cb24Hour_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cb24Hour.CheckStateChanged
      UpdateFormat()
    End Sub
    Private Sub c_cbDateFormat_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbDateFormat.SelectedValueChanged
      UpdateFormat()
    End Sub
    Private Sub c_cbTimeFormat_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbTimeFormat.SelectedValueChanged
      UpdateFormat()
    End Sub

    '---------------------------------------------------------------------
    ' Format definiton
    '---------------------------------------------------------------------
    Public Class CFormatOrder
      Private m_z As New Collection

      ''' <summary>
      ''' Keeps one entry per character, repeats included, so pass it a pattern already reduced by
      ''' MakeOrder.
      ''' </summary>
      Public Sub New(ByVal sDateFormat As String)
        Dim dlgTxt As New IXTETO.Parser.SText(sDateFormat)
        While Not dlgTxt.p_bIsAtEnd
          m_z.Add(dlgTxt.p_At)
          dlgTxt.Advance()
        End While
      End Sub
      Friend Sub Replace(ByVal cOld As Char, ByVal cNew As Char)
        Dim zNew As New Collection
        Dim cVal As Char
        For Each cVal In m_z
          If cVal = cOld Then
            zNew.Add(cNew)
          Else
            zNew.Add(cVal)
          End If
        Next
        m_z = zNew
      End Sub

      Friend ReadOnly Property p_bEmpty() As Boolean
        Get
          Return m_z.Count = 0
        End Get
      End Property
      Friend ReadOnly Property p_NumBits() As Int32
        Get
          Return m_z.Count
        End Get
      End Property
      ''' <summary>
      ''' Collection indexes are 1-based, so iBit runs from 1 to p_NumBits.
      ''' </summary>
      Default Friend ReadOnly Property p_cBit(ByVal iBit As Int32) As Char
        Get
          Return CType(m_z(iBit), Char)
        End Get
      End Property
      Friend Function IsBit(ByVal c As Char) As Boolean
        Dim cVal As Char
        For Each cVal In m_z
          If cVal = c Then Return True
        Next
        Return False
      End Function
      ''' <summary>
      ''' Characters absent from fd give "" and are skipped, so no doubled separator appears.
      ''' Example: order "dMy" with "dMMMyy" gives "d/MMM/yy".
      ''' </summary>
      Friend Function MakeFormatString(ByVal fd As WFormat_Date.CFormatDesc, ByVal sSeparator As String) As String
        Dim sRes As String = ""
        Dim c As Char
        Dim s As String = ""
        For Each c In m_z
          s = fd.MakeCharSequence(c)
          If s <> "" Then
            If sRes <> "" Then sRes &= sSeparator
            sRes &= s
          End If
        Next
        Return sRes
      End Function
    End Class

    ' Description of the format we are editing.
    Public Class CFormatDesc
      Public Class CFormatPair
        Public m_c As Char
        Public m_num As Int32 = 0
        Public Sub New(ByVal c As Char, ByVal num As Int32)
          m_c = c
          m_num = num
        End Sub
      End Class

      Private m_zFormatPairs As New Collection ' List of CFormatPairs.

      Public Sub New(ByVal sFDesc As String)
        Dim c As Char
        Dim txt As New IXTETO.Parser.SText(sFDesc)
        While Not txt.p_bIsAtEnd
          c = txt.p_At
          ' Each pair holds a character and its run length; "dMMMyy" gives d×1, M×3, y×2.
          m_zFormatPairs.Add(New CFormatPair(c, txt.SkipRepeats()))
        End While
      End Sub

      Friend Function MakeCharSequence(ByVal c As Char) As String
        Dim sRes As String = ""
        Dim cFormatPair As CFormatPair
        ' Only the first pair for a character is used; a repeated character later in the
        ' description is ignored.
        For Each cFormatPair In m_zFormatPairs
          If cFormatPair.m_c = c Then
            Dim i As Int32
            For i = 1 To cFormatPair.m_num
              sRes &= c
            Next
            Return sRes
          End If
        Next
        Return sRes
      End Function

    End Class
  End Class

End Namespace
