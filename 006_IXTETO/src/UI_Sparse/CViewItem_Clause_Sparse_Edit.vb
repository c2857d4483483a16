' Keeps a sparse edit clause in a view and, when displayed, turns it into an editable sparse
' paragraph linked back to this view item. Serialization writes the base data, a marker, then the
' description and grid view, each behind a presence flag. Loading accepts two markers, one of
' which has no grid view part.
Imports IXTETO.UI_Clause
Imports IXTETO.UI_Table
Imports IXTETO.Element
Imports ixteto.Store
Imports IXTETO.General
Imports IXTETO.UI_General
Imports System.IO
Imports IXTETO.calc

Namespace UI_Sparse
  Friend Class CViewItem_Clause_Sparse_Edit
    Inherits CViewItem_Clause_Sparse

    Private m_SparseDesc As CSparseDesc_Edit
    Friend m_GridView As CView_Grid_Element

    Public Sub New(ByVal store As CStore, ByVal odContext As IObjDef, ByVal clause As CPara_Clause, ByVal SparseDesc As CSparseDesc_Edit)
      MyBase.new(store, odContext, clause, 0)
      m_SparseDesc = SparseDesc
    End Sub

    Protected Overrides Function DoMakeParagrph(ByVal ppe As WPage_Paras_Element, ByVal Env As IEnv, ByVal objContext As IObj, ByVal DisplayStyle As EDisplayStyle) As CPara_Clause
      ' Nothing is returned without a context object, or when the page's context definition is not
      ' an element type.
      If objContext IsNot Nothing Then
        Dim objdefContext As IObjDef = ppe.m_etContext
        If objdefContext IsNot Nothing AndAlso IsType(objdefContext, GetType(CElementType)) Then
          Dim etContext As CElementType = CType(objdefContext, CElementType)
          Dim gm As New CPara_Clause_Sparse_Edit(m_store, Env, etContext, m_SparseDesc, m_sMarker, m_sHint, DisplayStyle)
          ' Links the new paragraph back to this view item.
          gm.SetView(Me)
          Return gm
        End If
      End If
      Return Nothing
    End Function

    Friend Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
      MyBase.WriteToBw(bw)
      ' Always writes this marker, so saved data always carries the grid view flag.
      bw.Write(CInt(145540002))
      If m_SparseDesc IsNot Nothing Then
        bw.Write(True)
        m_SparseDesc.WriteToBw(bw)
      Else : bw.Write(False)
      End If
      If m_GridView Is Nothing Then
        bw.Write(False)
      Else
        bw.Write(True)
        m_GridView.WriteToBw(bw)
      End If
    End Sub

    Public Sub New(ByVal store As CStore, ByVal envLoadContext As IEnv, ByVal etContext As CElementType, ByVal br As BinaryReader)
      MyBase.New(store, envLoadContext, etContext, br)
      Select Case br.ReadInt32
        ' This marker's layout ends after the description, leaving m_GridView as Nothing.
        Case 145540001
          m_SparseDesc = New CSparseDesc_Edit
          If br.ReadBoolean Then m_SparseDesc.ReadFromBr(envLoadContext, br)
        Case 145540002
          m_SparseDesc = New CSparseDesc_Edit
          If br.ReadBoolean Then m_SparseDesc.ReadFromBr(envLoadContext, br)
          If br.ReadBoolean Then
            m_GridView = New CView_Grid_Element(store, envLoadContext, etContext, br)
          End If
        Case Else
          Throw New IOException("Corruption in stream at CViewItem_Clause_Sparse_Edit")
      End Select
    End Sub

    Public Overrides ReadOnly Property p_ViewItemType() As EViewItemType
      Get
        Return EViewItemType.clause_sparse_Edit
      End Get
    End Property

  End Class
End Namespace
