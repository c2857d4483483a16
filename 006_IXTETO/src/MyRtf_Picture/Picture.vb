' Stores a picture as note content, lays it out as a block sized in screen units, and lets the
' user resize it by dragging the picture's right or bottom edge. CContent_Picture holds the image
' and its unscaled size and serializes them. Its AddBlocks creates a CBlock_Picture scaled by the
' current net scale. A mouse-down less than 5 pixels from the block's right or bottom edge yields
' a CCaptor_Picture. That captor tracks an outline while the mouse is dragged and, on release,
' writes the new unscaled size back into the content and records the change for undo. Image bytes
' are stored as an Int64 length followed by PNG data.
Imports IXTETO.MyRtf_NodeView
Imports IXTETO.Myrtf_NoteTree

Namespace MyRtf_Picture

''' <summary>
''' Note content holding one image plus its unscaled size. WriteToBw_io writes both and ReadFromBr
''' restores them, and AddBlocks turns them into a display block.
''' </summary>
Friend Class CContent_Picture
    Implements Myrtf_NoteTree.IContent
    ''' <summary>
    ''' Unscaled size. AddBlocks scales it by the net scale, and the resize captor overwrites it
    ''' through SetUnscaledSize.
    ''' </summary>
    Private m_size As Size
    Friend m_img As Image

    ''' <summary>
    ''' Reads an Int64 byte count and then exactly that many bytes, copying them in chunks of up to
    ''' 81920 bytes into memory before decoding with GDI+. A negative count or a stream that ends
    ''' early raises an IOException, which is caught here, so the caller gets Nothing instead of an
    ''' exception.
    ''' </summary>
    Public Function ReadImgFromBr(ByVal br As IO.BinaryReader) As Image
        Dim img As Image = Nothing
        Try
            Dim imSize As Long = br.ReadInt64
            If imSize < 0 Then
                Throw New IO.IOException("File Error")
            End If
            Dim ms As New IO.MemoryStream
            Dim buf(81919) As Byte
            Dim remaining As Long = imSize
            Do While remaining > 0
                ' Math.Min stops the last read from asking for more than the remaining bytes, so
                ' bytes that follow the image stay unread. For example, 100000 bytes are read as
                ' 81920 and then 18080.
                Dim iRead As Int32 = br.Read(buf, 0, CInt(Math.Min(CLng(buf.Length), remaining)))
                ' Read returns 0 at end of stream; without this check the loop would never finish.
                If iRead <= 0 Then
                    Throw New IO.EndOfStreamException()
                End If
                ms.Write(buf, 0, iRead)
                remaining -= iRead
            Loop
            ' Rewinding lets the decoder start at the first image byte. The memory stream is left
            ' open because a GDI+ image loaded from a stream needs that stream for its lifetime.
            ms.Position = 0
            img = Image.FromStream(ms)
        Catch ex As IO.IOException
            modRtf.modDebuging.gStop()
            img = Nothing 'Got an error of "Parameter is not Valid"
        End Try
        Return img
    End Function
    Public Function ReadImgFromStream(ByVal sImg As IO.Stream) As Image
        Dim br As New IO.BinaryReader(sImg)
        Return ReadImgFromBr(br)
    End Function
    Public Sub WriteImgToStream(ByVal img As Image, ByVal sImg As IO.Stream)
        WriteImgToBw(img, New IO.BinaryWriter(sImg))
    End Sub
    ''' <summary>
    ''' Encodes the image as PNG into memory, then writes the byte count as an Int64 followed by the
    ''' bytes, which is the layout ReadImgFromBr expects.
    ''' </summary>
    Public Sub WriteImgToBw(ByVal img As Image, ByVal bw As IO.BinaryWriter)
        Dim b As Long
        Dim ms As New IO.MemoryStream
        img.Save(ms, Imaging.ImageFormat.Png)
        b = ms.Length
        ms.Position = 0
        bw.Write(b)
        ' GetBuffer can be longer than the data written, so the count b limits the write to the
        ' real PNG length.
        bw.Write(ms.GetBuffer, 0, b)
    End Sub

    Public Sub ApplyProperties(ByVal zProperties As System.Collections.ObjectModel.Collection(Of Myrtf_NoteTree.CPropertyValue)) Implements Myrtf_NoteTree.IContent.ApplyProperties

    End Sub
    Public Function GetProperties() As System.Collections.ObjectModel.Collection(Of Myrtf_NoteTree.CPropertyValue) Implements Myrtf_NoteTree.IContent.GetProperties
        Return New ObjectModel.Collection(Of CPropertyValue)
    End Function
    Public Property p_FontDesc() As modRtf.CFontDesc Implements Myrtf_NoteTree.IContent.p_FontDesc
        Get
            Return Nothing
        End Get
        Set(ByVal Value As modRtf.CFontDesc)

        End Set
    End Property
    ''' <summary>
    ''' Record layout is an Int32 version tag, the image record, then the unscaled width and height
    ''' as Int32. ReadFromBr must read them in the same order.
    ''' </summary>
    Public Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter) Implements Myrtf_NoteTree.IContent.WriteToBw_io
        bw.Write(89870001)
        WriteImgToBw(m_img, bw)
        bw.Write(m_size.Width)
        bw.Write(m_size.Height)
    End Sub
    Public Sub ReadFromBr(ByVal br As System.IO.BinaryReader) Implements Myrtf_NoteTree.IContent.ReadFromBr
        ' When the tag does not match, nothing more is read and the image and size keep their
        ' previous values.
        Dim iVer As Int32 = br.ReadInt32
        If iVer = 89870001 Then
            m_img = ReadImgFromBr(br)
            m_size.Width = br.ReadInt32
            m_size.Height = br.ReadInt32
        End If
    End Sub

    Public Sub SetUnscaledSize(ByVal szNew As Size)
        m_size = szNew
    End Sub
    Public Sub New(ByVal size As Size, ByVal img As Image)
        m_img = img
        m_size = size
    End Sub

    Public Sub New()
    End Sub

    Public Sub ServiceUserPropertyEditRequest(ByVal treeEdit As CTree) Implements Myrtf_NoteTree.IContent.ServiceUserPropertyEditRequest
    End Sub
    Public ReadOnly Property p_bPropertiesDlgAvailable() As Boolean Implements Myrtf_NoteTree.IContent.p_bPropertiesDlgAvailable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The picture counts as a single unit: insertion at position 0 goes before it, and any other
    ''' position goes after it.
    ''' </summary>
    Public Function InsertionPermission(ByVal eAt As Int32, ByVal InsertionType As Myrtf_NoteTree.EInsertionType, ByRef fd As modRtf.CFontDesc) As Myrtf_NoteTree.EInsertionPermission Implements Myrtf_NoteTree.IContent.InsertionPermission
        If eAt = 0 Then
            Return EInsertionPermission.InsertContBefore
        Else
            Return EInsertionPermission.InsertContAfter
        End If
    End Function
    Public Function ProcessMouseDown(ByVal ntCont As Myrtf_NoteTree.CNote, ByVal ma As Myrtf_NoteTree.CMouseArgs) As Boolean Implements Myrtf_NoteTree.IContent.ProcessMouseDown
        Return False
    End Function
    Public Function GetPlainTextVersion() As String Implements Myrtf_NoteTree.IContent.GetPlainTextVersion
        Return "Picture"
    End Function
    Public Function p_bIsEmpty() As Boolean Implements Myrtf_NoteTree.IContent.p_bIsEmpty
        Return False
    End Function
    ''' <summary>
    ''' The range arguments are ignored, and the whole picture is copied with a cloned image and the
    ''' same unscaled size. With no image there is nothing to copy, so Nothing is returned.
    ''' </summary>
    Public Function Copy(Optional ByVal ceFrom As Int32 = 0, Optional ByVal ceTo As Int32 = -1) As Myrtf_NoteTree.IContent Implements Myrtf_NoteTree.IContent.Copy
        If Not m_img Is Nothing Then
            Dim cp As New CContent_Picture(m_size, CType(m_img.Clone, Image))
            Return cp
        Else
            Return Nothing
        End If
    End Function
    Public Function GetObject(ByVal ObjectIndex As Int32) As Object Implements Myrtf_NoteTree.IContent.GetObject
        Return Nothing
    End Function
    Public ReadOnly Property p_iObjectCount() As Int32 Implements Myrtf_NoteTree.IContent.p_iObjectCount
        Get
            Return 1
        End Get
    End Property
    Friend Function DeleteObject(ByVal exactAt As Int32) As Myrtf_NoteTree.EDeleteContent
        Return EDeleteContent.Yes
    End Function
    Private Function DeleteObject1(ByVal exactAt As Int32) As Myrtf_NoteTree.EDeleteContent Implements Myrtf_NoteTree.IContent.DeleteObject
        Return DeleteObject(exactAt)
    End Function
    Public ReadOnly Property p_ContentType() As Myrtf_NoteTree.EContentType Implements Myrtf_NoteTree.IContent.p_ContentType
        Get
            Return EContentType.Picture
        End Get
    End Property

    ''' <summary>
    ''' Converts the unscaled size to screen units and places the picture on the current line, or
    ''' wraps it to a new line when it would cross the tree's right edge. sczLeft is the running x
    ''' position, shared with the other contents laid out on the same line.
    ''' </summary>
    Public Sub AddBlocks(ByVal ri As CRecacheInfo, ByVal aba As IXTETO.MyRtf_NodeView.CAddBlockArgs, ByRef sczLeft As Double) Implements Myrtf_NoteTree.IContent.AddBlocks
        Dim iMaxWidth As Int32 = ri.m_scdTreeRight - sczLeft
        Dim size As Size = modRtf.modScale.LCszToSCsz(m_size, ri.m_iNetScale)
        ' The picture wraps only if it overflows and is not already first on its line, so a
        ' picture wider than the whole line is still placed. Example: with the right edge at 500,
        ' sczLeft 450 and width 100, the sum 550 is greater than 500, so the picture wraps and
        ' sczLeft becomes 100.
        Dim bNewLine As Boolean = sczLeft + size.Width > ri.m_scdTreeRight And aba.m_NextBlockIsFirstOnLine <> EFirstOnLine.Yes
        If bNewLine Then
            sczLeft = size.Width
        Else
            sczLeft += size.Width
        End If
        Dim bFirstOnLine As Boolean = bNewLine Or aba.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes
        Dim block As New CBlock_Picture(Me, size, bFirstOnLine, m_img)
        aba.AddBlock(block)
        ' Whatever follows the picture continues on the same line unless it wraps itself.
        aba.m_NextBlockIsFirstOnLine = EFirstOnLine.No
    End Sub

    Public ReadOnly Property p_exactLen() As Int32 Implements Myrtf_NoteTree.IContent.p_exactLen
        Get
            ' Matches CBlock_Picture.p_exactLen, which maps the block to the offsets 0 (before the
            ' picture) and 1 (after it).
            Return 2
        End Get
    End Property
    Public Sub InsertObject(ByVal exactAt As Int32, ByVal value As Object) Implements Myrtf_NoteTree.IContent.InsertObject

    End Sub
    Public Function GetPlainTextVersionCE() As String Implements Myrtf_NoteTree.IContent.GetPlainTextVersionCE
        Return "Picture"
    End Function
End Class

''' <summary>
''' Mouse captor for a drag on a picture's right or bottom edge. It keeps the block's original
''' rectangle and the mouse-down point, and resizes an outline rectangle as the mouse moves.
''' </summary>
Friend Class CCaptor_Picture
    Implements IXTETO.MyRtf_NodeView.IMouseCaptor
    Private m_blockPicture As CBlock_Picture
    Private m_scBlockOriginal As Rectangle
    Private m_grabbed As EPicHndlBit = EPicHndlBit.Body
    Private m_scDownAt As Point
    Private m_AspectRatio As Single = 1
    ''' <summary>
    ''' Outline drawn during the drag. It starts as the block rectangle, and OnMouseUp converts it
    ''' into the new size.
    ''' </summary>
    Private m_rectCursor As Rectangle
    Private m_node As CNode
    Public Sub New(ByVal blockPicture As CBlock_Picture, ByVal scBlock As Rectangle, ByVal grabbed As EPicHndlBit, ByVal scDownAt As Point, ByVal node As CNode)
        ' The block rectangle is given the picture's own height before it is stored, so the drag
        ' starts from the picture's size.
        scBlock.Height = blockPicture.p_scHeight
        m_blockPicture = blockPicture
        m_scBlockOriginal = scBlock
        m_grabbed = grabbed
        m_scDownAt = scDownAt
        m_rectCursor = scBlock
        m_node = node
    End Sub
    ''' <summary>
    ''' Resizes the outline from the mouse offset since mouse-down while keeping the image's
    ''' height-to-width ratio. Example: a 200x100 image has ratio 0.5, so with an original block
    ''' height of 50, dragging the bottom edge down 20 gives height 70 and width 140. Dragging the
    ''' right edge sets the width first and derives the height from it.
    ''' </summary>
    Public Sub RedoCursorSize(ByVal scsAt As Point, ByVal tree As CTree)
        If Not m_blockPicture Is Nothing Then
            If Not m_blockPicture.p_img Is Nothing Then
                Dim si As Size = m_blockPicture.p_img.Size
                Dim AspectRatioHW As Double = si.Height / m_blockPicture.p_img.Size.Width
                Select Case m_grabbed
                    Case EPicHndlBit.Bottom
                        m_rectCursor.Height = m_scBlockOriginal.Height + (scsAt.Y - m_scDownAt.Y)
                        m_rectCursor.Width = CInt(m_rectCursor.Height * (1 / AspectRatioHW))
                    Case EPicHndlBit.Right
                        m_rectCursor.Width = m_scBlockOriginal.Width + (scsAt.X - m_scDownAt.X)
                        m_rectCursor.Height = CInt(m_rectCursor.Width * AspectRatioHW)
                End Select
            End If
        End If
    End Sub
    ''' <summary>
    ''' The old outline is invalidated before resizing and the new one after, so the next paint
    ''' erases the previous outline and draws the current one. Update paints at once so the outline
    ''' follows the mouse.
    ''' </summary>
    Public Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal MouseArgs As Myrtf_NoteTree.CMouseArgs) Implements IXTETO.MyRtf_NodeView.IMouseCaptor.OnMouseMove
        MouseArgs.m_treeEdit.Invalidate(m_rectCursor)
        RedoCursorSize(MouseArgs.m_scAt, MouseArgs.m_treeEdit)
        MouseArgs.m_treeEdit.Invalidate(m_rectCursor)
        MouseArgs.m_treeEdit.Update()
    End Sub
    ''' <summary>
    ''' Applies the final outline as the picture's new unscaled size and registers an undoable
    ''' content change.
    ''' </summary>
    Public Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal MouseArgs As Myrtf_NoteTree.CMouseArgs) Implements IXTETO.MyRtf_NodeView.IMouseCaptor.OnMouseUp
        MouseArgs.m_treeEdit.Invalidate(m_rectCursor)
        RedoCursorSize(MouseArgs.m_scAt, MouseArgs.m_treeEdit)
        MouseArgs.m_treeEdit.Invalidate(m_rectCursor)
        If Not m_node Is Nothing Then
            Dim note As CNote = m_node.m_noteBoundTo
            If Not note Is Nothing Then
                With MouseArgs.m_treeEdit
                    Dim cc As New CContentChange
                    cc.m_keyNoteTarget = m_node.p_sKey
                    ' The old content copy must be taken before SetUnscaledSize and the new one
                    ' after it, so the record holds both states.
                    cc.m_zOldContent = note.CopyContent

                    Dim fScale As Double = modRtf.modScale.ScaleToMultiplier(m_node.p_iNetScale)
                    Dim fInverseScale As Double = 1 / fScale

                    Dim sizeNew As Size
                    ' Dividing by the scale multiplier goes back to unscaled units, with 10 as the
                    ' minimum. Example: with multiplier 2, an outline 300 wide gives 150, while an
                    ' outline 15 wide gives 7.5, which rounds to 8 and is raised to 10.
                    sizeNew.Width = Math.Max(CInt(fInverseScale * m_rectCursor.Size.Width), 10)
                    sizeNew.Height = Math.Max(CInt(fInverseScale * m_rectCursor.Size.Height), 10)
                    m_blockPicture.p_pictureParent.SetUnscaledSize(sizeNew)

                    cc.m_zNewContent = note.CopyContent
                    'if needed, I can bind to two notes, but let's not for now
                    Dim sr As ISelectionRecord = .MakeSelRecFromCurrentSelection(CTree.EIndexType.Block)
                    Dim srn As New CSelectionRecord_None
                    .ClearSelectionAndCaret()
                    Dim r As New CRecord_Complex(MouseArgs.m_treeEdit, MouseArgs.m_treeEdit, "", cc, Nothing, Nothing, Nothing, sr, srn)
                    .m_RecordCenter.AddAction(r)
                    ' Reformats the node so the new size is laid out and repainted.
                    m_node.ReformatHeader_PropogateResizes_AndInvalidate()
                End With
            End If
        End If
    End Sub
    ''' <summary>
    ''' Draws the outline in black. Width and height are reduced by 1 because DrawRectangle draws
    ''' one pixel past the given width and height. Outlines 1 pixel or smaller are not drawn.
    ''' </summary>
    Public Sub RenderCursor(ByVal g As System.Drawing.Graphics) Implements IXTETO.MyRtf_NodeView.IMouseCaptor.RenderCursor
        Dim rectDraw As New Rectangle(m_rectCursor.Location, m_rectCursor.Size)
        If rectDraw.Height > 1 And rectDraw.Width > 1 Then
            rectDraw.Width -= 1
            rectDraw.Height -= 1
            g.DrawRectangle(Pens.Black, rectDraw)
        End If
    End Sub
End Class

''' <summary>
''' Display block for a picture, sized in screen units and created by CContent_Picture.AddBlocks. It
''' draws the image, maps x offsets to the positions 0 and 1 around the picture, and turns a
''' mouse-down on its right or bottom edge into a CCaptor_Picture.
''' </summary>
Friend Class CBlock_Picture
    Implements MyRtf_NodeView.IBlock
    Private m_Picture As CContent_Picture
    Private m_bFirstOnLine As Boolean = False
    Private m_bLastOnLine As Boolean = False
    Private m_scSize As Size
    Private m_img As Image
    Private m_LineInfo As CLineInfo

    Public ReadOnly Property p_FontDesc() As modRtf.CFontDesc Implements MyRtf_NodeView.IBlock.p_FontDesc
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Always reports the double-click as handled.
    ''' </summary>
    Public Function OnDblClik(ByVal MouseArgs As Myrtf_NoteTree.CMouseArgs) As Boolean Implements IXTETO.MyRtf_NodeView.IBlock.OnDblClik
        If Not m_img Is Nothing Then
            Dim f As Form = MouseArgs.m_treeEdit.FindForm
            Dim sImg As Size = m_img.Size
            Dim sScreen As Size = My.Computer.Screen.Bounds.Size
            sScreen.Width -= 10
            sScreen.Height -= 10
            If sScreen.Width > 10 And sScreen.Height > 10 Then
                Dim AspectRatio As Double = sImg.Width / sImg.Height
                If sImg.Height > sScreen.Height Then
                    sImg.Height = sScreen.Height
                    sImg.Width = sImg.Height / AspectRatio
                End If
                If sImg.Width > sScreen.Width Then
                    sImg.Width = sScreen.Width
                    sImg.Height = sImg.Width * AspectRatio
                End If
            End If
        End If
        Return True
    End Function
    Public ReadOnly Property p_img() As Image
        Get
            Return m_img
        End Get
    End Property
    Public ReadOnly Property p_pictureParent() As CContent_Picture
        Get
            Return m_Picture
        End Get
    End Property
    Public Sub New(ByVal pic As CContent_Picture, ByVal scSize As Size, ByVal bFirstOnLine As Boolean, ByVal img As Image)
        m_Picture = pic
        m_bFirstOnLine = bFirstOnLine
        m_scSize = scSize
        m_img = img
    End Sub
    ''' <summary>
    ''' Offsets from half the width onward map to position 1 (after the picture), and smaller ones
    ''' map to 0. Example: width 101 gives CInt(50.5) = 50, so offset 50 returns 1 and offset 49
    ''' returns 0.
    ''' </summary>
    Public Function GetBeFromScOffset(ByVal g As Graphics, ByVal scAt As Int32, ByVal DisplayStyle As UI_General.EDisplayStyle) As Int32 Implements IXTETO.MyRtf_NodeView.IBlock.GetBeFromScOffset
        If scAt >= CInt(m_scSize.Width / 2) Then Return 1
        Return 0
    End Function
    ''' <summary>
    ''' Inverse of GetBeFromScOffset: any position after 0 maps to the right edge.
    ''' </summary>
    Public Function GetScOffsetFromBe(ByVal g As Graphics, ByVal beAt As Int32, ByVal DisplayStyle As UI_General.EDisplayStyle) As Int32 Implements IXTETO.MyRtf_NodeView.IBlock.GetScOffsetFromBe
        If beAt > 0 Then Return m_scSize.Width
        Return 0
    End Function
    Public ReadOnly Property p_bChopped() As Boolean Implements IXTETO.MyRtf_NodeView.IBlock.p_bChopped
        Get
            Return False    'could be used to indicate a picture that is only partly visible.
        End Get
    End Property
    Public ReadOnly Property p_bIsFirstOnLine() As Boolean Implements IXTETO.MyRtf_NodeView.IBlock.p_bIsFirstOnLine
        Get
            Return m_bFirstOnLine
        End Get
    End Property
    Public Property p_bIsLastOnLine() As Boolean Implements IXTETO.MyRtf_NodeView.IBlock.p_bIsLastOnLine
        Get
            Return m_bLastOnLine
        End Get
        Set(ByVal Value As Boolean)
            m_bLastOnLine = Value
        End Set
    End Property
    Public ReadOnly Property p_exactLen() As Int32 Implements IXTETO.MyRtf_NodeView.IBlock.p_exactLen
        Get
            Return 2    'this could be difinied as the size of the picture
        End Get
    End Property
    Public ReadOnly Property p_scWidth() As Int32 Implements IXTETO.MyRtf_NodeView.IBlock.p_scWidth
        Get
            Return m_scSize.Width
        End Get
    End Property
    ''' <summary>
    ''' Draws the image only when its rectangle meets the clip bounds and an image is present. It
    ''' always advances scsPtAt.X by the width so the next block starts in the right place.
    ''' </summary>
    Public Sub Render(ByVal friFace As IXTETO.MyRtf_NodeView.CFaceRenderInfo, ByVal scsRectFace As System.Drawing.Rectangle, ByRef scsPtAt As System.Drawing.Point) Implements IXTETO.MyRtf_NodeView.IBlock.Render
        Dim clip As RectangleF = friFace.m_graphics.ClipBounds
        Dim rect As New RectangleF(scsPtAt.X, scsPtAt.Y, m_scSize.Width, m_scSize.Height)
        If clip.IntersectsWith(rect) And Not m_img Is Nothing Then
            friFace.m_graphics.DrawImage(m_img, scsPtAt.X, scsPtAt.Y, m_scSize.Width, m_scSize.Height)
        End If
        scsPtAt.X += m_scSize.Width
    End Sub
    Public ReadOnly Property p_contentBound() As Myrtf_NoteTree.IContent Implements IXTETO.MyRtf_NodeView.IBlock.p_contentBound
        Get
            Return m_Picture
        End Get
    End Property
    ''' <summary>
    ''' The rectangle's height is first replaced with the picture's height. The right edge is tested
    ''' before the bottom edge, so the bottom-right corner counts as Right. Example: with the
    ''' block's right edge at 200 and mouse x at 197, the difference is 3, which is under 5, so the
    ''' result is Right.
    ''' </summary>
    Public Function GetHandleBit(ByVal scsBlockRect As System.Drawing.Rectangle, ByVal scPt As System.Drawing.Point) As EPicHndlBit
        scsBlockRect.Height = m_scSize.Height
        If scsBlockRect.Right - scPt.X < 5 Then
            Return EPicHndlBit.Right
        ElseIf scsBlockRect.Bottom - scPt.Y < 5 Then
            Return EPicHndlBit.Bottom
        End If
        Return EPicHndlBit.Body   'might want to test other handle directions
    End Function
    Public ReadOnly Property p_MouseOverCursor(ByVal scsBlockRect As Drawing.Rectangle, ByVal scAt As Point) As Cursor Implements IXTETO.MyRtf_NodeView.IBlock.p_MouseOverCursor
        Get
            Select Case GetHandleBit(scsBlockRect, scAt)
                Case EPicHndlBit.Bottom
                    Return Cursors.SizeNS
                Case EPicHndlBit.Right
                    Return Cursors.SizeWE
                Case Else
                    Return Cursors.Hand
            End Select
        End Get
    End Property
    Public ReadOnly Property p_scHeight() As Int32 Implements IXTETO.MyRtf_NodeView.IBlock.p_scHeight
        Get
            Return m_scSize.Height
        End Get
    End Property
    ''' <summary>
    ''' Only edge hits start a drag. A hit on the body returns Nothing, so no captor takes the
    ''' mouse.
    ''' </summary>
    Public Function OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal MouseArgs As Myrtf_NoteTree.CMouseArgs) As IXTETO.MyRtf_NodeView.IMouseCaptor Implements IXTETO.MyRtf_NodeView.IBlock.OnMouseDown
        Dim captor As MyRtf_NodeView.IMouseCaptor = Nothing
        Dim hb As EPicHndlBit = GetHandleBit(MouseArgs.m_scsBlock, MouseArgs.m_scAt)
        Select Case hb
            Case EPicHndlBit.Bottom, EPicHndlBit.Right
                captor = New CCaptor_Picture(Me, MouseArgs.m_scsBlock, hb, MouseArgs.m_scAt, MouseArgs.m_nodeHit)
        End Select
        Return captor
    End Function
    Public ReadOnly Property p_scDrop() As Int32 Implements IXTETO.MyRtf_NodeView.IBlock.p_scDrop
        Get
            Return m_scSize.Height
        End Get
    End Property
    Public Property p_LineInfo() As IXTETO.MyRtf_NodeView.CLineInfo Implements IXTETO.MyRtf_NodeView.IBlock.p_LineInfo
        Get
            Return m_LineInfo
        End Get
        Set(ByVal Value As IXTETO.MyRtf_NodeView.CLineInfo)
            m_LineInfo = Value
        End Set
    End Property
    Public ReadOnly Property p_scBottom() As Int32 Implements IXTETO.MyRtf_NodeView.IBlock.p_scBottom
        Get
            Return 0
        End Get
    End Property
End Class
End Namespace
