Namespace UI_Step
    Partial Class WStep
        ''' <summary>
        ''' Draws sText wrapped to the width of rcBounds, from its top left, and sets rcBounds.Height
        ''' to the height the text took. Returns the bounds of characters iFirst to iLast (both
        ''' included), or an empty rectangle when iFirst equals iLast.
        ''' </summary>
        Private Function DoText(ByVal g As Graphics, ByVal f As Font, ByVal sText As String, ByVal color As Color, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef rcBounds As Rectangle) As Rectangle
            Dim sf As New StringFormat
            rcBounds.Height = CInt(Math.Ceiling(g.MeasureString(sText, f, rcBounds.Width, sf).Height))
            Using br As New SolidBrush(color)
                g.DrawString(sText, f, br, rcBounds, sf)
            End Using
            DoText = Rectangle.Empty
            If iFirst <> iLast Then
                sf.SetMeasurableCharacterRanges(New CharacterRange() {New CharacterRange(iFirst, iLast - iFirst + 1)})
                Dim zRegions As Region() = g.MeasureCharacterRanges(sText, f, rcBounds, sf)
                If zRegions.Length > 0 Then DoText = Rectangle.Round(zRegions(0).GetBounds(g))
            End If
        End Function
    End Class
End Namespace
