' Menu item that shows only its text and, when clicked, passes its stored context to the stored
' action handler.
Imports System.Windows.Forms
Namespace UI_General
   ' A version of ToolStripMenuItem used to get more control
   Friend Class CToolStripItem_Action
      Inherits ToolStripMenuItem
      Private m_context As Object

      Public Sub New(ByVal sText As String, ByVal ActionHandler As ActionHandler, ByVal context As Object, Optional ByVal sToolTip As String = "")
         MyBase.New(sText)
         ' The text-only display style keeps any image from being shown.
         Me.DisplayStyle = ToolStripItemDisplayStyle.Text
         m_ActionHandler = ActionHandler
         m_context = context
         Me.ToolTipText = sToolTip
      End Sub
      Private m_ActionHandler As ActionHandler
      Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
         MyBase.OnClick(e)
         ' The base click processing, which raises Click, runs before the handler is invoked with
         ' the context.
         m_ActionHandler.Invoke(m_context)
      End Sub
   End Class

End Namespace
