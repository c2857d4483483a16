' Menu item that calls a stored action handler with its stored context when clicked.
Imports System.Windows.Forms
Namespace UI_General
   Friend Class CMenuItem_Action
      Inherits ToolStripMenuItem
      Private m_context As Object
      Public Sub New(ByVal sText As String, ByVal ActionHandler As ActionHandler, ByVal context As Object, Optional ByVal sToolTip As String = "")
         MyBase.New()
         Me.Text = sText
         m_ActionHandler = ActionHandler
         m_context = context
         Me.ToolTipText = sToolTip
      End Sub

      Private m_ActionHandler As ActionHandler
      Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
         MyBase.OnClick(e)
         ' The base OnClick runs first, so Click event handlers fire before the action handler is
         ' invoked.
         m_ActionHandler.Invoke(m_context)
      End Sub
   End Class

End Namespace
