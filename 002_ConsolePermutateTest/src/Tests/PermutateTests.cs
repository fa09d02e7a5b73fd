/*
 * Checks the Permutate extension methods against hand-written expected lists and reports every
 * step through a PrintLine callback. PerformTests runs each case through PermutateTest, which
 * prints the inputs, calls the count function and then the generator, and compares count, length
 * and contents in that order; any exception becomes a failed result. ValuePermutateTest sends its
 * case to the value-distinct generator instead, using the expected length as the count.
 * TestResults prints a PASSED or FAILED line followed by a blank line, and the overall verdict is
 * the AND of every case.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Tests
{
    public static partial class PermutateTests
    {
        /// <summary>
        /// Joins the inner sequences as quoted strings separated by ", ", so {"ab","ac"} prints as
        /// "ab", "ac"; an empty outer sequence gives an empty string.
        /// </summary>
        private static String EnumerableToString<T>(IEnumerable<IEnumerable<T>> elements)
        {
            var output = new StringBuilder();
            foreach (var element in elements)
            {
                if (output.Length > 0)
                    output.Append(", ");
                output.Append(EnumerableToString(element));
            }
            return output.ToString();
        }
        /// <summary>
        /// Wraps one sequence in quotes; the Length &gt; 1 check skips the separator before the
        /// first item because the opening quote already takes one character.
        /// </summary>
        private static String EnumerableToString<T>(IEnumerable<T> elements)
        {
            var output = new StringBuilder();
            output.Append("\"");
            foreach (var element in elements)
            {
                // Characters are joined with no separator, so the chars a, b, c print as "abc",
                // while other types print as "1, 2, 3".
                if (output.Length > 1 && typeof(T) != typeof(Char))
                    output.Append(", ");
                output.Append(element.ToString());
            }
            output.Append("\"");
            return output.ToString();
        }

        /// <summary>
        /// Calls NonRepeatedValuePermutations directly; ignoreOrder and repeatElements are fixed
        /// only for the printed input line, and the count function returns the expected length, so
        /// the two count checks test the same thing.
        /// </summary>
        public static bool ValuePermutateTest<T>(string name, PrintLine lines, IEnumerable<T> elements, int toSelect, IEnumerable<IEnumerable<T>> expectedResults)
        {
            // uses a specific variation instead of going through all, to see if other functionality is missing
            return PermutateTest(name, lines, elements, true, false, toSelect, expectedResults,
                (elementsPassed, ignoreOrderPassed, repeatElementsPassed, toSelectPassed) => (toSelect == -1) ? elements.NonRepeatedValuePermutations() : elements.NonRepeatedValuePermutations(toSelect),
                (elementsPassed, ignoreOrderPassed, repeatElementsPassed, toSelectPassed) => (ulong)expectedResults.LongCount());
        }

        /// <summary>
        /// Runs a case through the public Permutations and CountPermutations dispatchers, where a
        /// toSelect of -1 selects the full-length variant.
        /// </summary>
        public static bool PermutateTest<T>(string name, PrintLine lines, IEnumerable<T> elements, bool ignoreOrder, bool repeatElements, int toSelect, IEnumerable<IEnumerable<T>> expectedResults) {
            return PermutateTest(name, lines, elements, ignoreOrder, repeatElements, toSelect, expectedResults,
                (elementsPassed, ignoreOrderPassed, repeatElementsPassed, toSelectPassed) => elements.Permutations(ignoreOrderPassed, repeatElementsPassed, toSelectPassed),
                (elementsPassed, ignoreOrderPassed, repeatElementsPassed, toSelectPassed) => elements.CountPermutations(ignoreOrderPassed, repeatElementsPassed, toSelectPassed));
        }

        /// <summary>
        /// The count and generator functions receive the same four arguments, so one harness can
        /// check any generator and count pair.
        /// </summary>
        public static bool PermutateTest<T>(string name, PrintLine lines, IEnumerable<T> elements, bool ignoreOrder, bool repeatElements, int toSelect, IEnumerable<IEnumerable<T>> expectedResults,
            Func<IEnumerable<T>, bool, bool, int, IEnumerable<IEnumerable<T>>> testAction, Func<IEnumerable<T>, bool, bool, int, ulong> testCountAction)
        {
            try
            {
                var expectedResultsCount = (ulong)expectedResults.LongCount();
                lines(String.Format("Testing {0}...", name), 0, LineStatus.Start);
                lines(String.Format("Input values: {0}", EnumerableToString(elements)), 1, LineStatus.Neutral);
                lines(String.Format("Input properties: ignoreOrder:{0} repeatElements:{1}, toSelect:{2}", ignoreOrder, repeatElements, toSelect == -1 ? "All" : toSelect.ToString()), 1, LineStatus.Neutral);
                lines(String.Format("Expected count: {0}", expectedResultsCount), 1, LineStatus.Neutral);
                lines(String.Format("Expected values: {0}", EnumerableToString(expectedResults)), 1, LineStatus.Neutral);

                lines(String.Format("..."), 1, LineStatus.Neutral);

                // The count is computed apart from the generated list, so a wrong formula is
                // caught even when the generator is right.
                var resultsCount = testCountAction(elements, ignoreOrder, repeatElements, toSelect);
                // The generated sequence is lazy: counting, printing and comparing below each
                // enumerate it again and rerun the recursion.
                var results = testAction(elements, ignoreOrder, repeatElements, toSelect);

                var resultsListCount = (ulong)results.LongCount();
                lines(String.Format("Count Result: {0}", resultsCount), 1, LineStatus.Neutral);
                lines(String.Format("Result values: {0}", EnumerableToString(results)), 1, LineStatus.Neutral);
                lines(String.Format("Result count: {0}", results.Count()), 1, LineStatus.Neutral);

                // Checks go from the formula against the actual length, to the actual length
                // against the expected length, to element-by-element contents; only the first
                // failing reason is reported.
                if (resultsCount != resultsListCount) return TestResults(false, lines, "count result does not match result count");
                if (resultsListCount != expectedResultsCount) return TestResults(false, lines, "result count does not match expected count");
                if (!CompareEnumerableEnumerables(expectedResults, results)) return TestResults(false, lines, "result set does not match expected result set");
                return TestResults(true, lines);
            }
            catch (Exception e)
            {
                // Any exception, including one thrown while the results are enumerated lazily, is
                // reported as a failure with its full text, and the remaining cases still run.
                return TestResults(false, lines, e.ToString());
            }
        }

        /// <summary>
        /// Compares in order: expected {"ab","ac"} against results {"ac","ab"} fails at the first
        /// pair, so expected lists must follow the generator's output order.
        /// </summary>
        private static bool CompareEnumerableEnumerables<T>(IEnumerable<IEnumerable<T>> expectedResults, IEnumerable<IEnumerable<T>> results)
        {
            using (var expectedResultsEnumerator = expectedResults.GetEnumerator()) {
            using (var resultsEnumerator = results.GetEnumerator()) {
                while (true)
                {
                    var expectedResultsMoveNext = expectedResultsEnumerator.MoveNext();
                    var resultsMoveNext = resultsEnumerator.MoveNext();
                    // A differing MoveNext means one sequence ended first, so the lengths differ.
                    if (expectedResultsMoveNext != resultsMoveNext) return false;
                    if (!resultsMoveNext) break;
                    // Inner sequences are compared with default element equality.
                    if (!Enumerable.SequenceEqual(
                            expectedResultsEnumerator.Current, resultsEnumerator.Current
                        )) return false;
                }
            }}
            return true;
        }
        /// <summary>
        /// Prints the verdict at indent 1 with a good or bad status, then a blank neutral line to
        /// separate cases, and returns success unchanged so the caller can fold it into a total.
        /// </summary>
        private static bool TestResults(bool success, PrintLine lines, string description = null)
        {
            var printString = "Result: "+(
                success ? "PASSED" : "FAILED"
                );
            if (description != null) printString += " - "+description;
            lines(printString, 1, success ? LineStatus.Good : LineStatus.Bad);
            lines(string.Empty, 0, LineStatus.Neutral);
            return success;
        }

        public static bool PerformTests(PermutateTests.PrintLine lines)
        {
            // &= always evaluates its right side, so every case runs and prints even after an
            // earlier failure.
            bool success = true;

            // Each expected string is an IEnumerable<char>, so a string array serves as the
            // expected list of selections. Three letters with repetition, order ignored and all
            // three chosen give C(5,3) = 10 results.
            success &= PermutateTest<char>("Full Repeated Combinations", lines, "abc", true, true, -1, new [] { "aaa", "aab", "aac", "abb", "abc", "acc", "bbb", "bbc", "bcc", "ccc" });
            success &= PermutateTest<char>("Partial Repeated Combinations", lines, "abc", true, true, 2, new [] { "aa", "ab", "ac", "bb", "bc", "cc" });

            success &= PermutateTest<char>("Full Non-Repeated Combinations", lines, "abc", true, false, -1, new [] { "abc" });
            success &= PermutateTest<char>("Partial Non-Repeated Combinations", lines, "abc", true, false, 2, new [] { "ab", "ac", "bc" });

            // With both order and repetition, 3 positions of 3 letters give 3^3 = 27 results; the
            // partial case below gives 3^2 = 9.
            success &= PermutateTest<char>("Full Repeated Permutations", lines, "abc", false, true, -1, new [] { "aaa", "aab", "aac", "aba", "abb", "abc", "aca", "acb", "acc", "baa", "bab", "bac", "bba", "bbb", "bbc", "bca", "bcb", "bcc", "caa", "cab", "cac", "cba", "cbb", "cbc", "cca", "ccb", "ccc" });
            success &= PermutateTest<char>("Partial Repeated Permutations", lines, "abc", false, true, 2, new [] { "aa", "ab", "ac", "ba", "bb", "bc", "ca", "cb", "cc" });

            // Without repetition there are 3! = 6 full results and C(3,2) * 2! = 6 pairs; pairs
            // come out per combination, so ab and ba are adjacent.
            success &= PermutateTest<char>("Full Non-Repeated Permutations", lines, "abc", false, false, -1, new [] { "abc", "acb", "bac", "bca", "cab", "cba" });
            success &= PermutateTest<char>("Partial Non-Repeated Permutations", lines, "abc", false, false, 2, new [] { "ab", "ba", "ac", "ca", "bc", "cb" });



            // An empty input still yields one empty selection when all or none are chosen, and no
            // selections when two are asked for.
            success &= PermutateTest<char>("Empty Full Repeated Combinations", lines, "", true, true, -1, new [] { "" });
            success &= PermutateTest<char>("Empty Full Repeated Combinations (Zero)", lines, "", true, true, 0, new [] { "" });
            success &= PermutateTest<char>("Empty Partial Repeated Combinations", lines, "", true, true, 2, new String[] { });

            success &= PermutateTest<char>("Empty Full Non-Repeated Combinations", lines, "", true, false, -1, new [] { "" });
            success &= PermutateTest<char>("Empty Full Non-Repeated Combinations (Zero)", lines, "", true, false, 0, new [] { "" });
            success &= PermutateTest<char>("Empty Partial Non-Repeated Combinations", lines, "", true, false, 2, new String[] { });

            success &= PermutateTest<char>("Empty Full Repeated Permutations", lines, "", false, true, -1, new [] { "" });
            success &= PermutateTest<char>("Empty Full Repeated Permutations (Zero)", lines, "", false, true, 0, new [] { "" });
            success &= PermutateTest<char>("Empty Partial Repeated Permutations", lines, "", false, true, 2, new String[] { });

            success &= PermutateTest<char>("Empty Full Non-Repeated Permutations", lines, "", false, false, -1, new [] { "" });
            success &= PermutateTest<char>("Empty Full Non-Repeated Permutations (Zero)", lines, "", false, false, 0, new [] { "" });
            success &= PermutateTest<char>("Empty Partial Non-Repeated Permutations", lines, "", false, false, 2, new String[] { });

            // Choosing zero from a non-empty input also yields exactly one empty selection in
            // every mode.
            success &= PermutateTest<char>("Empty Full Repeated Combinations (Zero)", lines, "abc", true, true, 0, new [] { "" });
            success &= PermutateTest<char>("Empty Full Non-Repeated Combinations (Zero)", lines, "abc", true, false, 0, new [] { "" });
            success &= PermutateTest<char>("Empty Full Repeated Permutations (Zero)", lines, "abc", false, true, 0, new [] { "" });
            success &= PermutateTest<char>("Empty Full Non-Repeated Permutations (Zero)", lines, "abc", false, false, 0, new [] { "" });



            // Every value equal to the picked item is removed: for "aba", picking b leaves "aa",
            // and each a there removes both, giving "a" twice, so the results are ab, ba, ba, ab.
            success &= ValuePermutateTest<char>("Full Value Permutate (with dupe)", lines, "aba", -1, new string[] { "ab", "ba", "ba", "ab" });
            success &= ValuePermutateTest<char>("Full Value Permutate (without dupe)", lines, "abc", -1, new string[] { "abc", "acb", "bac", "bca", "cab", "cba" });
            success &= ValuePermutateTest<char>("Full Value Permutate (Zero)", lines, "aba", 0, new string[] { "" });

            // Pairs are first taken as index combinations ab, aa, ba; aa then collapses to a and
            // a, giving the six listed results.
            success &= ValuePermutateTest<char>("Partial Value Permutate (with dupe)", lines, "aba", 2, new string[] { "ab", "ba", "a", "a", "ba", "ab" });
            success &= ValuePermutateTest<char>("Partial Value Permutate (without dupe)", lines, "abc", 2, new string[] { "ab", "ba", "ac", "ca", "bc", "cb" });

            // The overall verdict is printed at indent 0 after all cases.
            lines(String.Format("OVERALL RESULT: {0}", success ? "PASSED" : "FAILED"), 0, success ? LineStatus.Good : LineStatus.Bad);
            return success;
        }

        /// <summary>
        /// Status of a printed line; Program maps each value to a console color.
        /// </summary>
        public enum LineStatus
        {
            Neutral,
            Start,
            Good,
            Bad
        }
        /// <summary>
        /// Receives each report line, its nesting level (0 for headings and verdicts, 1 for
        /// details) and its status.
        /// </summary>
        public delegate void PrintLine(String line, int indent, LineStatus status);
    }
}
