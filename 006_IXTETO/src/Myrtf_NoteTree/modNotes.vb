Imports System.Collections.ObjectModel
Namespace Myrtf_NoteTree
Module ModNotes

  Friend Const k_NodeFileExtenstion As String = "ntp"

  'how I wish we could do this. Make it into a string directly-terse, and direct.
  Public Function ConcatentateParaCollection(ByVal zParas As Collection(Of String)) As String
    ' Joins the paragraphs with vbNewLine between them and none after the last, so ("a","b") gives
    ' "a" + vbNewLine + "b". An empty collection gives "".
    Dim iParaNum As Integer
    Dim sWhole() As String
    ReDim sWhole(zParas.Count - 1)
    iParaNum = 0
    For Each sPara As String In zParas
      If iParaNum <> zParas.Count - 1 Then
        sPara &= vbNewLine
      End If
      sWhole(iParaNum) = sPara
      iParaNum += 1
    Next

    Return String.Concat(sWhole)

  End Function

  Public Function GetTextVersion(ByVal zContent As Collection(Of IContent),
  ByVal iIndent As Integer) As String
    Dim sWhole As String = ""
    ' Three spaces per indent level, so iIndent 2 gives 6 spaces. A negative iIndent makes
    ' PadRight throw.
    sWhole = sWhole.PadRight(iIndent * 3)
    For Each c As IContent In zContent
      sWhole &= c.GetPlainTextVersion()
    Next

    Return sWhole
  End Function
  ''' <summary>
  ''' returns a list of deep copied Item elements from a source list. 
  ''' used to sever refs to source list items (when needed)
  ''' </summary>
  ''' <param name="zContents"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Function CopyContentList(ByVal zContents As Collection(Of IContent)) As Collection(Of IContent)
    Dim zAns As New Collection(Of IContent)
    ' Unlike CopyCollectionOfContent, this throws when given Nothing instead of returning an empty
    ' list.
    For Each c As IContent In zContents
      zAns.Add(c.Copy(0, -1))
    Next
    Return zAns
  End Function
  Public Function CopyCollectionOfContent(ByVal zC As Collection(Of IContent)) As Collection(Of IContent)
    Dim zAns As New Collection(Of IContent)


    If zC IsNot Nothing Then
      For Each item As IContent In zC
        zAns.Add(item.Copy(0, -1))
      Next
    End If
    Return zAns


  End Function

End Module
End Namespace
