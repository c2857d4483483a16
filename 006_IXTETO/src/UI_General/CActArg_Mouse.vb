' Carries a mouse event as an action argument that can be written out as text and rebuilt from
' that text.
Imports System.IO
Imports System.Windows.Forms
Imports TestScript
Imports IXTETO.Parser
Imports IXTETO.Macro
Namespace UI_General
   Friend Class CActArg_Mouse
      Inherits CActArg
      Friend m_e As MouseEventArgs
      Public Overrides ReadOnly Property p_sType() As String
         Get
            Return "Mouse"
         End Get
      End Property

      Public Sub New(ByVal e As MouseEventArgs)
         MyBase.New()
         ' Copies the fields into a new MouseEventArgs rather than keeping the caller's object.
         m_e = New MouseEventArgs(e.Button, e.Clicks, e.X, e.Y, e.Delta)
      End Sub
      Public Sub New(ByVal sText As String, ByVal br As BinaryReader)
         MyBase.New(sText, br)
         Dim button As MouseButtons
         Dim iDelta, iClicks, x, y As Integer
         Dim t As SText
         t = New SText(sText)
         t.SkipWhiteSpace()
         ' Fields are read in the order button, clicks, delta, x, y, which must match the order
         ' WriteToTextAndBw appends them in.
         button = GetNextArg(t)
         iClicks = GetNextArg(t)
         iDelta = GetNextArg(t)
         x = GetNextArg(t)
         y = GetNextArg(t)
         m_e = New MouseEventArgs(button, iClicks, x, y, iDelta)
      End Sub

      Public Overrides Sub WriteToTextAndBw(ByRef sText As String, ByVal bw As BinaryWriter)
         MyBase.WriteToTextAndBw(sText, bw)
         ' The button is written as its integer value, and the fields are comma-separated after
         ' whatever the base class wrote.
         sText &= CInt(m_e.Button).ToString & "," & _
                  m_e.Clicks.ToString & "," & _
                  m_e.Delta.ToString & "," & _
                  m_e.X.ToString & "," & _
                  m_e.Y.ToString
      End Sub

   End Class
End Namespace
