' Formats reference values that are CEIID element ids by looking up a CFileInfo for them in the
' store. That CFileInfo becomes either display text or renderable data for CRenderer_File. Strings
' cannot be parsed back into a reference. Garbage marking is passed on to the file type manager
' for occupied ids only.
Option Strict On
Option Explicit On

Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Store
Imports IXTETO.engine
Imports IXTETO.Storage
Imports IXTETO.UI_General
Namespace UI_File

Friend Class CFormatter_Ref_CompFile
  Inherits CFormatter_Ref

  Sub New(ByVal store As CStore)
    MyBase.New(store)
  End Sub

  Public Overrides ReadOnly Property p_bRenderableDataMightChangeIndependantlyOfValue() As Boolean
    Get
      ' The renderable CFileInfo is looked up from the store, so its name or check-out state can
      ' change while the id stays the same.
      Return True
    End Get
  End Property
  Friend Overrides Sub MarkNonGarbage(ByVal value As Object, ByVal idGarbageCollectionCycle As CUpdateArgs)
    If value IsNot Nothing Then
      Dim eiid As CEIID = CType(value, CEIID)
      If eiid.p_bIsOccupied Then
        CBespokeTypeManager_File.File_MarkTheNonGarbage(eiid, idGarbageCollectionCycle)
      End If
    End If
  End Sub

  Friend Overrides Function GetObjectFromStringValue(ByVal value As String, ByRef sError As String) As Object
    sError = "It is not possible to cast a string to a composite file."
    Return Nothing
  End Function


  Friend Overrides Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As ETryOpenResult
    Dim fileinfo As CFileInfo
    Dim Result As ETryOpenResult = ETryOpenResult.OK
    sRet = ""
    fileinfo = GetFileInfo(m_store, CType(value, CEIID))
    If fileinfo IsNot Nothing Then
      If fileinfo.m_sName <> "" Then
        sRet = fileinfo.m_sName
      End If
    End If
    ' Display text is never empty: a missing file info and a blank name both give "Empty".
    If sRet Is Nothing Or sRet = "" Then sRet = "Empty"

    Return Result

  End Function


  Friend Overrides Function GetRenderableData_try(ByVal value As Object, ByVal env As calc.IEnv, ByRef objectRet As Object) As ETryOpenResult

    Dim eiid As CEIID
    Dim Result As ETryOpenResult = ETryOpenResult.OK
    eiid = CType(value, CEIID)

    If Not modElement.bIsNothingOrEmpty(eiid) Then
      ' If loading fails, objectRet is left as it was and the failing result is returned to the
      ' caller.
      Result = eiid.EnsureLoaded_try(ECacheOlderSiblngs.No, Nothing, Nothing)
      If Result = ETryOpenResult.OK Then
        objectRet = GetFileInfo(m_store, eiid)
      End If
    Else
      objectRet = Nothing
    End If
    Return Result
  End Function

  Friend Overrides Function GetRenderer() As IRenderer
    Return New CRenderer_File()
  End Function

End Class


End Namespace
