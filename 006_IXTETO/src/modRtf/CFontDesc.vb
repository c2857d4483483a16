Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Collections.ObjectModel
Imports IXTETO.Myrtf_NoteTree

Namespace modRtf

    ''' <summary>
    ''' Height (storage pixels, scale 0) and style of a font description.
    ''' </summary>
    Friend Class CFontCharacteristics
        ''' <summary>
        ''' Starts at k_iFontHeight, so the parameterless constructor gives that height with no
        ''' style bits set.
        ''' </summary>
        Friend m_pxHeight As Integer = k_iFontHeight
        Friend m_fontStyle As FontStyle = FontStyle.Regular

        Public Sub New()
        End Sub

        Public Sub New(ByVal fs As FontStyle, ByVal pxHeight As Integer)
            m_fontStyle = fs
            m_pxHeight = pxHeight
        End Sub

        ''' <summary>
        ''' Copies both fields, and FontStyle is a value, so later style changes on this object
        ''' leave chr as it was.
        ''' </summary>
        Public Sub New(ByVal chr As CFontCharacteristics)
            m_fontStyle = chr.m_fontStyle
            m_pxHeight = chr.m_pxHeight
        End Sub

        ''' <summary>
        ''' Sets or clears only the bits in fs and keeps the rest: with Bold Or Italic (3), clearing
        ''' Bold gives 3 And Not 1 = 2, which is Italic alone.
        ''' </summary>
        Private Sub SetStyleBit(ByVal fs As FontStyle, ByVal bOn As Boolean)
            If bOn Then
                m_fontStyle = m_fontStyle Or fs
            Else
                m_fontStyle = m_fontStyle And Not fs
            End If
        End Sub

        ''' <summary>
        ''' The three style properties each read and write one bit through SetStyleBit; other bits
        ''' such as Strikeout are kept in m_fontStyle but have no property here.
        ''' </summary>
        Public Property p_bBold() As Boolean
            Get
                Return (m_fontStyle And FontStyle.Bold) <> 0
            End Get
            Set(ByVal Value As Boolean)
                SetStyleBit(FontStyle.Bold, Value)
            End Set
        End Property

        Public Property p_bItalics() As Boolean
            Get
                Return (m_fontStyle And FontStyle.Italic) <> 0
            End Get
            Set(ByVal Value As Boolean)
                SetStyleBit(FontStyle.Italic, Value)
            End Set
        End Property

        Public Property p_bUnderlined() As Boolean
            Get
                Return (m_fontStyle And FontStyle.Underline) <> 0
            End Get
            Set(ByVal Value As Boolean)
                SetStyleBit(FontStyle.Underline, Value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Family and characteristics of a run of text, unscaled. Fonts are made from it per zoom
    ''' scale by modScale.GetFont.
    ''' </summary>
    Friend Class CFontDesc
        ''' <summary>
        ''' One shared instance, so changing its fields changes it for all code that reads
        ''' g_dfDefault.
        ''' </summary>
        Friend Shared g_dfDefault As New CFontDesc()

        Friend m_sFamily As String = FontFamily.GenericSansSerif.Name
        Friend m_chr As New CFontCharacteristics

        Public Sub New()
        End Sub

        Public Sub New(ByVal fd As CFontDesc)
            m_sFamily = fd.m_sFamily
            ' A new characteristics object, so changing the copy's height or style does not reach
            ' fd.
            m_chr = New CFontCharacteristics(fd.m_chr)
        End Sub

        Public Sub New(ByVal sFamily As String, ByVal chr As CFontCharacteristics)
            m_sFamily = sFamily
            ' Keeps chr itself, not a copy, so later changes made through either holder show in
            ' both.
            m_chr = chr
        End Sub

        ''' <summary>
        ''' Reads what WriteToBw wrote: family, height, style.
        ''' </summary>
        Public Sub New(ByVal br As System.IO.BinaryReader)
            ' The order string, Int32, Int32 must stay that of WriteToBw, or this field and every
            ' later one read from the stream is misread.
            m_sFamily = br.ReadString
            m_chr.m_pxHeight = br.ReadInt32
            m_chr.m_fontStyle = CType(br.ReadInt32, FontStyle)
        End Sub

        Public Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
            bw.Write(m_sFamily)
            bw.Write(m_chr.m_pxHeight)
            bw.Write(CInt(m_chr.m_fontStyle))
        End Sub

        Public ReadOnly Property p_skey() As String
            Get
                ' Joins family, height and the style as a number: family Sans, height 16 and Bold
                ' Or Italic give Sans.16.3. IsSameAs treats two descriptions with equal keys as
                ' the same font.
                Return m_sFamily & "." & m_chr.m_pxHeight.ToString & "." & CInt(m_chr.m_fontStyle).ToString
            End Get
        End Property

        ''' <summary>
        ''' Nothing gives False rather than an error.
        ''' </summary>
        Public Function IsSameAs(ByVal fd As CFontDesc) As Boolean
            Return fd IsNot Nothing AndAlso p_skey = fd.p_skey
        End Function

        ''' <summary>
        ''' Five entries, one per characteristic, under the same property names that ApplyProperties
        ''' reads back.
        ''' </summary>
        Public Function GetProperties() As Collection(Of CPropertyValue)
            Dim zProps As New Collection(Of CPropertyValue)
            zProps.Add(New CPropertyValue(k_sProp_FontFamilly, m_sFamily))
            zProps.Add(New CPropertyValue(k_sProp_Height, m_chr.m_pxHeight))
            zProps.Add(New CPropertyValue(k_sProp_Bold, m_chr.p_bBold))
            zProps.Add(New CPropertyValue(k_sProp_Italics, m_chr.p_bItalics))
            zProps.Add(New CPropertyValue(k_sProp_Underlined, m_chr.p_bUnderlined))
            Return zProps
        End Function

        ''' <summary>
        ''' A value of Nothing leaves that characteristic as it is.
        ''' </summary>
        Public Sub ApplyProperties(ByVal zProperties As Collection(Of CPropertyValue))
            Dim pv As CPropertyValue
            For Each pv In zProperties
                ' A skipped entry keeps the present value, and a property name not among the cases
                ' below is ignored as well.
                If pv.m_value IsNot Nothing Then
                    Select Case pv.m_sProperty
                        Case k_sProp_FontFamilly
                            m_sFamily = pv.p_string
                        Case k_sProp_Height
                            m_chr.m_pxHeight = pv.p_int32
                        Case k_sProp_Bold
                            m_chr.p_bBold = pv.p_boolean
                        Case k_sProp_Italics
                            m_chr.p_bItalics = pv.p_boolean
                        Case k_sProp_Underlined
                            m_chr.p_bUnderlined = pv.p_boolean
                    End Select
                End If
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A font made at one net scale, with its measures in display pixels.
    ''' </summary>
    Friend Class CFont
        Friend m_iScale As Integer
        Friend m_font As Font
        Friend m_sKey As String
        ''' <summary>
        ''' Line spacing, scaled from design units to the units of f.Size; m_iscFontHeight is this
        ''' value rounded up.
        ''' </summary>
        Friend m_scFontHeight As Double
        Friend m_iscFontHeight As Integer
        Friend m_scDrop As Integer
        Friend m_scBottom As Integer

        Public Sub New(ByVal iNetScale As Integer, ByVal f As Font, ByVal sKey As String)
            m_iScale = iNetScale
            m_font = f
            m_sKey = sKey
            Dim ff As FontFamily = f.FontFamily
            Dim dEm As Double = ff.GetEmHeight(f.Style)
            ' Each measure is f.Size times a design-unit metric over the em height: size 16, em
            ' 2048 and line spacing 2355 give 18.40, so m_iscFontHeight is 19.
            m_scFontHeight = f.Size * ff.GetLineSpacing(f.Style) / dEm
            m_iscFontHeight = CInt(Math.Ceiling(m_scFontHeight))
            ' Ascent and descent are rounded up the same way: ascent 1854 gives 14.48, so m_scDrop
            ' is 15, and descent 434 gives 3.39, so m_scBottom is 4.
            m_scDrop = CInt(Math.Ceiling(f.Size * ff.GetCellAscent(f.Style) / dEm))
            m_scBottom = CInt(Math.Ceiling(f.Size * ff.GetCellDescent(f.Style) / dEm))
        End Sub
    End Class

    Friend Class CFonts
        Inherits KeyedCollection(Of String, CFont)

        ''' <summary>
        ''' Fonts are found by the key they were made with, and adding a second CFont whose key is
        ''' already present throws ArgumentException.
        ''' </summary>
        Protected Overrides Function GetKeyForItem(ByVal item As CFont) As String
            Return item.m_sKey
        End Function
    End Class

    ''' <summary>
    ''' The check box square of a font at one scale, relative to the top left of its block, and
    ''' the offset of its middle.
    ''' </summary>
    Friend Class CFontRect
        Friend m_rectangle As Rectangle
        Friend m_scM As Integer

        Public Sub New(ByVal font As CFont)
            ' The side is 70 percent of the ascent, and the square is centred in the line height.
            ' CInt rounds halves to even: drop 15 gives 10.5, so the side is 10; height 19 gives
            ' an inset of (19 - 10) / 2 = 4.5, which becomes 4, and m_scM is 5.
            Dim scSide As Integer = CInt(font.m_scDrop * 0.7)
            Dim scInset As Integer = CInt((font.m_iscFontHeight - scSide) / 2)
            m_rectangle = New Rectangle(scInset, scInset, scSide, scSide)
            m_scM = CInt(scSide / 2)
        End Sub
    End Class

    Partial Module modScale
        Function MakeExp(ByVal fd As CFontDesc, ByVal iNetScale As Integer, ByVal sKey As String) As CFontRect
            ' Builds the square from the CFont that GetFont returns for fd at iNetScale.
            Return New CFontRect(GetFont(iNetScale, fd))
        End Function
    End Module

End Namespace
