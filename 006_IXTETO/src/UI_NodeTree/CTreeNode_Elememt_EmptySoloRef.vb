' A tree node standing for one single-reference field of a host element. The field is chosen by
' field id. Its caption, property definition and insertion type all come from that field's
' definition on the host's element type. Every update resets the caption before the base update
' runs.
Namespace UI_NodeTree
    Friend Class CTreeNode_Elememt_EmptySoloRef
        Inherits CTreeNode_Elememt

        Public Overloads Shared Function MakeNodeId(
        ByVal eiid As Element.CEIID, ByVal fid As Int32) As String
            ' The id is the host's node id, a colon, and the field id. For example, field 3 ends
            ' with ":3".
            Return modNodeTree.EiidToNodeId(eiid) & ":" & fid.ToString
        End Function

        Public Overrides ReadOnly Property p_bEditableProperties() As Boolean
            Get
                ' Properties can be edited unless the field definition has the
                ' "Tag_NonUserEditable" tag.
                Return Not p_FieldDefRepresented.IsTag("Tag_NonUserEditable")
            End Get
        End Property

        Friend Overrides ReadOnly Property p_etInsertionType() As Element.CElementType
            Get
                ' The type that can be inserted here is the field's reference type.
                Return m_eiidHost.p_et.p_FieldDef(m_fidSoloRef).p_etRefType
            End Get
        End Property
        Friend ReadOnly Property p_fTarget() As Element.CField
            Get
                Return m_eiidHost.p_e.p_field(m_fidSoloRef)
            End Get
        End Property
        Private m_fidSoloRef As Integer = 0

#Region " Con De Stuff "

        Friend Sub New(ByVal eiidHost As Element.CEIID, ByVal fidSoloRef As Int32, ByVal store As Store.CStore, ByVal tveParent As CTreeView_eiid)
            MyBase.New(store, eiidHost, tveParent, "")
            m_fidSoloRef = fidSoloRef
            ResetText()
        End Sub

#End Region ' Con De Stuff

#Region " Feeds From E "

        Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
            ResetText()
            Return MyBase.Update_try(ua)
        End Function

#End Region ' Feeds From E

        Friend Overrides Sub ResetText()
            Dim sName As String = m_eiidHost.p_et.p_FieldDef(m_fidSoloRef).p_sName
            ' The text is only assigned when it differs, which avoids needless redraws.
            If Me.Text <> sName Then Me.Text = sName
        End Sub

        Friend Overrides ReadOnly Property p_FieldDefRepresented() As Element.CFieldDef
            Get
                Return m_eiidHost.p_et.p_FieldDef(m_fidSoloRef)
            End Get
        End Property

        Friend Overrides ReadOnly Property p_sType() As String
            Get
                Return modNodeTree.k_sTreeNodeType_EmptySoloRef
            End Get
        End Property
    End Class

End Namespace
