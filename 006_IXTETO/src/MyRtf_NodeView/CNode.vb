' Lays out one tree node, bound to a CNote, as a run of blocks built from the note's content
' items, and answers positional questions about it: be offsets to lines, to oe and ce offsets and
' to pixel points, and back again, for caret movement, hit testing, selection rendering and
' invalidation. EnsureInterfacePrecalcs fixes the node's left edge and top, then
' EnsureHeadInterfaceSizePrecalcs rebuilds m_zBlocks, the face length and the header height; the
' geometry, caret and render members read those cached values, so layout has to run before them.
' Lines exist only as the IsFirstOnLine and IsLastOnLine flags on blocks, so many methods walk
' m_zBlocks from the start, subtracting block lengths and adding line heights as they go. scs
' values are scd values offset by the tree's m_ptDataOffset. The node serializes only its key.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO
Imports IXTETO.Myrtf_NoteTree
Imports IXTETO.modRtf
Imports System.Runtime.Serialization


Namespace MyRtf_NodeView

    Partial Friend Class CNode
        Implements ISerializable


        ''' <summary>
        ''' Image cache keyed by the decimal string of each id, because a Visual Basic Collection
        ''' takes string keys; it stays Nothing until the first AddImgToCache.
        ''' </summary>
        Private m_zImages As Microsoft.VisualBasic.Collection

        ''' <summary>
        ''' Width available to one line of a paragraph. Only left-aligned paragraphs use the hanging
        ''' indent; a positive scDeltaHang narrows every line after the first and a negative one
        ''' narrows only the first. With scWidthBig 500: delta 40 gives 500 for the first line and
        ''' 460 for the rest; delta -40 gives 460 for the first line and 500 for the rest.
        ''' </summary>
        Public Shared Function GetLineWidth(ByVal scWidthBig As Integer, ByVal scDeltaHang As Integer, ByVal Allignemnt As EParaAligh, ByVal Line As ELine) As Integer

            If CInt(Allignemnt) <> CInt(EParaAligh.Left) Then
                Return scWidthBig
            End If

            If scDeltaHang >= 0 Then
                If CInt(Line) = CInt(ELine.First) Then
                    Return scWidthBig
                Else
                    Return scWidthBig - scDeltaHang
                End If
            Else
                If CInt(Line) = CInt(ELine.First) Then
                    Return scWidthBig + scDeltaHang
                Else
                    Return scWidthBig
                End If
            End If
        End Function

        ''' <summary>
        ''' Feeds the node's cached face width, the pixel hanging indent from GetExtraHangingIndent
        ''' and the note's alignment into the shared overload; the Integer result widens to Double.
        ''' </summary>
        Public Function GetLineWidth(ByVal Line As ELine) As Double
            Return GetLineWidth(m_scWidth, GetExtraHangingIndent, p_Allignemnt, Line)
        End Function
        ''' <summary>
        ''' Left inset of a line inside the face, mirroring GetLineWidth so that a narrowed line
        ''' moves its left edge and keeps its right edge. For left alignment an indent of 30 gives 0
        ''' for the first line and 30 for later ones; an indent of -30 gives 30 for the first line
        ''' and 0 for later ones. Other alignments return m_scdLeft itself.
        ''' </summary>
        Public Function GetLineZLeft(ByVal Line As ELine) As Integer

            If CInt(p_Allignemnt) <> CInt(EParaAligh.Left) Then
                Return m_scdLeft
            End If

            Dim scIndent As Integer

            scIndent = GetExtraHangingIndent()

            If scIndent >= 0 Then
                If CInt(Line) = CInt(ELine.First) Then
                    Return 0
                Else
                    Return scIndent
                End If
            Else
                If CInt(Line) = CInt(ELine.First) Then
                    Return -scIndent
                Else
                    Return 0
                End If
            End If
        End Function


        ''' <summary>
        ''' Passes the values straight to the bound note; the cached blocks and heights of this node
        ''' are not rebuilt here, which is the work of EnsureHeadInterfaceSizePrecalcs.
        ''' </summary>
        Public Sub ApplyNoteProprtyValues(ByVal zPropVals As Collection(Of CPropertyValue))
            m_noteBoundTo.ApplyNoteProprtyValues(zPropVals)
        End Sub

        ''' <summary>
        ''' Alignment is read from the bound note on every call rather than cached, so it reflects
        ''' note changes even before the node is laid out again.
        ''' </summary>
        Public ReadOnly Property p_Allignemnt() As EParaAligh
            Get
                Return m_noteBoundTo.p_Allignemnt
            End Get
        End Property

        Public Property p_bIsVallid() As Boolean
            Set(ByVal Value As Boolean)

            End Set
            Get

            End Get
        End Property
        ''' <summary>
        ''' Collection.Add raises an ArgumentException when the id's key is already present, so each
        ''' id can be cached only once per node.
        ''' </summary>
        Public Sub AddImgToCache(ByVal img As System.Drawing.Image, ByVal id As Integer)
            If m_zImages Is Nothing Then
                m_zImages = New Microsoft.VisualBasic.Collection
            End If
            m_zImages.Add(img, id.ToString)
        End Sub

        ''' <summary>
        ''' Contains is checked first because indexing a Collection with a missing key raises an
        ''' exception; a missing cache or key gives Nothing.
        ''' </summary>
        Public Function GetImgFromCache(ByVal id As Integer) As System.Drawing.Image
            If m_zImages IsNot Nothing Then
                If m_zImages.Contains(id.ToString) Then
                    Return DirectCast(m_zImages(id.ToString), System.Drawing.Image)
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Height of the default font at the node's net scale, fetched through GetFont on every
        ''' read; it is the fallback line height for an empty face and the unit for the expander
        ''' square and the selection marker width.
        ''' </summary>
        Public ReadOnly Property m_scFontHeight() As Integer
            Get
                Return (GetFont(m_iNetScale, CFontDesc.g_dfDefault)).m_iscFontHeight
            End Get
        End Property
        ''' <summary>
        ''' scd of the header's bottom edge: the node top plus the laid-out header height.
        ''' </summary>
        Public ReadOnly Property p_scdHeaderBottom() As Integer
            Get
                Return m_scdTop + m_scHeadHeight
            End Get
        End Property

        ''' <summary>
        ''' Forwards the resize upward to the containing rack; a node with no tree has no rack and
        ''' the call does nothing.
        ''' </summary>
        Public Sub PropogateVirticalResizeBackToRoot()
            If p_nodesParent IsNot Nothing Then
                p_nodesParent.PropogateVirticalResizeBackToRoot()
            End If
        End Sub

        ''' <summary>
        ''' Re-lays out the header at the width derived from the cached left edge and the tree's
        ''' page width, always in Designing style. The header rectangle is read before the rebuild;
        ''' it is built from the node top, page width and header height, so a difference means the
        ''' height changed, and then sizes are propagated and the whole tree repainted. When it is
        ''' unchanged only this node's line is repainted.
        ''' </summary>
        Public Sub ReformatHeader_PropogateResizes_AndInvalidate()
            Dim scdRectHead As Rectangle
            scdRectHead = p_scdRectHeaderLine
            Me.EnsureHeadInterfaceSizePrecalcs(GetFaceWidthFromCachedValues, New CRecacheInfo(Me, m_treeParent, CTree.EDisplayStyle.Designing))
            If scdRectHead <> p_scdRectHeaderLine Then
                Me.PropogateVirticalResizeBackToRoot()
                m_treeParent.Invalidate()
            Else
                Me.InvalidateTotalLine()
            End If
        End Sub

        ''' <summary>
        ''' Finds the block holding a be offset by subtracting each block's exact length until the
        ''' remainder fits. With lengths 5 and 3, be 6 leaves 1 after the first block and lands in
        ''' the second. Offsets past the end return the last block; an empty or missing block list
        ''' returns Nothing.
        ''' </summary>
        Public Function GetBlockFromBe(ByVal be As Integer) As IBlock


            If m_zBlocks IsNot Nothing AndAlso m_zBlocks.Count > 0 Then
                For Each Block As IBlock In m_zBlocks
                    If be < Block.p_exactLen Then
                        Return Block
                    End If
                    be -= Block.p_exactLen
                Next
                Return m_zBlocks(m_zBlocks.Count - 1)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Stored as one bit of m_NodeFlags, so Copy carries it over together with the other flag
        ''' bits.
        ''' </summary>
        Public Property p_bForcedExpansion() As Boolean
            Get
                Return (m_NodeFlags And ENodeFlags.ForcedExpansion) <> 0
            End Get

            Set(ByVal Value As Boolean)
                If Value Then
                    m_NodeFlags = m_NodeFlags Or ENodeFlags.ForcedExpansion
                Else
                    m_NodeFlags = m_NodeFlags And (Not ENodeFlags.ForcedExpansion)
                End If
            End Set
        End Property


        Friend Function GetLineFromScd(ByVal d As Integer, ByRef LineHitType As ELineHitType) As Integer
            Dim scHeightCandidate As Integer
            Dim scHeight As Integer
            Dim iLine As Integer

            d = d - m_scdTop
            If d < 0 Then
                LineHitType = ELineHitType.OffTop
                Return 0
            End If


            iLine = 0

            For Each Block As IBlock In m_zBlocks
                If Block.p_bIsFirstOnLine Then
                    scHeightCandidate = Block.p_LineInfo.m_scHeight
                End If
                If d < scHeightCandidate Then
                    LineHitType = ELineHitType.OnFace
                    Return iLine
                End If
                If Block.p_bIsLastOnLine = True Then
                    d -= Block.p_LineInfo.m_scHeight
                    iLine += 1
                End If
            Next Block

            ' After the loop iLine counts every closed line, so one is taken off to report the
            ' last line for OffBottom; a node with no lines stays at 0.
            If iLine > 0 Then iLine -= 1

            LineHitType = ELineHitType.OffBottom
            Return iLine
        End Function

        Friend Sub GetNextNodeLine(ByVal iLine As Integer, ByRef ndNext As CNode, ByRef iLineNext As Integer)
            Dim iNumLines As Integer

            iNumLines = GetNumberOfLines()
            If iLine >= iNumLines - 1 Then
                ndNext = p_nodeBelow
                iLineNext = 0
            Else
                ndNext = Me
                iLineNext = iLine + 1
            End If
        End Sub
        Friend Function GetScdLineBot(ByVal iLine As Integer) As Integer
            Dim scdTop As Integer
            GetScdLineTop(iLine, scdTop)
            Return scdTop
        End Function

        ' ######################################################################################
        ' OUT   - scdLineBot - the scd of bottom of line
        ' RET   - scdLineTop -- the scd of top   of line
        ' 
        ' DOES  - given a alibe, tell me the scd of the top and bottom
        ' ######################################################################################
        Friend Function GetScdLineTop(ByVal iLine As Integer, Optional ByRef scdLineBot As Integer = Nothing) As Integer
            Dim scHeightOrBlock As Integer
            Dim scdNext As Integer
            Dim scd As Integer

            scHeightOrBlock = 0
            scd = m_scdTop

            If m_zBlocks.Count > 0 Then
                For Each Block As IBlock In m_zBlocks
                    If Block.p_bIsFirstOnLine Then
                        scHeightOrBlock = Block.p_LineInfo.m_scHeight
                    End If
                    If iLine = 0 Then
                        scdLineBot = scd + scHeightOrBlock
                        Return scd
                    End If
                    If Block.p_bIsLastOnLine = True Then
                        iLine -= 1
                        scd += scHeightOrBlock
                    End If
                Next Block
            Else
                scdLineBot = scd + m_scFontHeight
            End If

            Return scd
        End Function

        ''' <summary>
        ''' Makes a new node for the same note and copies only the flag bits; blocks, position, tree
        ''' parent and image cache start empty, so the copy has to be attached and laid out before
        ''' its geometry is used.
        ''' </summary>
        Public Function Copy() As CNode
            Dim ndNew As CNode

            ndNew = New CNode(m_noteBoundTo)
            ndNew.m_NodeFlags = m_NodeFlags
            Return ndNew
        End Function
        Public ReadOnly Property p_scFontHeight() As Integer
            Get
                Return m_scFontHeight
            End Get
        End Property
        Public ReadOnly Property p_dFaceLeft() As Integer
            Get
                Return m_scdLeft
            End Get
        End Property
        ''' <summary>
        ''' Chooses the side of a block boundary that OeToBe lands on when an oe offset falls
        ''' exactly on it.
        ''' </summary>
        Enum EFavor
            Left
            Right
        End Enum

        ''' <summary>
        ''' Converts a be offset to an oe offset. Each full block adds its length minus one, so the
        ''' last position of one block and the first of the next collapse to a single oe value. With
        ''' blocks of length 5 and 4, be 4 and be 5 both give oe 4, and be 7 gives oe 6. Offsets
        ''' past the end give the oe length of the whole face.
        ''' </summary>
        Public Function BeToOe(ByVal be As Integer) As Integer
            Dim oe As Integer

            oe = 0

            For Each Block As IBlock In m_zBlocks
                If be >= Block.p_exactLen Then
                    be -= Block.p_exactLen
                    oe += Block.p_exactLen - 1
                ElseIf be = Block.p_exactLen - 1 Then
                    be = 0
                    oe += Block.p_exactLen - 1
                Else
                    oe += be
                    Return oe
                End If
            Next Block
            Return oe
        End Function

        ''' <summary>
        ''' Reverses BeToOe by subtracting each block's length minus one. When oe lands exactly on a
        ''' block's last position, Left keeps the be at the end of that block and Right moves it to
        ''' the start of the next block, unless this is the last block. With lengths 5 and 4, oe 4
        ''' gives be 4 for Left and 5 for Right; oe 6 gives be 7.
        ''' </summary>
        Public Function OeToBe(ByVal oe As Integer, ByVal Favor As EFavor) As Integer
            Dim iBlock As Integer
            Dim be As Integer

            be = 0

            For iBlock = 0 To m_zBlocks.Count - 1
                With m_zBlocks(iBlock)
                    If oe > .p_exactLen - 1 Then
                        oe -= .p_exactLen - 1
                        be += .p_exactLen
                    Else
                        If oe = .p_exactLen - 1 Then
                            be += .p_exactLen - 1
                            If Favor = EFavor.Right And iBlock < m_zBlocks.Count - 1 Then
                                be += 1
                            End If
                        Else
                            be += oe
                        End If
                        Exit For
                    End If
                End With
            Next iBlock
            Return be
        End Function
        ''' <summary>
        ''' Moves the caret one step right. Inside a line it converts to oe, adds one and converts
        ''' back with Left favour, so a step onto a boundary lands at the end of the block on its
        ''' left; at or past the line's last position it moves to the start of the next line. -1
        ''' means no position lies to the right inside this node.
        ''' </summary>
        Public Function GetBeRightOf(ByVal ebAt As Integer) As Integer
            Dim iLine As Integer
            Dim beOffset As Integer
            Dim beFirst As Integer
            Dim beLast As Integer
            Dim oe As Integer

            ' Negative input is clamped to the face start.
            If ebAt < 0 Then ebAt = 0
            If ebAt >= p_beFaceLast Then
                Return -1
            End If


            iLine = 0
            beFirst = 0
            beLast = 0
            beOffset = 0

            ' beLast comes back as the line's last position, one before the cumulative end; only
            ' the line number and beLast are used here.
            AnalysePositionFromBe(ebAt, iLine, beOffset, beFirst, beLast)
            If ebAt < beLast Then
                oe = BeToOe(ebAt)
                Return OeToBe(oe + 1, EFavor.Left)
            Else
                Return GetBeFromLineAndBeOffset(iLine + 1, 0)
            End If
        End Function

        ' ######################################################################################
        ' OUT    - end  OFFSET after last visible char (doesnt include hidden end marker)
        '          on the line on which the given ebAt is
        ' 
        ' Notes: - if ebAt is on last line then after last char
        ' 
        ' 
        '        
        ' DOES   - return the offset into parent content at which the line 
        '          below ( MARKER IF NO PARACARETS) the line on which the given eb is. 
        '        - if there is only one line the instruction  (line above + 1) is VOID
        ' NOTES  - this method only makes sence if each SPACE is deemed to start a new line
        '        - 
        ' ######################################################################################
        Public Function GetEbEndOfLine(ByVal ebAt As Integer) As Integer

            ' AnalysePositionFromBe adds into beLast, so it and the other outputs are zeroed
            ' first. Offset -1 then asks GetBeFromLineAndBeOffset for the last position of the
            ' line's last block.
            Dim iLine As Integer
            Dim beOffset As Integer
            Dim beFirst As Integer
            Dim beLast As Integer
            iLine = 0
            beFirst = 0
            beLast = 0
            beOffset = 0

            AnalysePositionFromBe(ebAt, iLine, beOffset, beFirst, beLast)
            Return GetBeFromLineAndBeOffset(iLine, -1)
        End Function
        ''' <summary>
        ''' Finds the line holding ebAt, then offset 0 on that line gives its first be position.
        ''' </summary>
        Public Function GetEbStartOfLine(ByVal ebAt As Integer) As Integer
            Dim iLine As Integer
            Dim beOffset As Integer
            Dim beFirst As Integer
            Dim beLast As Integer
            iLine = 0
            beFirst = 0
            beLast = 0
            beOffset = 0

            AnalysePositionFromBe(ebAt, iLine, beOffset, beFirst, beLast)
            Return GetBeFromLineAndBeOffset(iLine, 0)
        End Function
        ''' <summary>
        ''' Moves the caret one step left. oe 0 is the face start, so -1 reports that nothing lies
        ''' to the left. Past the line's first position it steps one oe left with Right favour, so
        ''' landing on a boundary picks the start of the block on the right; at the line's first
        ''' position it moves to the last position of the line above.
        ''' </summary>
        Public Function GetBeLeftOf(ByVal ebAt As Integer) As Integer
            Dim iLine As Integer
            Dim beOffset As Integer
            Dim beFirst As Integer
            Dim beLast As Integer
            Dim oe As Integer

            oe = BeToOe(ebAt)
            If oe = 0 Then
                Return -1
            End If

            iLine = 0
            beFirst = 0
            beLast = 0
            beOffset = 0

            AnalysePositionFromBe(ebAt, iLine, beOffset, beFirst, beLast)
            If ebAt > beFirst Then
                Return OeToBe(oe - 1, EFavor.Right)
            Else
                Return GetBeFromLineAndBeOffset(iLine - 1, -1)
            End If
        End Function


        ' ######################################################################################
        '   OUT -------------------- iLine
        '   OUT -------------------- beOffset
        '   OUT -------------------- beFirst exact begin of line below (or last line if no below)
        '   OUT -------------------- beLast  -- ending AFTER last char  
        '
        ' -----------------------------------------------------------------
        '
        ' so .. if beLast is say 20 it is on the square after the last char
        ' of the line . thats why you cant insert the caret there ..!!!!!!!!!!!!!!!
        '
        '----------------------------------------------------------------
        ' DOES   - given a be offset tell me
        '          1- the line number
        '          2- the offset of the beAt from the beFitst (beOffset)
        '          3- the beFirst of this line (beFirst)
        '          4- the beLast 2 positions AFTER the last char of line
        ' 
        ' ######################################################################################
        Public Sub AnalysePositionFromBe(ByVal beAt As Integer, ByRef iLine As Integer, ByRef beOffset As Integer, ByRef beFirst As Integer, ByRef beLast As Integer)
            Dim Block As IBlock                                     ' the block that WILL contain the beAt
            Dim bFound As Boolean

            iLine = 0
            beFirst = 0
            bFound = False
            For Each Block In m_zBlocks
                If bFound = False Then
                    If beAt < Block.p_exactLen Then
                        beOffset = beAt
                        bFound = True
                    Else
                        beAt -= Block.p_exactLen
                    End If
                End If
                beLast += Block.p_exactLen
                If Block.p_bIsLastOnLine = True Then
                    If bFound = True Then
                        ' The cumulative end lies one past the line's last position, so one is
                        ' taken off before returning.
                        beLast -= 1
                        Return
                    End If
                    iLine += 1
                    beFirst = beLast
                End If
            Next
        End Sub
        ' ######################################################################################
        '   RET - be based on a previous 0 and going along to be
        ' ######################################################################################
        Public Function CeToBe(ByVal ce As Integer) As Integer
            Dim be As Integer

            be = 0

            For Each Block As IBlock In m_zBlocks
                If Block.p_exactLen < ce Then
                    If Block.p_bChopped = True Then
                        ce -= (Block.p_exactLen - 1)
                        be += Block.p_exactLen
                    Else
                        ce -= Block.p_exactLen
                        be += Block.p_exactLen
                    End If
                Else
                    ' ce equal to a normal block's length ends at that block's end; for a chopped
                    ' block the walk goes on with one ce unit left, so it lands one position into
                    ' the next block.
                    If Block.p_exactLen = ce Then
                        If Block.p_bChopped = True Then
                            be += Block.p_exactLen
                            ce -= (Block.p_exactLen - 1)
                        Else
                            be += ce
                            Return be
                        End If
                    Else
                        be += ce
                        Return be
                    End If
                End If
            Next Block

            Return be
        End Function

        ''' <summary>
        ''' Moves the node vertically without re-layout; every line, caret and hit position is
        ''' derived from m_scdTop, so shifting it moves the whole face.
        ''' </summary>
        Public Sub SetNewDataTop(ByVal scdTop As Integer)
            If m_scdTop <> scdTop Then
                m_scdTop = scdTop
            End If
        End Sub

        ''' <summary>
        ''' Marks this node and forwards the warning to the containing rack, which is the tree's
        ''' Nodes collection.
        ''' </summary>
        Public Sub PropogateResizeWarningBackToRoot()
            p_bSizeCompromized = True
            If p_rnParent Is Nothing = False Then
                p_rnParent.PropogateResizeWarningBackToRoot()
            End If
        End Sub

        Public Property p_bSizeCompromized() As Boolean
            Set(ByVal Value As Boolean)
                If Value = True Then
                    m_NodeFlags = m_NodeFlags Or ENodeFlags.SizeComporomized
                Else
                    m_NodeFlags = m_NodeFlags And (Not ENodeFlags.SizeComporomized)
                End If
            End Set
            Get
                Return (m_NodeFlags And ENodeFlags.SizeComporomized) <> 0
            End Get
        End Property

        Friend ReadOnly Property p_scdLeft() As Integer
            Get
                Return m_scdLeft
            End Get
        End Property

        ''' <summary>
        ''' Converts a be offset to a ce offset, the inverse of CeToBe. Lengths of chopped blocks
        ''' are held in ceOffset and folded into ce only when a normal block completes or at the
        ''' end. ceOffset is added to, not reset, so it must start at 0. With a chopped block of 5
        ''' and a normal block of 4, be 7 gives ce 6 and eBlockOffset 2. The result is capped at the
        ''' note's p_ceLast.
        ''' </summary>
        Friend Function BeToCe(ByVal be As Integer, Optional ByRef b As IBlock = Nothing, Optional ByRef eBlockOffset As Integer = 0, Optional ByRef ceOffset As Integer = 0) As Integer
            Dim ce As Integer
            ce = 0
            For Each b In m_zBlocks
                If be = 0 Then
                    ' eBlockOffset is legal, but ceOffset is not.
                    ' it should be equal to the last ceOffset
                    eBlockOffset = 0
                    Exit For
                End If

                If b.p_exactLen < be Then
                    If b.p_bChopped = True Then
                        ceOffset += (b.p_exactLen - 1)
                    Else
                        ce += (ceOffset + b.p_exactLen)
                        ceOffset = 0
                    End If
                    be -= b.p_exactLen
                ElseIf b.p_exactLen = be Then
                    If b.p_bChopped = True Then
                        ceOffset += (be - 1)
                    Else
                        ce += (be + ceOffset)
                        ceOffset = 0
                    End If
                    be = 0
                Else
                    ceOffset += be
                    eBlockOffset = be
                    Exit For
                End If
            Next b
            ce += ceOffset
            Dim ceLast As Integer
            ceLast = m_noteBoundTo.p_ceLast
            ' When capped, the block outputs move to the last position of the block held in b and
            ' of the content it is bound to.
            If ce > ceLast Then
                ce = ceLast
                If b IsNot Nothing Then
                    eBlockOffset = b.p_exactLen - 1
                    ceOffset = b.p_contentBound.p_exactLen - 1
                End If
            End If
            Return ce
        End Function


        ''' <summary>
        ''' Counts blocks flagged as closing a line; an empty block list gives 0.
        ''' </summary>
        Public Function GetNumberOfLines() As Integer
            Dim iNumLines As Integer
            iNumLines = 0
            For Each Block As IBlock In m_zBlocks
                If Block.p_bIsLastOnLine Then
                    iNumLines += 1
                End If
            Next Block
            Return iNumLines
        End Function

        ''' <summary>
        ''' Index of the last line, 0 when there are no lines, so it is never negative.
        ''' </summary>
        Public Function GetLastLine() As Integer
            Dim iNumLines As Integer
            iNumLines = GetNumberOfLines()
            If iNumLines > 0 Then
                Return iNumLines - 1
            Else
                Return 0
            End If
        End Function
        Public Function GetBeFromLineAndBeOffset(ByVal iLine As Integer, ByVal beOffset As Integer) As Integer
            Dim be As Integer

            be = 0
            If iLine = -1 Then
                iLine = GetNumberOfLines() - 1
            End If

            For Each Block As IBlock In m_zBlocks
                If iLine = 0 Then
                    If beOffset >= 0 Then
                        be += beOffset
                        Return be
                    End If
                    If Block.p_bIsLastOnLine Then
                        be += Block.p_exactLen - 1
                        Return be
                    End If
                    be += Block.p_exactLen
                Else
                    be += Block.p_exactLen
                    If Block.p_bIsLastOnLine = True Then
                        iLine -= 1
                    End If
                End If
            Next
            Return be
        End Function

        ''' <summary>
        ''' Turns a horizontal pixel offset, measured from the face left edge, into a be offset on a
        ''' line. On the target line the line's left inset is removed, then block widths are
        ''' subtracted until the remainder falls within a block, whose GetBeFromScOffset gives the
        ''' position inside it. A point past the line's last block returns that line's last
        ''' position. iLine -1 means the last line.
        ''' </summary>
        Public Function GetBeFromLineAndScOffset(ByVal iLine As Integer, ByVal scX As Integer) As Integer
            Dim Block As IBlock
            Dim be As Integer
            Dim bEndSeen As Boolean
            Dim LineInfo As CLineInfo

            If iLine = -1 Then iLine = GetNumberOfLines() - 1

            bEndSeen = False
            be = 0

            For Each Block In m_zBlocks
                If Block.p_bIsFirstOnLine Then
                    LineInfo = Block.p_LineInfo
                    If iLine <= 0 Then
                        scX -= LineInfo.m_sczLeft
                    End If
                End If
                If iLine <= 0 Then
                    If scX <= Block.p_scWidth Then
                        be += Block.GetBeFromScOffset(m_treeParent.m_graphicsAdhoc, scX, m_treeParent.p_DisplayStyle)
                        bEndSeen = True
                        Exit For
                    End If
                    If Block.p_bIsLastOnLine = True Then
                        be += Block.p_exactLen - 1
                        bEndSeen = True
                        Exit For
                    End If
                    be += Block.p_exactLen
                    scX -= Block.p_scWidth
                Else
                    be += Block.p_exactLen
                    If Block.p_bIsLastOnLine = True Then
                        iLine -= 1
                    End If
                End If
            Next Block

            If bEndSeen = False Then
                ' something possible on a different line
                be -= 1
                'pretty much go back one eb
            End If

            Return be
        End Function
        ' ######################################################################################
        '   given a be offset, return the li
        ' ######################################################################################
        Public Function GetLineFromBe(ByVal be As Integer) As Integer
            Dim iLine As Integer
            Dim beFirst As Integer
            Dim beOffset As Integer
            Dim beLast As Integer
            iLine = 0
            beFirst = 0
            beOffset = 0
            beLast = 0
            AnalysePositionFromBe(be, iLine, beOffset, beFirst, beLast)
            Return iLine
        End Function

        Public Function GetCaretUp(ByVal be As Integer, ByVal dAtX As Integer) As Integer
            Dim iLine As Integer

            iLine = GetLineFromBe(be)
            If iLine > 0 Then
                Return GetBeFromLineAndScOffset(iLine - 1, dAtX - p_dFaceLeft)
            Else
                Return -1
            End If

        End Function
        ''' <summary>
        ''' Same as GetCaretUp for the line below; -1 means the caret is already on the last line.
        ''' </summary>
        Public Function GetCaretDown(ByVal be As Integer, ByVal dAtX As Integer) As Integer
            Dim iLine As Integer
            iLine = GetLineFromBe(be)
            If (iLine < GetNumberOfLines() - 1) Then
                Return GetBeFromLineAndScOffset(iLine + 1, dAtX - p_dFaceLeft)
            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Converts a be offset to the scd point of its caret position. Each block's line top comes
        ''' from scYNext, which grows by the line height at every closing block; X restarts at the
        ''' face left edge plus the line inset at each line's first block, then adds the widths of
        ''' passed blocks. The block holding be adds its own pixel offset. Without a tree the node's
        ''' top-left corner is returned.
        ''' </summary>
        Public Function GetScdFromBe(ByVal be As Integer) As System.Drawing.Point
            Dim ptScd As Point
            Dim Block As IBlock
            Dim bLineFirst As Boolean
            Dim bParaStart As Boolean
            Dim scYNext As Integer
            Dim LineInfo As CLineInfo
            Dim scdRectFace As Rectangle


            ptScd.X = m_scdLeft
            ptScd.Y = m_scdTop
            If m_treeParent IsNot Nothing = True Then
                scdRectFace = GetScdRectFace()

                bParaStart = True
                bLineFirst = True
                LineInfo = Nothing
                scYNext = m_scdTop


                For Each Block In m_zBlocks
                    ptScd.Y = scYNext

                    If Block.p_bIsFirstOnLine = True Then

                        LineInfo = Block.p_LineInfo
                        ptScd.X = m_scdLeft + LineInfo.m_sczLeft
                    End If
                    bLineFirst = False
                    If be = Block.p_exactLen - 1 Then
                        ptScd.X += Block.GetScOffsetFromBe(m_treeParent.m_graphicsAdhoc, be, m_treeParent.p_DisplayStyle)
                        Exit For
                    ElseIf be < Block.p_exactLen Then
                        ptScd.X += Block.GetScOffsetFromBe(m_treeParent.m_graphicsAdhoc, be, m_treeParent.p_DisplayStyle)
                        Exit For
                    Else
                        be -= Block.p_exactLen
                        ptScd.X += Block.p_scWidth
                    End If
                    If Block.p_bIsLastOnLine = True Then

                        ' LineInfo was set by this line's first block, which always comes before
                        ' the block that closes the line.
                        scYNext += LineInfo.m_scHeight
                    End If
                Next Block
            End If
            Return ptScd
        End Function

        ''' <summary>
        ''' Computes the caret rectangle in scs values and asks the tree to scroll it into view; a
        ''' node with no tree does nothing.
        ''' </summary>
        Public Sub EnsureCaret(ByVal exactAt As Integer)
            Dim ptScd As Rectangle
            Dim iNetScale As Integer

            If m_treeParent IsNot Nothing = True Then
                iNetScale = m_iNetScale
                ptScd = GetCaretRect(exactAt)
                m_treeParent.EnsureCaret(ptScd, Me)
            End If
        End Sub
        ''' <summary>
        ''' Finds the line of the block holding exactAt and returns a clone of its line info and the
        ''' line height; the clone leaves the block's own info untouched. From that block the scan
        ''' stops at the first block that opens or closes a line, which is on the same line. Without
        ''' a match the first block's info is used; an empty node returns 0 and leaves the outputs
        ''' as passed.
        ''' </summary>
        Public Function GetLineDetails(ByVal exactAt As Integer, ByRef LineInfo As CLineInfo, ByRef bAt As IBlock) As Integer
            Dim Block As IBlock
            Dim b As Boolean

            bAt = GetBlockFromBe(exactAt)
            b = False
            If bAt IsNot Nothing Then
                For Each Block In m_zBlocks
                    If Block Is bAt Then b = True
                    If b And (Block.p_bIsFirstOnLine Or Block.p_bIsLastOnLine) Then
                        LineInfo = Block.p_LineInfo.Clone
                        Return LineInfo.m_scHeight
                    End If
                Next
            End If
            If m_zBlocks.Count > 0 Then
                bAt = m_zBlocks(0)
                LineInfo = bAt.p_LineInfo.Clone
                Return bAt.p_LineInfo.m_scHeight
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Pixel size of the hanging indent. The note's indent and its indent plus the absolute
        ''' hanging indent are both converted by the tree and subtracted, so the gap matches the two
        ''' indents as the tree draws them. The sign follows the note's hanging indent; a negative
        ''' result narrows the first line in GetLineWidth and GetLineZLeft.
        ''' </summary>
        Public Function GetExtraHangingIndent() As Integer
            ' out - extra indetnt at the end of the line

            Dim dsNextTotal As Integer
            Dim dsFirstTotal As Integer
            Dim scExtraIndent As Integer

            dsNextTotal = m_noteBoundTo.m_iIndent + Math.Abs(m_noteBoundTo.m_iHangingIndent)
            dsFirstTotal = m_noteBoundTo.m_iIndent


            scExtraIndent = m_treeParent.GetAbsScIndentFromIndent(dsNextTotal) - m_treeParent.GetAbsScIndentFromIndent(dsFirstTotal)

            If m_noteBoundTo.m_iHangingIndent < 0 Then scExtraIndent = -scExtraIndent

            Return scExtraIndent

        End Function
        ''' <summary>
        ''' Builds the caret rectangle in scs values. X and the line top come from GetScdFromBe; the
        ''' font is the one the tree reports for the insertion point, found from the ce offset, or
        ''' the default. The caret is lowered by the line's drop minus the font's drop so the two
        ''' drops meet, and its height is the font's drop plus bottom. Without a tree or line info
        ''' the function ends with an empty Rectangle.
        ''' </summary>
        Public Function GetCaretRect(ByVal exactAt As Integer) As Rectangle
            Dim ptScd As Point
            Dim font As CFont
            Dim LineInfo As CLineInfo

            If m_treeParent IsNot Nothing Then
                Dim bAt As IBlock
                Dim iLine As Integer
                Dim scDrop As Integer
                Dim fd As CFontDesc
                Dim InsertionPermission As EInsertionPermission
                Dim scsRect As Rectangle

                ptScd = GetScdFromBe(exactAt)
                bAt = Nothing
                LineInfo = Nothing
                iLine = GetLineDetails(exactAt, LineInfo, bAt)
                If Not (bAt Is Nothing) And LineInfo IsNot Nothing Then
                    scDrop = LineInfo.m_scDrop
                    fd = Nothing
                    InsertionPermission = EInsertionPermission.None
                    m_treeParent.AnalysieInsertionPoint(m_noteBoundTo, BeToCe(exactAt), fd, InsertionPermission)
                    If fd Is Nothing Then fd = CFontDesc.g_dfDefault
                    font = GetFont(m_iNetScale, fd)
                    ' A line drop smaller than the font's is raised to it, so the caret is never
                    ' lifted above the line top.
                    If scDrop < font.m_scDrop Then
                        scDrop = font.m_scDrop
                    End If
                    ptScd.Y += scDrop - font.m_scDrop
                    ' The caret is 2 pixels wide.
                    scsRect = New Rectangle(ptScd, New Size(2, font.m_scDrop + font.m_scBottom))
                    scsRect.Offset(m_treeParent.m_ptDataOffset)
                    Return scsRect
                End If
            End If
        End Function

        ''' <summary>
        ''' Key comes from the bound note; p_sKey and the serialized record both read it here.
        ''' </summary>
        Public ReadOnly Property m_sKey() As String
            Get
                Return m_noteBoundTo.p_sKey
            End Get
        End Property
        Friend ReadOnly Property p_scdTop() As Integer
            Get
                Return m_scdTop
            End Get
        End Property
        ''' <summary>
        ''' Bottom edge in scd values; the whole node height is the header height, so this equals
        ''' p_scdHeaderBottom.
        ''' </summary>
        Friend ReadOnly Property p_scdBottom() As Integer
            Get
                Return m_scdTop + Me.p_scWholeNodeHeight
            End Get
        End Property

        Friend ReadOnly Property p_scTotalHeght() As Integer
            Get
                Return m_scHeadHeight
            End Get
        End Property
        Friend ReadOnly Property p_scHeadeHeght() As Integer
            Get
                Return m_scHeadHeight
            End Get
        End Property
        Friend ReadOnly Property p_iNetRelScale() As Integer
            Get
                Return 0
            End Get
        End Property
        Public Sub Update(ByVal g As Graphics)

        End Sub

        ''' <summary>
        ''' DtoR, RtoD and RptToDpt pass a fixed scale of 0 to modScale, not m_iNetScale.
        ''' </summary>
        Public Function DtoR(ByVal d As Integer) As Double
            Return IXTETO.modRtf.modScale.DtoR(d, 0)
        End Function

        Public Function RtoD(ByVal r As Double) As Integer
            Return IXTETO.modRtf.modScale.RtoD(r, 0)
        End Function

        Public Function RptToDpt(ByVal rPt As PointF) As Point
            Return IXTETO.modRtf.modScale.RptToDpt(rPt, 0)
        End Function

        Public ReadOnly Property p_bMeasuringNodes() As Boolean
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' This and the scs properties below are scd values plus the tree's m_ptDataOffset.
        ''' </summary>
        Public ReadOnly Property p_scsLeft() As Integer
            Get
                Return m_treeParent.m_ptDataOffset.X + m_scdLeft
            End Get
        End Property
        Public ReadOnly Property p_scsTop() As Integer
            Get
                Return m_treeParent.m_ptDataOffset.Y + m_scdTop
            End Get
        End Property

        Public ReadOnly Property p_scsBottom() As Integer
            Get
                Return m_treeParent.m_ptDataOffset.Y + m_scdTop + Me.p_scWholeNodeHeight
            End Get
        End Property
        ''' <summary>
        ''' Body height is the header height alone; nothing below the header is added.
        ''' </summary>
        Public ReadOnly Property p_scWholeBodyHeight() As Integer
            Get
                Dim scTotal As Integer
                ' out  -- height of rect including grid
                ' does - gght of node including decending branches as well as
                ' renderable stuff
                scTotal = m_scHeadHeight

                Return scTotal

            End Get
        End Property

        Public ReadOnly Property p_scsWholeNodeBottom() As Integer
            Get
                Return m_treeParent.m_ptDataOffset.Y + m_scdTop + Me.p_scWholeNodeHeight
            End Get
        End Property
        Public Overridable Sub TearDown()
        End Sub
        ''' <summary>
        ''' Checks only this node's key; no other nodes are searched.
        ''' </summary>
        Public Function GetNodeFromKey(ByVal sKey As String) As CNode
            If Me.p_sKey = sKey Then
                Return Me
            Else
                Return Nothing
            End If
        End Function

        Public Sub ClearAllSelectionFlags()

        End Sub
        Public ReadOnly Property p_nodesParent() As CRackOfNodes
            Get
                Return p_rnParent
            End Get
        End Property
        Public Overridable Sub Event_DoubleClick()
        End Sub
        ''' <summary>
        ''' The three invalidation methods differ only in the rectangle: the whole node from the
        ''' face left edge across the total page width, the header line from x 0 across the page
        ''' width, or the node line from x 0 across the total page width.
        ''' </summary>
        Public Sub InvalidateTotal()
            If m_treeParent IsNot Nothing = True Then
                m_treeParent.Invalidate(Me.p_scsRectWholeNode_Total)
            End If
        End Sub

        Public Sub InvalidateHeaderLine()
            If m_treeParent IsNot Nothing = True Then
                m_treeParent.Invalidate(Me.GetScsRectHeaderLine)
            End If
        End Sub

        Public Sub InvalidateTotalLine()
            If m_treeParent Is Nothing = False Then
                m_treeParent.Invalidate(Me.p_scsRectTotalNodeLine)
            End If
        End Sub
        ''' <summary>
        ''' Removes the node from the tree's Nodes rack; a node with no tree is left alone.
        ''' </summary>
        Friend Sub Remove()
            If p_rnParent IsNot Nothing Then
                p_rnParent.Remove(Me)
            End If
        End Sub
        ''' <summary>
        ''' Detaches the node from its tree. Afterwards p_rnParent is Nothing, so the node has no
        ''' index, siblings or rack, and the guarded methods such as the invalidations and
        ''' EnsureCaret do nothing.
        ''' </summary>
        Friend Sub Invallidate()
            m_treeParent = Nothing
        End Sub
        Public Overridable Sub Event_TextChangedByUser()
        End Sub
        Public Overridable Sub Event_MouseDragStarted(ByVal e As MouseEventArgs)

        End Sub
        ''' <summary>
        ''' By default refuses every drop by setting the effect to None.
        ''' </summary>
        Public Overridable Sub Event_DragDrop(ByVal drgevent As DragEventArgs)
            drgevent.Effect = DragDropEffects.None
        End Sub

        ''' <summary>
        ''' Bit set holding ForcedExpansion and SizeComporomized, read and written through
        ''' p_bForcedExpansion and p_bSizeCompromized.
        ''' </summary>
        Private m_NodeFlags As ENodeFlags


        ''' <summary>
        ''' Position in the tree's Nodes rack; a detached node reports 0, the same as the first
        ''' node.
        ''' </summary>
        Public ReadOnly Property p_index() As Integer
            Get

                ' out - iNode
                '
                ' does - the index of node unther p_rnParent
                If p_rnParent IsNot Nothing Then
                    Return p_rnParent.IndexOf(Me)
                End If
                Return 0
            End Get
        End Property

        ' ################  next and previous
        Public ReadOnly Property p_nodeAbove() As CNode

            Get
                Return Me.p_nodePrevious

            End Get

        End Property

        ''' <summary>
        ''' Returns the node one place earlier in the rack; index 0, which includes a detached node,
        ''' gives Nothing.
        ''' </summary>
        Public ReadOnly Property p_nodePrevious() As CNode
            Get

                ' ----------------------------------------------- initt

                Dim iNode As Integer

                iNode = Me.p_index
                If iNode > 0 Then
                    Return p_rnParent(iNode - 1)
                End If

                Return Nothing

            End Get
        End Property

        ''' <summary>
        ''' Returns the node one place later; the last node and a detached node give Nothing.
        ''' </summary>
        Public ReadOnly Property p_nodeNext() As CNode
            Get

                ' ----------------------------------------------- initt

                Dim iNode As Integer

                iNode = Me.p_index
                If p_rnParent IsNot Nothing AndAlso iNode < p_rnParent.Count - 1 Then
                    Return p_rnParent(iNode + 1)
                End If

                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Default property so a node can be indexed by direction; directions other than Up and
        ''' Down give Nothing.
        ''' </summary>
        Default Public ReadOnly Property p_nodeRelative(ByVal d As EVDirection) As CNode
            Get

                Select Case d
                    Case EVDirection.Down
                        Return Me.p_nodeBelow


                    Case EVDirection.Up
                        Return Me.p_nodeAbove


                    Case Else
                        Return Nothing


                End Select
            End Get
        End Property

        Public ReadOnly Property p_nodeBelow() As CNode


            Get
                Return Me.p_nodeNext
            End Get
        End Property

        Friend Function GetGlobalIndexSlowly() As Integer


        End Function

        Public Sub EnsureVisible()
            If m_treeParent IsNot Nothing = True Then
                m_treeParent.EnsureNodeVisible(Me)
            End If
        End Sub
        Friend Overridable Sub OnBeforeExpand()


        End Sub
        Friend Overridable Sub OnAfterExpand()

        End Sub
        Friend Overridable Sub OnBeforeContract()
        End Sub


        Friend Overridable Sub OnAfterContract()
        End Sub
        Friend Overridable Sub OnAfterSelect()
        End Sub
        Public ReadOnly Property p_scsExpander() As System.Drawing.Rectangle
            Get
                Return m_treeParent.DrectToCrect(Me.p_scdBigExpander)
            End Get
        End Property


        Public Function GetIndentSlowly() As Integer
        End Function

        ''' <summary>
        ''' Last be position of the face, clamped to 0; p_beFaceLast gives -1 instead while no
        ''' layout has run.
        ''' </summary>
        Public ReadOnly Property p_beLast() As Integer
            Get
                If m_exactFaceLen > 0 Then
                    Return (m_exactFaceLen - 1)
                Else
                    Return 0
                End If

            End Get
        End Property

        ''' <summary>
        ''' All three vertical cases go to the header hit test, because the header is the whole
        ''' node; GetBeFromScPoint clamps points above or below into the node.
        ''' </summary>
        Public Function GetPartHitFromDataPt(ByVal scdPt As System.Drawing.Point) As CHitResult
            Dim scdBottom As Integer
            Dim HitResult As CHitResult

            ' out -- EPartHit, parenttht node it applies to and if EPartHit.Face then iBlock and ibl of block ot
            scdBottom = Me.p_scdBottom

            HitResult = Nothing
            If scdPt.Y < m_scdTop Then
                HitResult = GetHeaderPartHitFromDataPt(scdPt)

            ElseIf scdPt.Y < m_scdTop + m_scHeadHeight Then
                HitResult = GetHeaderPartHitFromDataPt(scdPt)


            Else
                HitResult = GetHeaderPartHitFromDataPt(scdPt)


            End If

            Return HitResult
        End Function


        Public ReadOnly Property p_iNetScale() As Integer
            Get
                Return m_iNetScale
            End Get
        End Property

        ''' <summary>
        ''' Hit tests a point: the be offset, whether a block was actually hit and that block's scd
        ''' rectangle come from GetBeFromScPoint, and points left of the face are tagged as the
        ''' handle rather than the face.
        ''' </summary>
        Public Function GetHeaderPartHitFromDataPt(ByVal scdPt As System.Drawing.Point) As CHitResult
            ' out -- EPartHit, parentht node it applies to and if EPartHit.Face then iBlock and ibl of block ot
            Dim iLineType As EActualBlockHit
            Dim cpBlock As Integer
            Dim HitResult As CHitResult
            Dim scdHit As Rectangle

            iLineType = EActualBlockHit.Unkown
            cpBlock = GetBeFromScPoint(scdPt, scdHit, iLineType)
            HitResult = New CHitResult(Me, cpBlock, iLineType, scdHit)

            If scdPt.X < m_scdLeft Then
                HitResult.m_NodeHitBit = ENodeHitBit.Handle
            Else
                HitResult.m_NodeHitBit = ENodeHitBit.Face
            End If
            Return HitResult
        End Function
        ''' <summary>
        ''' Returns this node when the scd point lies inside its whole node rectangle.
        ''' </summary>
        Public Function GetNodeFromDataPt(ByVal ptScd As System.Drawing.Point) As CNode
            If p_scdRectWholeNode.Contains(ptScd) Then
                Return Me
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Half-open range: the top row counts as inside, the bottom row does not.
        ''' </summary>
        Friend Function IsScdYInside(ByVal scdY As Integer) As Boolean
            ' should really be overriden for a A

            Return ((scdY >= p_scdTop) And (scdY < p_scdBottom))

        End Function

        Public ReadOnly Property p_rnParentSpace() As CRackOfNodes
            Get
                Return p_nodesParent
            End Get
        End Property
        ''' <summary>
        ''' Only left-aligned paragraphs are indented; the tree converts the note's indent level to
        ''' pixels.
        ''' </summary>
        Public Function GetIndentAmount() As Integer
            If p_Allignemnt = EParaAligh.Left Then
                Return m_treeParent.GetAbsScIndentFromIndent(m_noteBoundTo.m_iIndent)
            Else
                Return 0
            End If
        End Function

        ' ----------------------------------------
        Friend Function GetFaceWidthFromCachedValues() As Integer
            Return m_treeParent.m_scPageWidth - (m_scdLeft + 10)    ' iOseCaretTail 
        End Function

        ''' <summary>
        ''' Net scale of the last layout; m_scFontHeight and the caret font read it.
        ''' </summary>
        Private m_iNetScale As Integer = 0
        ''' <summary>
        ''' Top of the node in scd values; every line and caret position is computed from it.
        ''' </summary>
        Private m_scdTop As Integer
        ' scd of top - bc no header and no selection grid
        ' will be the top of the selection grid ( 1 or 0 ) higher
        ' than the header top. you dont wanna know the abu header
        ' hence the room for the checkbox is (-1)
        ' SO we add 1 for check and 1 for data and minus 1 for grid and we get

        Private m_exactFaceLen As Integer = 0
        ' m_Dirt  EDIRT
        ' exact be of the end ie len of the face
        Private m_scWidth As Integer = 0
        ' total width which is total gons across - hangig indent


        Friend m_zBlocks As New Collection(Of IBlock)


        ''' <summary>
        ''' Face left edge in scd values: indent plus the tree's left margin, set by
        ''' EnsureInterfacePrecalcs.
        ''' </summary>
        Private m_scdLeft As Integer
        ''' <summary>
        ''' Laid-out height of all lines, or the default font height for an empty face.
        ''' </summary>
        Private m_scHeadHeight As Integer = 0                ' headheight
        ''' <summary>
        ''' Note whose content, indents, alignment and key this node shows.
        ''' </summary>
        Friend m_noteBoundTo As CNote
        ''' <summary>
        ''' Tree that supplies page widths, graphics, offsets and indent conversion; many members
        ''' read it without a Nothing check, so they need the node attached.
        ''' </summary>
        Private m_treeParent As CTree


        ''' <summary>
        ''' Positions and lays out the node for a pass that stacks nodes downward. m_scdLeft is set
        ''' first because the face width is derived from it; the node top is stored, and layout runs
        ''' only for a positive face width. The returned value is the top for the next node: 100
        ''' with a 40-pixel header gives 140, while a skipped layout returns 100 unchanged.
        ''' </summary>
        Friend Function EnsureInterfacePrecalcs(ByVal ri As CRecacheInfo, ByVal scdTop As Integer) As Integer


            m_scdLeft = GetIndentAmount() + m_treeParent.p_scLeftMargin
            Dim font As CFont
            font = GetFont(ri.m_iNetScale, CFontDesc.g_dfDefault)

            m_iNetScale = ri.m_iNetScale

            Dim scFaceWidth As Integer
            scFaceWidth = GetFaceWidthFromCachedValues()

            m_scdTop = scdTop

            If scFaceWidth > 0 Then
                Me.EnsureHeadInterfaceSizePrecalcs(scFaceWidth, ri)
                scdTop += Me.p_scHeadeHeght
                Dim ri1 As CRecacheInfo
                ri1 = New CRecacheInfo(ri, ri.m_iNetScale)
            End If
            Return scdTop
        End Function

        ''' <summary>
        ''' Rebuilds the blocks from scratch: m_zBlocks is replaced with a new collection, so block
        ''' references taken earlier no longer belong to the node. One CAddBlockArgs carries the
        ''' width, left edge, default font, current line state and the target collection while each
        ''' content item adds its blocks in order; afterwards the face length and header height are
        ''' read back from it.
        ''' </summary>
        Public Sub EnsureHeadInterfaceSizePrecalcs(ByVal scWidth As Integer, ByVal ri As CRecacheInfo)
            Dim iOverall As Integer
            Dim dCumulativeHeight As Double
            Dim AddBlockArgs As CAddBlockArgs
            Dim i As Integer
            Dim fontDefault As CFont

            iOverall = 0
            m_zBlocks = New Collection(Of IBlock)

            fontDefault = modScale.GetFont(ri.m_iNetScale, CFontDesc.g_dfDefault)

            ' With no default font nothing is laid out and the block list stays empty, while the
            ' other cached sizes keep their old values.
            If fontDefault IsNot Nothing Then
                m_scWidth = scWidth

                AddBlockArgs = New CAddBlockArgs
                AddBlockArgs.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes
                AddBlockArgs.m_fNetScaledDefault = fontDefault
                AddBlockArgs.m_fontDefault = fontDefault
                AddBlockArgs.m_iNumLines = 0

                AddBlockArgs.m_scWidth = scWidth
                AddBlockArgs.m_scdLeft = m_scdLeft
                AddBlockArgs.m_zBlocks = Me.m_zBlocks

                AddBlockArgs.m_LineInfo = New CLineInfo
                AddBlockArgs.m_nodeTarget = Me
                AddBlockArgs.m_tree = Me.p_treeParent

                AddBlockArgs.m_Line = ELine.First

                dCumulativeHeight = 0
                i = 1
                For Each ndba As IContent In m_noteBoundTo.m_zContentItems
                    ' Tells each content item whether it is the final one; i counts from 1 to
                    ' match Count.
                    AddBlockArgs.m_bLastContent = (i = m_noteBoundTo.m_zContentItems.Count)
                    ndba.AddBlocks(ri, AddBlockArgs, dCumulativeHeight)
                    i += 1
                Next

                AddBlockArgs.SetLastBlocInListAsLastBlockOnLine()
                m_exactFaceLen = AddBlockArgs.m_exactFaceLen

                ' A face is at least one position long, so p_beFaceLast is never negative after
                ' layout.
                If m_exactFaceLen = 0 Then m_exactFaceLen = 1

                If AddBlockArgs.m_iNumLines = 0 Then
                    AddBlockArgs.m_iNumLines = 1
                End If

                ' An empty note still takes one default font height.
                m_scHeadHeight = AddBlockArgs.m_scParagraphHeight
                If m_scHeadHeight = 0 Then
                    m_scHeadHeight = CInt(fontDefault.m_scFontHeight)
                End If
            End If
        End Sub

        Public ReadOnly Property p_bIsExpandable() As Boolean
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Row-unit fractions plus the expander and tag positions for one node at one scale, built
        ''' by MakeHatBits.
        ''' </summary>
        Structure CHatBits
            Friend m_iNetScale As Integer
            Friend m_scRowUnit As Integer
            Friend m_scHalfRowUnit As Integer
            Friend m_scQtrRowUnit As Integer
            Friend m_sc8thRowUnit As Integer

            Friend m_scExpRect As Rectangle
            Friend m_scTagRight As Integer
        End Structure

        ''' <summary>
        ''' Derives fractions of the row unit and places the expander square left of the face. With
        ''' a row unit of 16: half 8, quarter 4, eighth 2, so the 8-by-8 expander sits 12 pixels
        ''' left of the face and 4 below its top, and the tag ends 16 pixels left of the face. The /
        ''' operator gives a Double and CInt rounds halves to even, so a row unit of 18 gives a
        ''' quarter of 4.
        ''' </summary>
        Friend Function MakeHatBits(ByVal ri As CRenderInfo) As CHatBits
            Dim hb As CHatBits
            Dim ptScd As Point


            ' ----------------------------------------------- init

            hb = New CHatBits
            ptScd = New Point
            ' ----------------------------------------------- pt.Y

            ptScd.Y = m_scdTop + m_treeParent.m_ptDataOffset.Y
            ptScd.X = m_scdLeft + m_treeParent.m_ptDataOffset.X
            hb.m_iNetScale = ri.m_iNetScale

            hb.m_scRowUnit = modScale.GetScRowUnit(hb.m_iNetScale)
            hb.m_scHalfRowUnit = CInt(modScale.GetScRowUnit(hb.m_iNetScale) / 2)
            hb.m_scQtrRowUnit = CInt(modScale.GetScRowUnit(hb.m_iNetScale) / 4)
            hb.m_sc8thRowUnit = CInt(modScale.GetScRowUnit(hb.m_iNetScale) / 8)

            ' ---------------------------------------------- expander
            ' height = heilo ( rowheigh / 2 )
            ' width  = record sel w - ( 2 * icon padding )
            ' pt.y   = pt.y
            ' 
            ' 
            hb.m_scExpRect.Height = hb.m_scHalfRowUnit
            hb.m_scExpRect.Width = hb.m_scHalfRowUnit
            hb.m_scExpRect.X = ptScd.X - (hb.m_scRowUnit - hb.m_scQtrRowUnit)
            hb.m_scExpRect.Y = ptScd.Y + hb.m_scQtrRowUnit

            ' ---------------------------------------------- men tag
            ' 
            hb.m_scTagRight = ptScd.X - hb.m_scRowUnit

            Return hb

        End Function
        ''' <summary>
        ''' Offsets the scd whole node rectangle by the given point; p_scsRectWholeNode passes the
        ''' tree's data offset.
        ''' </summary>
        Friend Function GetScsRectWholeNode(ByVal ptData As System.Drawing.Point) As System.Drawing.Rectangle
            '
            '
            '   NOTE   - is it possible to simply call MakeHatBits and then access
            '              hb.mo_gxScsExpRect without processingal the aunt calc nonsense
            '              of that method?
            '              
            Dim scsRect As Rectangle
            scsRect = p_scdRectWholeNode
            scsRect.Offset(ptData)
            Return scsRect
        End Function

        Public ReadOnly Property p_scsRectWholeNode() As Rectangle
            Get
                Return Me.GetScsRectWholeNode(m_treeParent.m_ptDataOffset)
            End Get
        End Property
        ''' <summary>
        ''' Whole node height is the header height; nothing below the header is counted.
        ''' </summary>
        Public ReadOnly Property p_scWholeNodeHeight() As Integer
            Get
                Return m_scHeadHeight
            End Get
        End Property
        ''' <summary>
        ''' The _Total rectangles span the tree's m_scTotalPageWidth, the others m_scPageWidth; both
        ''' start at the face left edge here.
        ''' </summary>
        Public ReadOnly Property p_scdRectWholeNode_Total() As Rectangle
            Get
                Dim scdRect As Rectangle

                ' --------------------------------------------- init

                scdRect = New Rectangle(m_scdLeft, m_scdTop, m_treeParent.m_scTotalPageWidth - m_scdLeft, Me.p_scWholeNodeHeight)
                Return scdRect
            End Get
        End Property
        Public ReadOnly Property p_scsRectWholeNode_Total() As System.Drawing.Rectangle
            Get

                ' ----------------------------------------------------- init

                Dim sRect As Rectangle

                ' ----------------------------------------------------- init

                sRect = p_scdRectWholeNode_Total
                sRect.Offset(m_treeParent.m_ptDataOffset)
                Return sRect
            End Get

        End Property
        Public ReadOnly Property p_scdRectWholeNode() As System.Drawing.Rectangle
            Get
                Dim scdRect As Rectangle

                scdRect = New Rectangle(m_scdLeft, m_scdTop, m_treeParent.m_scPageWidth - m_scdLeft, Me.p_scWholeNodeHeight)
                Return scdRect
            End Get
        End Property
        Public ReadOnly Property p_scsRectTotalNodeLine() As System.Drawing.Rectangle
            Get

                ' ----------------------------------------------------- init

                Dim sRect As Rectangle

                ' ----------------------------------------------------- init

                sRect = Me.p_scdRectTotalNodeLine
                sRect.Offset(m_treeParent.m_ptDataOffset)
                Return sRect
            End Get

        End Property


        ''' <summary>
        ''' Node line from x 0, so it also covers the handle area left of the face.
        ''' </summary>
        Public ReadOnly Property p_scdRectTotalNodeLine() As System.Drawing.Rectangle
            Get

                ' -----------------------------------------------------

                Dim scdRect As Rectangle

                scdRect = New Rectangle(0, m_scdTop, m_treeParent.m_scTotalPageWidth, Me.p_scWholeNodeHeight)
                Return scdRect

            End Get

        End Property
        Public ReadOnly Property p_scdRectWholeNodeLine() As System.Drawing.Rectangle
            Get
                Dim scdRect As Rectangle

                scdRect = New Rectangle(0, m_scdTop, m_treeParent.m_scPageWidth, Me.p_scWholeNodeHeight)
                Return scdRect
            End Get

        End Property

        ''' <summary>
        ''' Header line rectangles are already in scs values and start at x 0 plus the data offset.
        ''' </summary>
        Friend Function GetScsRectHeaderLine_Total() As Rectangle
            Dim scsRect As New Rectangle(0 + m_treeParent.m_ptDataOffset.X, Me.m_scdTop + m_treeParent.m_ptDataOffset.Y, m_treeParent.m_scTotalPageWidth, m_scHeadHeight)
            Return scsRect
        End Function
        Friend Function GetScsRectHeaderLine() As Rectangle

            Dim scsRect As New Rectangle(0 + m_treeParent.m_ptDataOffset.X, Me.m_scdTop + m_treeParent.m_ptDataOffset.Y, m_treeParent.m_scPageWidth, m_scHeadHeight)
            Return scsRect
        End Function
        ''' <summary>
        ''' Handle area: from x 0 to the face left edge, one header high, offset by ptData.
        ''' </summary>
        Friend Function GetScsRectHandle(ByVal ptData As Point) As Rectangle
            Dim scsRect As New Rectangle(0 + ptData.X, m_scdTop + ptData.Y, m_scdLeft, m_scHeadHeight)
            Return scsRect
        End Function
        ''' <summary>
        ''' Square one default font height on a side, at the face's top-left corner.
        ''' </summary>
        Public ReadOnly Property p_scdBigExpander() As Rectangle
            Get
                Dim scdRect As Rectangle

                scdRect = New Rectangle(m_scdLeft, m_scdTop, Me.m_scFontHeight, Me.m_scFontHeight)
                Return scdRect
            End Get
        End Property


        ''' <summary>
        ''' Reads GetScsRectHeaderLine, so the value includes the tree's data offset;
        ''' ReformatHeader_PropogateResizes_AndInvalidate compares two readings taken around a
        ''' re-layout.
        ''' </summary>
        Friend ReadOnly Property p_scdRectHeaderLine() As Rectangle
            Get
                Return GetScsRectHeaderLine()
            End Get
        End Property

        ''' <summary>
        ''' Face rectangle in scd values: from the face left edge to the page width, one header
        ''' high.
        ''' </summary>
        Friend Function GetScdRectFace() As Rectangle
            Dim scdRect As Rectangle

            scdRect = New Rectangle(m_scdLeft, m_scdTop + 0, m_treeParent.m_scPageWidth - m_scdLeft, m_scHeadHeight)
            Return scdRect
        End Function
        Friend Function GetScsRectFace() As Rectangle
            Dim scsRect As Rectangle

            scsRect = Me.GetScdRectFace
            scsRect.Offset(m_treeParent.m_ptDataOffset)
            Return scsRect
        End Function


        ''' <summary>
        ''' Half the default font height below the node top.
        ''' </summary>
        Public Function GetTopLineScd() As Integer

            ' out -- scd --> top pixl of top line of face

            Return m_scdTop + CInt(m_scFontHeight / 2)
        End Function

        ''' <summary>
        ''' Draws the node when its scs rectangle meets the clip. Header selection comes from the
        ''' selection traverse, the background is filled when the header takes part in a selection,
        ''' then blocks are gathered line by line and each whole line is drawn with its blocks
        ''' aligned on the largest drop. It reports RanOffTheBottom when a line would pass the clip
        ''' bottom while only whole lines are wanted, or when the clip ends above the node.
        ''' </summary>
        Friend Function Render(ByVal ri As CRenderInfo) As ERowListRenderResult

            ' |------------------ b - tag and text - is a square with a side = iw + oh
            '  |----------- c  - the headers icon -- is also a square  with a side = iw
            '    Horizontal Dividing Line
            '    Selection Grid ( only bottom )


            Dim Block As IBlock
            Dim g As Graphics
            Dim LineInfo As CLineInfo
            Dim ptScd As Point
            Dim result As ERowListRenderResult


            g = ri.m_graphics
            result = ERowListRenderResult.OK

            With Me

                Dim scsRect As Rectangle

                scsRect = Me.GetScsRectWholeNode(m_treeParent.m_ptDataOffset)
                If ri.m_scsClip.IntersectsWith(scsRect) = True Then


                    Dim bInClipRect As Boolean
                    Dim backgrounding As EBackgroundStatus
                    Dim scdHead As Rectangle
                    Dim c1 As Integer
                    Dim brushDkBack As Brush
                    Dim brushBack As Brush
                    Dim brushText As Brush
                    Dim PenDkFore As Pen
                    Dim PenFore As Pen
                    Dim NormalLineFore As Pen
                    Dim scFont As Integer
                    Dim riHead As CRenderInfo


                    scdHead = New Rectangle(m_scdLeft + m_treeParent.m_ptDataOffset.X, m_scdTop + m_treeParent.m_ptDataOffset.Y, m_scWidth, m_scHeadHeight)

                    riHead = New CRenderInfo(ri)

                    ' ---------------------------------------------------- bCtrl
                    Dim selectionTraverse As CSelectionTraverse = Nothing
                    Dim headSelection As EHeaderSelectionType
                    Dim SelectionItem As CSelectionPart = Nothing

                    headSelection = EHeaderSelectionType.NotSelected


                    ' Selection is looked up only while the pass is not yet past the selection
                    ' end; an After result switches both ri and the header's info into
                    ' post-selection mode, and ri carries that state on after this node.
                    If (ri.m_PostSelection = EPostSelection.No) And (ri.m_SelectionTraverse IsNot Nothing) Then
                        headSelection = ri.m_SelectionTraverse.GetHeaderSelection(Me, selectionTraverse, SelectionItem)
                        If headSelection = EHeaderSelectionType.After Then
                            ri.m_PostSelection = EPostSelection.Yes
                            riHead.m_PostSelection = EPostSelection.Yes
                            riHead.m_SelectionTraverse = Nothing
                        End If
                    End If

                    riHead.m_SelectionTraverse = selectionTraverse

                    ' ---------------------------------------------------- init

                    bInClipRect = False
                    scFont = m_scFontHeight
                    backgrounding = ri.m_BackgroundStatus
                    Dim stateSelected As ESelectedState
                    stateSelected = ESelectedState.None


                    ' A wholly selected node, or a background already in progress, is highlighted;
                    ' the selected state depends on whether the tree has focus and shows its
                    ' selection.
                    If (headSelection = EHeaderSelectionType.WholeNode) Or backgrounding <> EBackgroundStatus.Empty Then
                        backgrounding = EBackgroundStatus.Highlighted
                        riHead.m_BackgroundStatus = EBackgroundStatus.Filled
                        If m_treeParent.Focused = True And m_treeParent.HideSelection = False Then
                            stateSelected = ESelectedState.Selected
                        Else
                            stateSelected = ESelectedState.SelectedOff
                        End If
                        riHead.m_BackgroundStatus = EBackgroundStatus.Highlighted
                    End If


                    brushBack = p_treeParent.p_brushBack(stateSelected)
                    brushText = p_treeParent(stateSelected)
                    NormalLineFore = p_treeParent.p_penFore(stateSelected, ri.m_SubListOccupied)
                    PenDkFore = p_treeParent.p_penDarkFore(stateSelected)
                    PenFore = p_treeParent.p_penFore(stateSelected, ri.m_SubListOccupied)
                    brushDkBack = p_treeParent.p_brushLabel(stateSelected)


                    ' ---------------------------------------------------- compute if in clip rect


                    bInClipRect = (ri.m_scsClip.IntersectsWith(scdHead))


                    ' Fills only when the incoming background is not already highlighted, so an
                    ' enclosing highlight is not painted over again.
                    If ri.m_BackgroundStatus <> EBackgroundStatus.Highlighted Then
                        Select Case headSelection
                            Case EHeaderSelectionType.After, EHeaderSelectionType.PartialContent, EHeaderSelectionType.WholeContent, EHeaderSelectionType.WholeNode

                                g.FillRectangle(Brushes.RoyalBlue, Me.GetScsRectHeaderLine_Total())
                                riHead.m_BackgroundStatus = EBackgroundStatus.Highlighted
                        End Select

                    End If
                    If bInClipRect = True Then
                        ' Render -- if ScsRect of caret intervcept scrrect of face
                        '
                        Dim fri As CFaceRenderInfo

                        fri = New CFaceRenderInfo

                        fri.m_graphics = ri.m_graphics
                        fri.m_iNetScale = ri.m_iNetScale            '  m_iNetScale
                        fri.m_BackgroundStatus = backgrounding
                        fri.m_DisplayStyle = CTree.EDisplayStyle.Designing
                        fri.m_tree = m_treeParent
                        fri.m_nodeRendering = Me

                        Dim SelectingItem As ESelectionPart
                        SelectingItem = ESelectionPart.None
                        ' Sets the selection range relative to this face; the Negative and
                        ' Positive values stretch the range past either end, while partial parts
                        ' use their exact top and bottom.
                        Select Case headSelection
                            Case EHeaderSelectionType.WholeContent
                                fri.beSelectRelStart = EOrthoCoords.Negative
                                fri.beSelectRelEnd = EOrthoCoords.Positive
                            Case Else
                                If SelectionItem IsNot Nothing = True Then
                                    SelectingItem = SelectionItem.m_SelectionPart
                                    Select Case SelectingItem
                                        Case ESelectionPart.ContentAll
                                            fri.beSelectRelEnd = EOrthoCoords.Positive
                                        Case ESelectionPart.ContentStart

                                            fri.beSelectRelStart = SelectionItem.m_exactTop
                                            fri.beSelectRelEnd = EOrthoCoords.Positive
                                        Case ESelectionPart.ContentEnd

                                            fri.beSelectRelStart = EOrthoCoords.Negative
                                            fri.beSelectRelEnd = SelectionItem.m_exactBottom
                                        Case ESelectionPart.ContentBoth

                                            fri.beSelectRelStart = SelectionItem.m_exactTop
                                            fri.beSelectRelEnd = SelectionItem.m_exactBottom
                                    End Select

                                End If
                        End Select
                        Dim scsRectFace As Rectangle

                        scsRectFace = Me.GetScsRectFace
                        ptScd = scsRectFace.Location

                        Dim scdFaceTop As Integer

                        scdFaceTop = ptScd.Y
                        Dim scWidth As Integer
                        Dim scHeight As Integer

                        ' Render -- if ScsRect of head intervcept scrrect of face

                        scHeight = m_scFontHeight

                        scWidth = 0
                        Dim scBigCaretWidth As Integer
                        scBigCaretWidth = CInt(m_scFontHeight / 5)

                        ' Render --------- aline by aline

                        scHeight = 0
                        Dim zLineBlocks As New Collection(Of IBlock)


                        Dim scdWidthTotal As Integer

                        Dim scWidthTotal As Integer

                        scdWidthTotal = 0


                        scWidthTotal = 0
                        LineInfo = Nothing

                        c1 = 0

                        For Each Block In m_zBlocks

                            ' c1 tracks the largest drop on the current line; each block is then
                            ' lowered by c1 minus its own drop so their drops meet.
                            If c1 < Block.p_scDrop Then c1 = Block.p_scDrop

                            If Block.p_bIsFirstOnLine Then

                                scHeight = Block.p_LineInfo.m_scHeight
                                LineInfo = Block.p_LineInfo
                            End If

                            scWidthTotal += Block.p_scWidth

                            zLineBlocks.Add(Block)
                            If Block.p_bIsLastOnLine = True Then
                                ' A line is drawn if it ends above the clip bottom, or always when
                                ' partial lines are allowed; the first line that fails ends the
                                ' loop.
                                If scdFaceTop + LineInfo.m_scHeight < ri.m_scsClip.Bottom Or ri.m_LastWholeLine = EUptoLastWholeLine.No Then
                                    ri.m_scLowestRender = scdFaceTop + Block.p_LineInfo.m_scHeight

                                    ri.m_iNumLinesRendered += 1

                                    ptScd = scsRectFace.Location
                                    ptScd.X += LineInfo.m_sczLeft


                                    ' A range that began before this line and has not ended yet
                                    ' gets a marker just left of the line start.
                                    If fri.beSelectRelStart < EOrthoCoords.Null And fri.beSelectRelEnd >= EOrthoCoords.Null Then

                                        ptScd.Y = scdFaceTop
                                        g.FillRectangle(Brushes.Blue, New Rectangle(ptScd.X - scBigCaretWidth, ptScd.Y, scBigCaretWidth, Block.p_LineInfo.m_scHeight))
                                    End If

                                    For Each bCh As IBlock In zLineBlocks


                                        ptScd.Y = scdFaceTop + (c1 - bCh.p_scDrop)
                                        bCh.Render(fri, scsRectFace, ptScd)
                                        ' Shifting both ends by each block's length keeps the
                                        ' range relative to the next block to be drawn.
                                        fri.beSelectRelStart = fri.beSelectRelStart - bCh.p_exactLen
                                        fri.beSelectRelEnd = fri.beSelectRelEnd - bCh.p_exactLen
                                        If bCh.p_bIsLastOnLine = True Then
                                            If fri.beSelectRelStart < EOrthoCoords.Null And fri.beSelectRelEnd >= EOrthoCoords.Null Then

                                                ptScd.Y = scdFaceTop
                                                g.FillRectangle(Brushes.Blue, New Rectangle(ptScd.X, ptScd.Y, scBigCaretWidth, Block.p_LineInfo.m_scHeight))

                                            End If

                                        End If

                                    Next bCh

                                    ' The next line starts one line height lower, with the
                                    ' collected blocks and largest drop reset.
                                    scdFaceTop += scHeight
                                    scWidth = 0
                                    zLineBlocks = New Collection(Of IBlock)
                                    c1 = 0

                                Else
                                    result = ERowListRenderResult.RanOffTheBottom
                                    Exit For
                                End If
                            End If

                        Next Block
                    End If
                ElseIf ri.m_scsClip.Bottom < Me.p_scsTop Then
                    result = ERowListRenderResult.RanOffTheBottom
                End If

            End With
            Return result
        End Function

        ''' <summary>
        ''' Builds an end point holding this node's index and sets the offset on its last element.
        ''' </summary>
        Friend Function MakeEndPoint(ByVal beOffset As Integer) As CEndPoint
            Dim ep As CEndPoint

            ep = MakeEndPointStack()
            If ep IsNot Nothing = True Then
                With ep.p_epLast
                    .m_beOffset = beOffset
                End With
            End If
            Return ep
        End Function
        Public Function MakeEndPointStack() As CEndPoint

            ' ------------------------------------------------- init

            Dim ep As CEndPoint
            ep = New CEndPoint

            ' ------------------------------------------------- init

            ep.m_indexAt = Me.p_index
            Return ep

        End Function
        ''' <summary>
        ''' Face length minus one: -1 before any layout, and at least 0 afterwards because layout
        ''' keeps the length at 1 or more.
        ''' </summary>
        Public ReadOnly Property p_beFaceLast() As Integer
            Get
                Return m_exactFaceLen - 1
            End Get

            ' returns the LAST eb of the FACE of this node.
            ' expandable nodes


        End Property

        ''' <summary>
        ''' Hit tests an scd point and returns a be offset, with Y clamped into the node. Lines not
        ''' containing Y add their full lengths. On the matching line a point at or left of the face
        ''' edge stops at the line start, a point in the line's left inset steps back one position,
        ''' a point inside a block asks that block for the offset and sets ActualBlockHit to Yes,
        ''' and a point past the line's end gives its last position. scdBlock returns the last block
        ''' rectangle tested.
        ''' </summary>
        Public Function GetBeFromScPoint(ByVal scdPt As System.Drawing.Point, ByRef scdBlock As Rectangle, Optional ByRef ActualBlockHit As EActualBlockHit = EActualBlockHit.Unkown) As Integer

            ' ------------------------------------------- intvallid stuff
            Dim be As Integer
            Dim scHeight As Integer
            Dim scTopLine As Integer

            Dim Block As IBlock
            Dim bFirstLine As Boolean
            Dim bFirstBlock As Boolean
            Dim scdRectFace As Rectangle
            Dim bDown As Boolean
            Dim scdTop As Double
            Dim scd As Integer
            Dim bFace As Boolean
            Dim LineInfo As CLineInfo


            bDown = False
            If scdPt.Y < m_scdTop Then
                scdPt.Y = m_scdTop
                bDown = True
            ElseIf scdPt.Y > Me.p_scdBottom Then
                scdPt.Y = Me.p_scdBottom - 1
                bDown = True
            End If

            ActualBlockHit = EActualBlockHit.No

            ' --------------------------------------------------- initt

            be = 0
            scdRectFace = GetScdRectFace()
            bFirstBlock = True
            bFirstLine = True
            scdBlock.Height = m_scFontHeight
            scdBlock.Y = scdRectFace.Location.Y
            scdTop = scdRectFace.Location.Y
            bFace = False
            LineInfo = Nothing

            For Each Block In m_zBlocks
                If Block.p_bIsFirstOnLine Then
                    LineInfo = Block.p_LineInfo
                    scd = scdRectFace.X + LineInfo.m_sczLeft
                    scdBlock.X = scd

                    If bFirstBlock = False Then
                        If bFace Then
                            bFace = False
                            Exit For
                        End If
                        scdBlock.X = scd
                        scdTop += scHeight
                        scdBlock.Y = CInt(scdTop)
                    End If
                    scHeight = Block.p_LineInfo.m_scHeight
                    scdBlock.Height = scHeight
                End If

                If Block.p_bIsFirstOnLine Then
                    ' Both ends are inclusive, so a Y on the border between two lines matches the
                    ' upper one: with a 20-pixel line at 100, Y 120 still hits it.
                    bFace = ((scdPt.Y >= scdBlock.Y) And (scdPt.Y <= scdBlock.Y + scHeight))
                End If
                If bFace Then
                    If Block.p_bIsFirstOnLine Then
                        If scdPt.X <= scdRectFace.Location.X Then
                            bFace = False
                            Exit For
                        ElseIf scdPt.X < scdBlock.X Then
                            ' Steps back to the previous line's last position; on the first line
                            ' be is 0 and the line start is kept.
                            If be > 0 Then
                                be -= 1
                                Exit For
                            End If
                        End If
                    End If

                    ' This block is exactly why you must make the dettth exact and
                    ' this shortens it by 1 char. 

                    scdBlock.Width = Block.p_scWidth
                    If scdBlock.Contains(scdPt) Then
                        ActualBlockHit = EActualBlockHit.Yes
                        be += Block.GetBeFromScOffset(m_treeParent.m_graphicsAdhoc, scdPt.X - scdBlock.X, m_treeParent.p_DisplayStyle)
                        bFace = False
                        Exit For
                    Else
                        be += Block.p_exactLen
                        If Block.p_bIsLastOnLine = True Then
                            ' Past the end of the hit line its last position is used, not the
                            ' start of the next line.
                            be -= 1
                            Exit For
                        End If
                        scdBlock.X += Block.p_scWidth
                    End If
                Else
                    ' this is when CElement is not on line yet
                    be += Block.p_exactLen
                End If
                If Block.p_bIsLastOnLine = True Then
                    bFirstLine = False
                End If
                bFirstBlock = False
            Next Block


            Return be


        End Function


        ''' <summary>
        ''' Wraps a be offset in an end point tied to this node's index.
        ''' </summary>
        Public Function GetEndPoint(ByVal be As Integer) As CEndPoint
            Dim ep As CEndPoint

            ' -------------------------------------------------------------- init
            ' 
            '                                        
            ep = MakeEndPointStack()


            ' -------------------------------------------------------------- maoo


            ep.p_epLast.m_beOffset = be
            Return ep

        End Function
        ''' <summary>
        ''' Points on or above the face top map to 0, points below its bottom to the last position,
        ''' and the rest are hit tested.
        ''' </summary>
        Public Function GetEndPoint(ByVal scdPt As System.Drawing.Point) As CEndPoint
            Dim scdFace As Rectangle
            Dim beOffset As Integer
            scdFace = GetScdRectFace()
            beOffset = 0
            If scdPt.Y <= scdFace.Top Then
                beOffset = 0
            ElseIf scdPt.Y > scdFace.Bottom Then
                beOffset = p_beFaceLast
            Else
                beOffset = GetBeFromScPoint(scdPt, Nothing)
            End If

            Return GetEndPoint(beOffset)
        End Function
        Public Sub Init()

        End Sub
        ''' <summary>
        ''' Binds the node to its note; it has no tree, position or blocks until p_treeParent is set
        ''' and layout runs.
        ''' </summary>
        Public Sub New(ByVal note As CNote)
            ' calls tne, init
            Me.Init()
            m_noteBoundTo = note
        End Sub
        Public ReadOnly Property p_sKey() As String
            Get
                Return Me.m_sKey
            End Get
        End Property
        Public Overridable ReadOnly Property p_iImg() As Integer
            Get
                Return -1
            End Get
        End Property
        Public Overridable ReadOnly Property p_colorBackground() As Color
            Get
                Return Color.White
            End Get
        End Property
        Public Overridable ReadOnly Property p_colorForeground() As Color
            Get
                Return Color.Black
            End Get
        End Property
        ''' <summary>
        ''' Setting the tree only assigns the field; the node is neither laid out nor added to the
        ''' tree's Nodes here.
        ''' </summary>
        Friend Property p_treeParent() As CTree
            Set(ByVal Value As CTree)
                If m_treeParent IsNot Value Then
                    m_treeParent = Value
                End If

            End Set
            Get
                Return m_treeParent
            End Get
        End Property
        ''' <summary>
        ''' Every node of a tree shares the tree's single Nodes rack, so indexes and siblings are
        ''' positions in that flat list.
        ''' </summary>
        Friend ReadOnly Property p_rnParent() As CRackOfNodes

            Get
                ' out - if parent tree is null then the parent will return as parent
                '       nothing will be returned

                If m_treeParent IsNot Nothing Then
                    Return m_treeParent.Nodes
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Forwards the size change to the tree when the node is attached.
        ''' </summary>
        Public Sub Event_ListChangedSize()
            '
            '   THERE IS A FUNCITON CALLED Me.Event Changes ).
            '   i may be able to eliminate this if i just call
            '   the tree each time
            '
            If Me.p_treeParent Is Nothing = False Then
                Me.p_treeParent.Event_NodeTreeChangedSize()
            End If
        End Sub


        ''' <summary>
        ''' Writes an Int16 tag, the Int32 node count and then each node's record from WriteToBw.
        ''' </summary>
        Friend Shared Sub WriteNodeListToDisk(ByVal nodes As CRackOfNodes, ByVal bw As BinaryWriter)

            '  paarameterise - blocktype && blockSize
            bw.Write(CShort(&H0S))
            bw.Write(nodes.Count)
            For Each nd As CNode In nodes
                nd.WriteToBw(bw)
            Next nd
        End Sub
        ''' <summary>
        ''' A node's record is an Int16 tag followed by its note key, which BinaryWriter writes as a
        ''' length-prefixed string.
        ''' </summary>
        Public Sub WriteToBw(ByVal bw As BinaryWriter)
            bw.Write(CShort(&H4S))
            bw.Write(Me.m_sKey)
        End Sub

        ''' <summary>
        ''' Serializes the same record WriteToBw produces, buffered in memory and stored as one byte
        ''' array under the name binary; Flush runs before ToArray so every written byte is in the
        ''' stream.
        ''' </summary>
        Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
            Dim nSer As Integer
            Dim bytes As Byte()
            Dim ms As System.IO.MemoryStream
            Dim bw As System.IO.BinaryWriter

            nSer = 0
            ms = New System.IO.MemoryStream
            bw = New System.IO.BinaryWriter(ms)
            Me.WriteToBw(bw)
            bw.Flush()
            bytes = ms.ToArray
            info.AddValue("binary", bytes)

        End Sub

    End Class


End Namespace
