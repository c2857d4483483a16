' Shows a WHyperLink panel in a fixed-size dialog with three buttons, and reads the panel's text
' box and code back through two properties. The first button-enable flag starts off. It is
' recomputed every time the panel raises Event_Changed, and turns on only when both the code and
' the text are non-empty.
Option Explicit On 
Option Strict On

Imports System.Windows.Forms
Imports System.ComponentModel

Namespace UI_General

   Friend Class WGenericDlg_HyperLinkPicker
      Inherits IXTETO.Store.WGenericDlg_SafeFromGarbageCollection
      Private WithEvents c_HyperLink As WHyperLink
      Public Sub New(ByVal store As IXTETO.Store.CStore)
         MyBase.New(store)

         c_HyperLink = New WHyperLink(store)

         Call SetPanel(c_HyperLink, EAutoPosition.Fill)

         Call SetButtons(UI_Page.EButtons.OK, UI_Page.EButtons.Cancel, UI_Page.EButtons.Hide)

         Call SetDlgSizeAndPosition(500, 236, ESizingPolicy.FixedSize, 0, -1)

         ' The first flag starts off; only the Event_Changed handler below can turn it on.
         Call SetButtonEnableState(False, True, False, False)

         Call SetNameAndHint("Create Hypertext link.", "")


      End Sub
      ''' <summary>
      ''' Reads and writes the panel's text box directly, so text set here is what the Changed
      ''' handler tests.
      ''' </summary>
      Public Property p_Text() As String
         Get
            Return c_HyperLink.c_tbText.Text
         End Get
         Set(ByVal Value As String)
            c_HyperLink.c_tbText.Text = Value
         End Set
      End Property
      Public ReadOnly Property p_Code() As String
         Get
            Return c_HyperLink.p_Code
         End Get
      End Property

      '******************************************************************************************
      '* Try to handle an event
      '*
      '******************************************************************************************
      Private Sub c_HyperLink_Event_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_HyperLink.Event_Changed
         ' `And` evaluates both sides, and the flag is true only when both are non-empty: text
         ' "Home" with an empty code leaves it False.
         Call SetButtonEnableState((p_Code <> "" And p_Text <> ""), True, False, False)
      End Sub

   End Class

End Namespace
