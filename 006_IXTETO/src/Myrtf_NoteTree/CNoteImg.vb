Imports System.Collections.ObjectModel

Namespace Myrtf_NoteTree
Friend Class CNoteImg
    '***************************************
    '* Here to save a note to a file.
    '*
    '* m_sKey is included because:
    '*
    '*    If an outline is being edited by
    '*    multiple editors, then
    '*    this is necessary
    '*    to facilitate conflict
    '*    resolution a lot better.
    '*    Recreating the note for a UI 
    '*    from such an image
    '*    file will retain this key.
    '*
    '*    Note, throughout my multi-user
    '*    conflict resolution for editing,
    '*    it is assumed that a given
    '*    note's identity is found via its
    '*    key.  All is fair game except for
    '*    the key.
    '****************************************
    Friend m_zContent As Collection(Of IContent) = New Collection(Of IContent)
    Friend m_sKey As String = ""
    Friend m_EndOpenness As EEndOpenness = EEndOpenness.None
    Friend m_props As New CNoteProp
    Public Function GetTextVersion(ByVal iIndent As Integer) As String
        Return ModNotes.GetTextVersion(m_zContent, iIndent)
    End Function
    ''' <summary>
    ''' Only sText is stored, as one text item; the key stays empty and EndOpenness stays None.
    ''' </summary>
    Public Sub New(ByVal sText As String)
        '*************************************
        '* ASSUMPTION: sText is simple text.
        '*************************************
        m_zContent.Add(New CContent_Text(sText))
    End Sub
    Public Sub New(ByVal content As IContent, ByVal EndOpenness As EEndOpenness)
        m_zContent.Add(content.Copy(0, -1))
        m_EndOpenness = EndOpenness
    End Sub

    Public Sub GetCollectionOfParagraphs(ByVal zParas As Collection(Of String), ByVal iIndent As Integer)

        Dim sTextVersion As String = ModNotes.GetTextVersion(m_zContent, iIndent)
        zParas.Add(sTextVersion)

    End Sub
    Public Sub New()
    End Sub
    ''' <summary>
    ''' With an empty key, a note recreated from this image no longer carries the original note's
    ''' identity.
    ''' </summary>
    Public Sub ClearKeys()
        m_sKey = ""
    End Sub

    Public Sub New(ByVal node As IXTETO.MyRtf_NodeView.CNode _
                , ByVal ep As IXTETO.MyRtf_NodeView.CEndPoint _
                , ByVal ceFrom As Integer)

        '************************************************
        '* Get the Be's note (it is a parent of itsVE).
        '* Find the Be's ce offset in note (ceBe).
        '* ep.m_beOffset is the offset from the start of 
        '* the Be. Lets call it beOffset).
        '* Find the string for ep in that note's final string.
        '* Find that string's offset (in beOffset) and
        '* that string within the Be's note's zContent (ceEp)
        '*
        '* Get the ce portion of Content between ceFrom and ceEp
        '*
        '* the below assumes neither get shut off.
        '************************************************


        Dim ceBe As Integer
        Dim note As CNote = node.m_noteBoundTo

        m_sKey = note.p_sKey
        m_props = note.p_prop.clone

        Dim block As IXTETO.MyRtf_NodeView.IBlock = Nothing
        Dim iOffsetA As Integer = 0
        Dim iOffsetB As Integer = 0
        ceBe = node.BeToCe(ep.m_beOffset, block, iOffsetA, iOffsetB)

        Dim bBeParent As Boolean = False

        ' A positive ceFrom means the copy starts after the note's beginning, so the start is
        ' open; zero copies from the beginning.
        If ceFrom > 0 Then
            m_zContent = note.CopyContentBetweenCe(ceFrom, ceBe, CNote.EEnsureNotEmpty.Yes)
            bBeParent = True
        Else
            m_zContent = note.CopyContentBeforeCe(ceBe, CNote.EEnsureNotEmpty.Yes)
            bBeParent = False
        End If
        ' ceBe below p_ceLast means the copied content stops before the note's end.
        If ceBe < note.p_ceLast Then
            If bBeParent Then
                m_EndOpenness = EEndOpenness.Both
            Else
                m_EndOpenness = EEndOpenness.[end]
            End If
        Else
            If bBeParent Then
                m_EndOpenness = EEndOpenness.Start
            Else
                m_EndOpenness = EEndOpenness.None
            End If
        End If

    End Sub


    Public Sub New(ByVal note As CNote, ByVal ceFrom As Integer)
        m_zContent = note.CopyContentAfterCe(ceFrom, CNote.EEnsureNotEmpty.Yes)

        m_sKey = note.p_sKey
        m_props = note.p_prop.clone
        ' A positive ceFrom means the image begins partway into the note, so only its start is
        ' open.
        If ceFrom > 0 Then
            m_EndOpenness = EEndOpenness.Start
        Else
            m_EndOpenness = EEndOpenness.None
        End If
    End Sub

    Public Sub New(ByVal note As CNote)
        '****************************************
        '* note tracks the note to be saved.
        '*
        '* note could include lowerNotes.
        '****************************************

        m_zContent = note.CopyContent()
        m_props = note.p_prop.clone()
        m_sKey = note.p_sKey
        m_EndOpenness = EEndOpenness.None

    End Sub
    ''' <summary>
    ''' Layout is tag 100900002, key, EndOpenness as Int32, content list, then properties.
    ''' ReadFromBr_io reads in this same order, so both change together.
    ''' </summary>
    Public Sub WriteToBw_io(ByVal bw As IO.BinaryWriter)
        bw.Write(100900002)
        bw.Write(m_sKey)
        bw.Write(CType(m_EndOpenness, Integer))
        CNote.WriteContentListToBw_io(m_zContent, bw)
        m_props.WriteToBw(bw)
    End Sub
    Public Sub ReadFromBr_io(ByVal br As IO.BinaryReader)

        ' The leading Int32 tag picks the layout; any other tag throws IOException with the stream
        ' left just past the tag.
        Dim lId As Integer = br.ReadInt32()

        Select Case lId
            Case 100900001
                m_sKey = br.ReadString()
                m_EndOpenness = CType(br.ReadInt32(), EEndOpenness)
                m_zContent = IXTETO.Myrtf_NoteTree.CNote.ReadContentListFromBr_io(br)
                ' Records tagged 100900001 hold a CNoteListImg between content and properties. It
                ' is read only to move the stream past it, then dropped.
                Dim xx As New CNoteListImg : xx.ReadFromBr_io(br)
                m_props = New CNoteProp(br)

            Case 100900002
                m_sKey = br.ReadString()
                m_EndOpenness = CType(br.ReadInt32(), EEndOpenness)
                m_zContent = IXTETO.Myrtf_NoteTree.CNote.ReadContentListFromBr_io(br)
                m_props = New CNoteProp(br)
            Case Else
                Throw New IO.IOException("Error reading stream.")
        End Select


    End Sub

End Class
End Namespace
