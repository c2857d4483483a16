' Renders a sub-list field as a clickable link labelled with its parent property definition's
' name. When the link fires, it builds an "OpenSublist" command from that field. SetData must run
' before OnLink, because OnLink uses the field stored by SetData.
Option Strict On
Option Explicit On 
Namespace UI_Clause
Friend Class CRender_SubList
    Inherits IXTETO.general.CLinkLayout
    Private m_fTarget As IXTETO.Element.IField
    Friend Overrides Sub OnLink(ByVal e As IXTETO.general.CEventArgs_Link)
        Dim f As IXTETO.Element.IField = Me.m_fTarget
        ' The tree address is built from the field's parent element id and parent property
        ' definition, with no root.
        e.m_sLink = IXTETO.Store.CommandAndArgIntoLink("OpenSublist", IXTETO.Store.EiidTargetAndSubFieldDefAndEiidRootToTreeAddress( _
                    f.p_eiidParent, f.p_pdParent, Nothing))
        MyBase.OnLink(e)
    End Sub

    Public Overrides Sub SetData(ByVal value As Object, ByVal g As System.Drawing.Graphics, ByVal iWidth As Int32, ByVal RenderInfo As IXTETO.general.CRenderInfo)
        Me.m_fTarget = CType(value, IXTETO.Element.IField)
        If Not Me.m_fTarget Is Nothing Then
            MyBase.SetData("|Link|" & Me.m_fTarget.p_pdParent.p_sName & "|", g, iWidth, RenderInfo)
        Else
            ' With no target, a plain "-" is shown instead of a link.
            MyBase.SetData("-", g, iWidth, RenderInfo)
        End If
    End Sub
End Class
End Namespace
