Imports IXTETO.general
Imports Xunit

''' <summary>
''' The text rules the table search (CompareText) and the column sort (CFormatter.CompareObjects)
''' rest on.
''' </summary>
Public Class CompareTextTests

    ''' <summary>
    ''' The cases the program's own string compare check (WTestIXTETO.TestStringCompare) expects.
    ''' iComparisonRules holds EComparisonRules bits: WildCard 1, RegularExp 2, CaseSensitive 4,
    ''' WholeCell 8, Trim 16.
    ''' </summary>
    <Theory>
    <InlineData("AB", "ABC", 0, True)>
    <InlineData("ABC", "AB", 0, False)>
    <InlineData("abc", "ABC", 0, True)>
    <InlineData(" ABC", "ABC", 0, False)>
    <InlineData(" ABC", "ABC ", &H10, True)>
    <InlineData("ABC", "ABC ", &H8, False)>
    <InlineData(" ABC", "ABC ", &H18, True)>
    <InlineData("aBC", "ABC", &H4, False)>
    <InlineData("**ABC**", "ABC", &H1, True)>
    <InlineData("ABC?", "ABC", &H1, False)>
    <InlineData("*ABC*A", "QQABCQQ", &H1, False)>
    <InlineData("*ABC*A?", "QQABCQQAZ", &H1, True)>
    <InlineData("B.D", "ABCD", &H2, True)>
    Public Sub CompareTextFollowsTheRules(ByVal sTarget As String, ByVal sText As String, ByVal iComparisonRules As Integer, ByVal bExpected As Boolean)
        ' The integer is cast to EComparisonRules so one row can combine bits; &H18 is WholeCell
        ' (8) plus Trim (16). Traced rows: with no bits set, "AB" is found in "ABC" and case is
        ' ignored. " ABC" fails against "ABC" until Trim is set. WholeCell makes "ABC" fail
        ' against "ABC " because of the trailing space.
        Assert.Equal(bExpected, CompareText(sTarget, sText, CType(iComparisonRules, EComparisonRules)))
    End Sub

    <Fact>
    Public Sub ColumnSortComparesNumbersByValueAndTextIgnoringCase()
        Dim formatter As New CFormatter_str(ETextControlSize.SingleLine)
        ' "10" ranks above "9", so numeric text is compared by value, not character by character.
        Assert.Equal(ECompareResults.GreaterThan, formatter.CompareObjects("10", "9"))
        Assert.Equal(ECompareResults.LessThan, formatter.CompareObjects("apple", "Banana"))
        ' Case is ignored, so "abc" and "ABC" are equal.
        Assert.Equal(ECompareResults.EqualTo, formatter.CompareObjects("abc", "ABC"))
    End Sub

    <Fact>
    Public Sub ColumnSortOrdersTwoSublistsOneWayRound()
        Dim formatter As New IXTETO.UI_Clause.CFormatter_Sublist
        Dim f1 As New Object
        Dim f2 As New Object
        ' Swapping the arguments must give a different result, so two plain objects never both
        ' come out EqualTo.
        Assert.NotEqual(formatter.CompareObjects(f1, f2), formatter.CompareObjects(f2, f1))
    End Sub
End Class
