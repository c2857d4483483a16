' Represents a note-tree text item that carries a second, hidden string beside its visible text
' and puts that string on the clipboard as plain text when clicked. The hidden string is stored
' after the base class's data, behind a version number, so ReadFromBr must read back exactly what
' WriteToBw_io wrote. The visible text and the hidden string are edited together in
' WClipProperties.
Imports System.Web.HttpUtility
Imports System.Windows.Forms.Control

Namespace Clip

Class CContent_Clip
    Inherits Myrtf_NoteTree.CContent_Text

    ''' <summary>
    ''' Text that goes to the clipboard on click; it is kept apart from the displayed m_sText and is
    ''' never cut down by Copy.
    ''' </summary>
    Friend m_sClip As String = ""


    Public Overrides ReadOnly Property p_MouseOverCursor() As Cursor
        Get
            Return Cursors.Hand
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal sText As String, ByVal sClip As String)
        MyBase.New()

        m_sText = sText
        m_sClip = sClip
    End Sub

    Friend Overrides Function Copy(Optional ByVal ceFrom As Integer = 0, Optional ByVal ceTo As Integer = -1) As Myrtf_NoteTree.IContent
        ' Only the chosen range of the visible text is copied, but the clip string is carried over
        ' whole, so a partial copy still holds the full clip.
        Return New IXTETO.Clip.CContent_Clip(CopyText(ceFrom, ceTo), m_sClip)
    End Function

    Friend Overrides ReadOnly Property p_ContentType() As Myrtf_NoteTree.EContentType
        Get
            Return IXTETO.Myrtf_NoteTree.EContentType.Clip
        End Get
    End Property


    Friend Overrides Function ProcessMouseDown(ByVal noteContainer As Myrtf_NoteTree.CNote, ByVal MouseArgs As Myrtf_NoteTree.CMouseArgs) As Boolean
        ' The wait cursor covers the clipboard write and is then set to Default, not back to
        ' whatever cursor was shown before.
        MouseArgs.m_treeEdit.Cursor = Cursors.WaitCursor

        Dim oData As New DataObject()
        oData.SetData(DataFormats.Text, m_sClip)

        Beep()

        Clipboard.SetDataObject(oData)

        MouseArgs.m_treeEdit.Cursor = Cursors.Default

        Return True
    End Function

    Friend Overrides Sub ReadFromBr(ByVal br As System.IO.BinaryReader)
        MyBase.ReadFromBr(br)

        Dim iVersion As Int32

        ' Version number written by WriteToBw_io; any value other than 1 goes to gStop and leaves
        ' m_sClip as it was.
        iVersion = br.ReadInt32()

        If iVersion = 1 Then
            m_sClip = br.ReadString()
        Else
            modRtf.modDebuging.gStop()
        End If
    End Sub

    Friend Overrides Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw_io(bw)

        bw.Write(1) 'ver
        bw.Write(m_sClip)
    End Sub

    Public Overrides ReadOnly Property p_colorUnselectedForeground() As System.Drawing.Color
        Get
            Return Color.Red
        End Get
    End Property


    Public Overrides ReadOnly Property p_bPropertiesDlgAvailable() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub ServiceUserPropertyEditRequest(ByVal treeEdit As MyRtf_NodeView.CTree)
        MyBase.ServiceUserPropertyEditRequest(treeEdit)

        Dim fMe As New WClipProperties()

        fMe.p_sText = m_sText
        fMe.p_sClip = m_sClip

        ' Both fields are written back only on OK; cancelling leaves the item unchanged.
        If fMe.ShowDialog(treeEdit.FindForm()) = Windows.Forms.DialogResult.OK Then
            m_sText = fMe.p_sText
            m_sClip = fMe.p_sClip
        End If

        fMe.Dispose()
    End Sub

End Class

End Namespace
