' Builds descriptions of sparse edit grids from element type definitions, and holds the small
' context object given to sparse edit controls. A description names an X list and a Y list of axis
' values, the two reference fields on the cell element that point back to an X and a Y value, the
' cell field to show, and the target field itself. MakeBoundSparseEditDesc derives these from a
' managed field's definition, while MakeTestSparseEditDesc uses fixed field names on the context
' type.
Imports IXTETO.calc
Imports ixteto.Element
Imports IXTETO.UI_Table
Imports IXTETO.UI_General
Imports system.io

Namespace UI_Sparse
  Friend Module sparse

    Friend Const k_sCalcGridContextObjDef As String = "GridCell"
    Friend Const k_uidCalcGridContext As Long = 120020006
    Friend Const k_pidCalcGridAxis_X As Integer = 29898765
    Friend Const k_pidCalcGridAxis_Y As Integer = 29898766

    ''' <summary>Initalize the context menu for sparse editing.</summary>
    Friend Sub InitializeContextMenu(ByVal store As Store.CStore, ByVal cmr As UI_Commands.CCmdManager_Repository)
      cmr.InitToolStrip(store, "Edit", g_contextmenustripSparseEdit)
    End Sub

    ''' <summary>Use this to map sparse definitions to sparse objects.</summary>
    Public Function MakeBoundSparseEditDesc(ByVal env As IEnv, ByVal fdManaged As CFieldDef, ByVal sCellField As String) As CSparseDesc_Edit

      ' A field that is not managed yields Nothing.
      If fdManaged.p_bIsManaged Then
        Dim mandef As CManDef = fdManaged.p_ManProp
        Dim etHost As CElementType = fdManaged.p_etParent
        Dim etAbs As CElementType = fdManaged.p_db.m_DataDictionary.GetElementType(Store.modNodes.k_uidEt_UserObjectRoot)

        ' Each axis feeder lives on the host type unless the managed definition flags it as
        ' absolute; in that case it is taken from the user object root type.
        Dim etXFeed As CElementType = etHost
        If mandef.m_bFeederXAbs Then etXFeed = etAbs
        Dim etYFeed As CElementType = etHost
        If mandef.m_bFeederYAbs Then etYFeed = etAbs

        Dim fdxFeed As CFieldDef = etXFeed.p_FieldDef(mandef.m_fidFeederX)
        Dim fdyFeed As CFieldDef = etYFeed.p_FieldDef(mandef.m_fidFeederY)

        ' The X and Y back references and the cell field are all looked up on the type the managed
        ' field refers to.
        Dim etRef As CElementType = fdManaged.p_etRefType

        Dim fdxRef As CFieldDef = etRef.p_FieldDef(mandef.m_fidRefX)
        Dim fdyRef As CFieldDef = etRef.p_FieldDef(mandef.m_fidRefY)

        ' sCellField is a marker and is turned into a field name before the lookup.
        Dim fdCell As CFieldDef = etRef.p_FieldDef(modElement.MarkerToName(sCellField))
        ' If any needed field is missing, the result is Nothing rather than a partial description.
        If fdCell IsNot Nothing And fdxRef IsNot Nothing AndAlso fdyRef IsNot Nothing AndAlso fdxFeed IsNot Nothing AndAlso fdyFeed IsNot Nothing Then

          Dim sdd As New CSparseDesc_Edit
          sdd.m_listX = New CListDef_Field(etXFeed, fdxFeed.m_fid, True, EApparant.Yes)
          sdd.m_listY = New CListDef_Field(etYFeed, fdyFeed.m_fid, True, EApparant.Yes)
          sdd.m_fidYref = fdyRef.m_fid
          sdd.m_fidXref = fdxRef.m_fid
          sdd.m_fidCell = fdCell.m_fid

          sdd.m_fidTarget = fdManaged.m_fid
          Return sdd
        End If
      End If
      Return Nothing

    End Function

    ''' <summary>Use this to test the sparse functionality.</summary>
    Public Function MakeTestSparseEditDesc(ByVal env As IEnv, ByVal etContext As CElementType) As CSparseDesc_Edit

      ' Requires fields named xcol, ycol and sparse on the context type, and refx, refy and cell
      ' on the type that sparse refers to.
      Const sXcol As String = "xcol"
      Const sYcol As String = "ycol"
      Const sSparse As String = "sparse"
      Const sRefX As String = "refx"
      Const sRefY As String = "refy"
      Const sCell As String = "cell"

      Dim fdxfeed As CFieldDef = etContext.p_FieldDef(sXcol)
      Dim fdyfeed As CFieldDef = etContext.p_FieldDef(sYcol)

      Dim fdSheet As CFieldDef = etContext.p_FieldDef(sSparse) 'stores the sVar object
      Dim etSparse As CElementType = fdSheet.p_etRefType
      Dim fdRefX As CFieldDef = etSparse.p_FieldDef(sRefX)
      Dim fdRefY As CFieldDef = etSparse.p_FieldDef(sRefY)
      Dim fdCell As CFieldDef = etSparse.p_FieldDef(sCell)
      Dim sdd As New CSparseDesc_Edit

      ' Here each axis list is built from a calc term that applies the feeder field to a
      ' pass-through input, instead of from a plain field list as in the bound version.
      sdd.m_listX = New CListDef_Term(etContext, New CTermDotField(env, New CTermPassThru(env), etContext.m_uid, fdxfeed.m_fid), False)
      sdd.m_listY = New CListDef_Term(etContext, New CTermDotField(env, New CTermPassThru(env), etContext.m_uid, fdyfeed.m_fid), False)
      sdd.m_fidYref = fdRefY.m_fid
      sdd.m_fidXref = fdRefX.m_fid
      sdd.m_fidCell = fdCell.m_fid

      sdd.m_fidTarget = fdSheet.m_fid
      Return sdd

    End Function

  End Module

  ''' <summary>
  ''' Carries the column (X) and row (Y) element ids of a sparse intersection to its edit control;
  ''' CItem_Sparse_EditIntersect.GetEditControl_Val sets it.
  ''' </summary>
  Friend Class CSparceEditContext
    Friend m_eiidX As CEIID
    Friend m_eiidY As CEIID
    Public Sub New(ByVal eiidX As CEIID, ByVal eiidy As CEIID)
      m_eiidX = eiidX
      m_eiidY = eiidy
    End Sub
  End Class

End Namespace
