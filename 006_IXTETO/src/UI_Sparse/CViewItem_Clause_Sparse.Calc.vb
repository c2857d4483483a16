' Keeps a sparse calc clause in a view and makes its paragraph from the sparse description when
' shown. After the base class data, it writes a marker and then each optional part (description,
' grid view), and reads them back in the same order.
Imports IXTETO.UI_Clause
Imports IXTETO.UI_General
Imports System.IO
Imports ixteto.store
Imports IXTETO.general
Imports IXTETO.element
Imports IXTETO.calc
Imports ixteto.UI_Table

Namespace UI_Sparse
  Friend Class CViewItem_Clause_Sparse_Calc
    Inherits CViewItem_Clause_Sparse

    Private m_SparseDesc As CSparseDesc_Calc
    Friend m_GridView As CView_Grid_Element

    Friend Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
      MyBase.WriteToBw(bw)
      ' Written as a format marker; the load constructor rejects any other value with an
      ' IOException.
      bw.Write(CInt(145555001))
      ' Each optional part is preceded by a Boolean presence flag.
      If m_SparseDesc IsNot Nothing Then
        bw.Write(True)
        m_SparseDesc.WriteToBw(bw)
      Else
        bw.Write(False)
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
      Select Case (br.ReadInt32)
        Case 145555001
          ' An empty description is created even when the flag says none was written, so
          ' m_SparseDesc is set after this constructor.
          m_SparseDesc = New CSparseDesc_Calc
          If br.ReadBoolean Then m_SparseDesc.ReadFromBr(envLoadContext, br)
          If br.ReadBoolean Then m_GridView = New CView_Grid_Element(store, envLoadContext, etContext, br)
        Case Else
          Throw New IOException("Corruption in stream at CViewItem_Clause_Sparse_Calc")
      End Select

    End Sub
    Public Sub New(ByVal store As CStore, ByVal odContext As IObjDef, ByVal clause As CPara_Clause, ByVal sdc As CSparseDesc_Calc)
      ' Building from an existing clause passes 0 as the property definition id.
      MyBase.new(store, odContext, clause, 0)
      m_SparseDesc = sdc
    End Sub

    Protected Overrides Function DoMakeParagrph(ByVal ppe As WPage_Paras_Element, ByVal Env As IEnv, ByVal objContext As IObj, ByVal DisplayStyle As EDisplayStyle) As CPara_Clause
      ' Only the description goes to the paragraph; m_GridView is not passed.
      Return New CPara_Clause_Sparse_Calc(m_store, Env, m_SparseDesc, m_sMarker, m_sHint, DisplayStyle)
    End Function

    Public Overrides ReadOnly Property p_ViewItemType() As EViewItemType
      Get
        Return EViewItemType.clause_sparse_Calc
      End Get
    End Property

  End Class
End Namespace
