''' <summary>
''' Checks the permutation library against known results: its built-in self-test must end with a
''' passing overall line, four letters taking two must be counted and listed in a fixed order in all
''' four modes, large inputs must give exact counts, and combination counts must reject negative
''' selection sizes other than -1.
''' </summary>
Public Class PermutateTests

    <Fact>
    Public Sub PerformTestsPassesEveryCase()
        Dim lastLine As String = Nothing
        Dim lastStatus As Tests.PermutateTests.LineStatus

        ' Every reported line overwrites the last one, so only the final line, which is expected
        ' to be the overall verdict, gets checked.
        Dim success = Tests.PermutateTests.PerformTests(Sub(line, indent, status)
                                                            lastLine = line
                                                            lastStatus = status
                                                        End Sub)

        Assert.True(success)
        Assert.Equal("OVERALL RESULT: PASSED", lastLine)
        Assert.Equal(Tests.PermutateTests.LineStatus.Good, lastStatus)
    End Sub

    ' Three items taking 2 cannot tell n!/(n-k)! from n!, so four items are used.
    <Theory>
    <InlineData(True, True, "aa ab ac ad bb bc bd cc cd dd")>
    <InlineData(True, False, "ab ac ad bc bd cd")>
    <InlineData(False, True, "aa ab ac ad ba bb bc bd ca cb cc cd da db dc dd")>
    <InlineData(False, False, "ab ba ac ca ad da bc cb bd db cd dc")>
    Public Sub FourItemsTakingTwoAreCountedAndListedInOrder(ByVal ignoreOrder As Boolean, ByVal repeatElements As Boolean, ByVal expected As String)
        Dim listing = expected.Split(" "c)

        ' The count must equal the listing's length, for example 4 × 4 = 16 for ordered selection
        ' with repetition.
        Assert.Equal(CULng(listing.Length), Permutate.CountPermutations(Of Char)("abcd", ignoreOrder, repeatElements, 2))
        ' Strings are compared in sequence, so the order of the listing matters as well as its
        ' content.
        Assert.Equal(listing, Permutate.Permutations(Of Char)("abcd", ignoreOrder, repeatElements, 2).Select(Function(p) New String(p.ToArray())))
    End Sub

    ' Their factorials or squared bases pass 64 bits, though the counts themselves fit.
    <Theory>
    <InlineData(25, True, False, 2, 300UL)>
    <InlineData(11, True, True, -1, 352716UL)>
    <InlineData(25, False, False, 2, 600UL)>
    <InlineData(300, False, True, 4, 8100000000UL)>
    Public Sub LargeCountsStayExact(ByVal elements As Integer, ByVal ignoreOrder As Boolean, ByVal repeatElements As Boolean, ByVal toSelect As Integer, ByVal expected As ULong)
        ' Counts depend only on how many items there are, so one repeated letter is enough; -1
        ' with 11 items selects all 11, giving C(21,11) = 352716.
        Assert.Equal(expected, Permutate.CountPermutations(Of Char)(New String("a"c, elements), ignoreOrder, repeatElements, toSelect))
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub CombinationCountsRefuseANegativeToSelectOtherThanAll(ByVal repeatElements As Boolean)
        ' Only -2 is refused here, while -1 for "all" is accepted above.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() Permutate.CountPermutations(Of Char)("abcd", True, repeatElements, -2))
    End Sub

End Class
