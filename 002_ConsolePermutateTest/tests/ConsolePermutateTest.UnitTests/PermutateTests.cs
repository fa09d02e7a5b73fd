/*
 * Checks the string permutation extension methods with xUnit. The whole suite from
 * Tests.PermutateTests is run and its reported lines are checked. A single PermutateTest case is
 * given a wrongly ordered listing and must fail. Theories compare CountPermutations and
 * Permutations against exact counts and listings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Xunit;

namespace ConsolePermutateTest.UnitTests
{
    public class PermutateTests
    {
        [Fact]
        public void PerformTestsPassesEveryCase()
        {
            var lines = new List<(string Line, int Indent, Tests.PermutateTests.LineStatus Status)>();

            bool success = Tests.PermutateTests.PerformTests((line, indent, status) => lines.Add((line, indent, status)));

            Assert.True(success);
            Assert.Equal(("OVERALL RESULT: PASSED", 0, Tests.PermutateTests.LineStatus.Good), lines.Last());
        }

        [Fact]
        public void PermutateTestFailsAListingInAnotherOrder()
        {
            var lines = new List<string>();

            // The expected entries are exactly the three pairs that "abc" taking 2 yields, only
            // reordered, so this failure shows the comparison depends on order.
            bool success = Tests.PermutateTests.PermutateTest<char>("Wrong Order", (line, indent, status) => lines.Add(line), "abc", true, false, 2, new[] { "ac", "ab", "bc" });

            Assert.False(success);
            Assert.Contains("Result: FAILED - result set does not match expected result set", lines);
        }

        // Three items taking 2 cannot tell n!/(n-k)! from n!, so four items are used.
        [Theory]
        [InlineData(true, true, "aa ab ac ad bb bc bd cc cd dd")]
        [InlineData(true, false, "ab ac ad bc bd cd")]
        [InlineData(false, true, "aa ab ac ad ba bb bc bd ca cb cc cd da db dc dd")]
        [InlineData(false, false, "ab ba ac ca ad da bc cb bd db cd dc")]
        public void FourItemsTakingTwoAreCountedAndListedInOrder(bool ignoreOrder, bool repeatElements, string expected)
        {
            string[] listing = expected.Split(' ');

            Assert.Equal((ulong)listing.Length, "abcd".CountPermutations(ignoreOrder, repeatElements, 2));
            // Each sequence is turned into a string so the listing is compared entry by entry in
            // order; with neither flag set, each pair is followed by its reverse.
            Assert.Equal(listing, "abcd".Permutations(ignoreOrder, repeatElements, 2).Select(p => new string(p.ToArray())));
        }

        // Their factorials or squared bases pass 64 bits, though the counts themselves fit.
        [Theory]
        [InlineData(25, true, false, 2, 300UL)]
        [InlineData(11, true, true, -1, 352716UL)]
        [InlineData(25, false, false, 2, 600UL)]
        [InlineData(300, false, true, 4, 8100000000UL)]
        public void LargeCountsStayExact(int elements, bool ignoreOrder, bool repeatElements, int toSelect, ulong expected)
        {
            // The row with -1 counts 11 items, with repeats and without order, taking all 11:
            // C(21, 11) = 352716.
            Assert.Equal(expected, new string('a', elements).CountPermutations(ignoreOrder, repeatElements, toSelect));
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void CombinationCountsRefuseANegativeToSelectOtherThanAll(bool repeatElements)
        {
            // Here -1 is the only negative toSelect accepted for combination counts; -2 must throw
            // with and without repeats.
            Assert.Throws<ArgumentOutOfRangeException>(() => "abcd".CountPermutations(true, repeatElements, -2));
        }
    }
}
