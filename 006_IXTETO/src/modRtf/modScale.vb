Namespace modRtf

Partial Module modScale

  Private m_zFonts As New CFonts
  Private m_zFontRects As New Collection
  Friend k_iFontHeight As Integer = 15

  Friend k_lcNonScaledFontLineHeight As Integer

  'cripes - this is so for precise hit detection we can find out which font size (and maybe which font) to use, so our rects are as exacto as possible
  Function MakeExpKey(ByVal iNetScale As Integer) As String
    Return "F" & iNetScale.ToString
  End Function
  Function GetExp(ByVal fd As CFontDesc, ByVal iNetScale As Integer) As CFontRect
    Dim sKey As String

    ' The key joins the description key and the scale, so each fd gets its own CFontRect at
    ' each scale.
    sKey = MakeFontKey(fd, iNetScale)
    If m_zFontRects.Contains(sKey) Then
      Return CType(m_zFontRects(sKey), CFontRect)
    Else
      Dim r As CFontRect = MakeExp(fd, iNetScale, sKey)
      m_zFontRects.Add(r, sKey)
      Return r
    End If
  End Function
  ''' <summary>
  ''' Each zoom step multiplies by 1.1 going up and by 0.9 going down, so the steps do not cancel.
  ''' Scale +1 followed by -1 gives 1.1 * 0.9 = 0.99, not 1. Scale 2 gives 1.21 and scale -2 gives
  ''' 0.81.
  ''' </summary>
  Public Function ScaleToMultiplier(ByVal iScale As Integer) As Double
    If iScale > 0 Then
      Return 1.0 * 1.1 ^ iScale
    ElseIf iScale < 0 Then
      Return 1.0 * 0.9 ^ (-iScale)
    Else
      Return 1.0
    End If
  End Function
  Public Function DtoR(ByVal d As Integer, ByVal iScale As Integer) As Double
    Return d * ScaleToMultiplier(iScale)
  End Function
  ''' <summary>
  ''' This multiplies by the scale factor, the same as DtoR. The only difference is that the result
  ''' is rounded to Integer. For display-to-storage use SCToLC.
  ''' </summary>
  Public Function RtoD(ByVal r As Double, ByVal iScale As Integer) As Integer
    Return CInt(r * ScaleToMultiplier(iScale))
  End Function
  Public Function RptToDpt(ByVal rPt As Drawing.PointF, ByVal iScale As Integer) As Point
    Dim dPt As New Point(RtoD(rPt.X, iScale), RtoD(rPt.Y, iScale))
    Return dPt
  End Function

  ''' <summary>
  ''' Measures the default font at scale 0. Its height becomes the unscaled row unit returned by
  ''' GetLCRowUnit.
  ''' </summary>
  Sub New()
    Dim f As CFont = MakeFont(New CFontDesc(), 0, "")
    k_lcNonScaledFontLineHeight = CInt(f.m_scFontHeight)
  End Sub

  Public Function LCrectToSC(ByVal lcRect As Rectangle, ByVal iNetScale As Integer) As Rectangle
    Dim scRect As New Rectangle(LCptToSCpt(lcRect.Location, iNetScale), LCszToSCsz(lcRect.Size, iNetScale))
    Return scRect
  End Function
  Public Function MakeFontKey(ByVal fd As CFontDesc, ByVal iNetScale As Integer) As String
    ' The key joins the description key and the scale, so each description gets one cached font
    ' per zoom level. Nothing is ever evicted.
    Return "F" & fd.p_skey & "." & iNetScale.ToString
  End Function

  Public Function MakeFont(ByVal fd As CFontDesc, ByVal iNetScale As Integer, ByVal sKey As String) As CFont

    Dim d As Double = LCtoSCdbl(fd.m_chr.m_pxHeight, iNetScale)
    ' The pixel size is rounded with CInt. A scaled height under 0.5 gives 0, and Font rejects
    ' sizes of 0 or less with an ArgumentException.
    Dim f As New Font(New FontFamily(fd.m_sFamily), CInt(d), fd.m_chr.m_fontStyle, GraphicsUnit.Pixel)

    Return New CFont(iNetScale, f, sKey)
  End Function

  Public Function GetFont(ByVal iNetScale As Integer, ByVal fd As CFontDesc) As CFont

    Dim sKey As String = MakeFontKey(fd, iNetScale)
    If m_zFonts.Contains(sKey) Then
      Return CType(m_zFonts.Item(sKey), CFont)
    Else
      Dim f As CFont = MakeFont(fd, iNetScale, sKey)
      m_zFonts.Add(f)
      Return f
    End If

  End Function

#Region "'Sets and Gets"

#Region "'Scaling - from LC to SC"

  Public Function GetScRowUnit(ByVal iNetScale As Integer) As Integer
    Return LCtoSC(GetLCRowUnit, iNetScale)
  End Function
  Public Function GetLCRowUnit() As Integer
    Return k_lcNonScaledFontLineHeight
  End Function

#End Region

#End Region
  Friend Function GetSingleScIndent(ByVal iNetScale As Integer) As Integer
    ' An indent is three row units. With 15-pixel rows at scale 0 that is 45.
    Return GetScRowUnit(iNetScale) * 3
  End Function

#Region "'LCtoSC"

  Friend Function LCtoSCdbl(ByVal lc As Integer, ByVal iScale As Integer) As Double
    Return lc * ScaleToMultiplier(iScale)
  End Function

  ''' <summary>
  ''' should more properly be StorageToDisplay (but that would have quadrupple the descriptive letters)   3/11/10
  ''' </summary>
  ''' <param name="lc"></param>
  ''' <param name="iScale"></param>
  ''' <returns></returns>
  Friend Function LCtoSC(ByVal lc As Integer, ByVal iScale As Integer) As Integer
    Return CInt(lc * ScaleToMultiplier(iScale))
  End Function

#End Region '"LCtoSC"

#Region "'SCtoLC"

  ''' <summary>
  ''' should more properly be DisplayToStorage (but that would have quadrupple the descriptive letters)     3/11/10
  ''' </summary>
  ''' <param name="sc"></param>
  ''' <param name="iScale"></param>
  ''' <returns></returns>
  Friend Function SCToLC(ByVal sc As Double, ByVal iScale As Integer) As Integer
    ' Dividing by the multiplier undoes LCtoSC only up to rounding. At scale -5 the multiplier is
    ' 0.59049, so 1 becomes CInt(0.59) = 1 and converts back to CInt(1.69) = 2.
    Return CInt(sc / ScaleToMultiplier(iScale))
  End Function
  Friend Function SCToLC(ByVal sc As Integer, ByVal iScale As Integer) As Integer
    Return CInt(sc / ScaleToMultiplier(iScale))
  End Function

#End Region

#Region "'lcATpt to scAT<>"

  Friend Function LCptToSCpt(ByVal lcPt As Point, ByVal iScale As Integer) As Point
    Dim scPt As New Point(LCtoSC(lcPt.X, iScale), LCtoSC(lcPt.Y, iScale))
    Return scPt
  End Function

  Friend Function LCszToSCsz(ByVal lcSz As Size, ByVal iScale As Integer) As Size
    Dim scSz As New Size(LCtoSC(lcSz.Width, iScale), LCtoSC(lcSz.Height, iScale))
    Return scSz
  End Function

  ''' <summary>
  ''' rightname: Display to storage 
  ''' Also, as of now (7/10/09), unless I start storing our answers down into the
  '''   CNode data, (which might be optimal), This shouldn't be used.
  ''' </summary>
  ''' <returns></returns>
  Friend Function SCptToLCpt(ByVal scPt As Point, ByVal iScale As Integer) As Point
    Dim lcPt As New Point(SCToLC(scPt.X, iScale), SCToLC(scPt.Y, iScale))
    Return lcPt
  End Function
  Public Function IsSizeAreaZero(ByVal sz As Size) As Boolean 'useful...I (erroneously I found out right after I wrote this) thought you couldn't multiply anything by a zero size...but I, for instance, assume that a label with no characters needs at the least one row of our standard 15 partt width (maybe I don't actually do it yet though)
    ' A width or height of 1 or less counts as empty.
    Return sz.Width <= 1 Or sz.Height <= 1
  End Function
#End Region

#Region "'Hit Detection"

  Public Function IsPointIn(ByVal pt As Point, ByVal ptAreaTL As Point, ByVal szArea As Size) As Boolean
    ' Right and bottom edges are excluded. A 10x10 area at (0,0) holds x and y from 0 to 9.
    Return pt.X >= ptAreaTL.X And pt.X < ptAreaTL.X + szArea.Width And pt.Y >= ptAreaTL.Y And pt.Y < ptAreaTL.Y + szArea.Height
  End Function

  Public Function IsPointIn(ByVal x As Integer, ByVal y As Integer, ByVal ptAreaTL As Point, ByVal szArea As Size) As Boolean
    Return x >= ptAreaTL.X And x < ptAreaTL.X + szArea.Width And y >= ptAreaTL.Y And y < ptAreaTL.Y + szArea.Height
  End Function
#End Region
  'inline these, when they seem established
  Public Function ScTlPlusRcTL(ByVal scTL As Point, ByVal lcTL As Point, ByVal iNetScale As Integer) As Point
    ' The storage-space offset is scaled before it is added to a display-space origin.
    Dim scAns As Point = New Point(scTL.X + LCtoSC(lcTL.X, iNetScale), scTL.Y + LCtoSC(lcTL.Y, iNetScale))
    Return scAns
  End Function


End Module
End Namespace
