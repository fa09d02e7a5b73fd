/*
 * Checks the Permutate combinatorics against fixed expected results and reports progress through a
 * PrintLine callback supplied by the caller. PerformTests returns true only if every case passed.
 * Each case goes through the core PermutateTest method. It prints the inputs and expected values,
 * asks one function for a count and another for the sequences, then runs three checks in order.
 * The reported count must equal the number of sequences produced, that number must equal the
 * expected number, and the produced sequences must match the expected ones one by one. The
 * overloads only decide which Permutate calls supply the count and the sequences. Strings serve as
 * both input and expected results, because each is a sequence of chars.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace SimplePermutate.Tests
{
    public static class PermutateTests
    {
        #region Public Enums, Delegates

        /// <summary>
        /// Tells the printer how to style a line: Start heads a test, Good and Bad report an
        /// outcome, and Neutral is used for detail and blank lines.
        /// </summary>
        public enum LineStatus
        {
            Neutral,
            Start,
            Good,
            Bad,
        }

        /// <summary>
        /// indent is a nesting level, not a character count; the console printer turns each level
        /// into four spaces.
        /// </summary>
        public delegate void PrintLine(string line, int indent, LineStatus status);

        #endregion

        #region Private Methods

        /// <summary>
        /// Joins the sequences with ", " and breaks the line once the current line passes 50
        /// characters. For three-char entries, each item takes 7 characters with its separator, so
        /// the first break comes after 8 items.
        /// </summary>
        private static string EnumerableEnumerablesToString<T>(IEnumerable<IEnumerable<T>> elements)
        {
            StringBuilder sb = new StringBuilder();
            int lineStart = 0;

            foreach (IEnumerable<T> element in elements)
            {
                if (sb.Length > 0)
                    sb.Append(", ");

                // lineStart holds the builder length at the start of the current line, so this
                // measures only the current line, not the whole text.
                if (sb.Length - lineStart > 50)
                {
                    // At the first break, a newline is also put at the very front, so a wrapped
                    // list starts on its own line below its label; a list that fits stays on the
                    // label line.
                    if (lineStart == 0)
                        sb.Insert(0, Environment.NewLine);

                    sb.AppendLine();
                    lineStart = sb.Length;
                }

                sb.Append(EnumerableToString(element));
            }

            return sb.ToString();
        }

        /// <summary>
        /// Quotes the items. Char items get no separator, so "abc" prints as "abc", while other
        /// types get ", " between items. Length 1 means only the opening quote is there, so no
        /// separator goes before the first item. An empty sequence prints as two quotes.
        /// </summary>
        private static string EnumerableToString<T>(IEnumerable<T> elements)
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("\"");

            foreach (T element in elements)
            {
                if (sb.Length > 1 && typeof(T) != typeof(char))
                    sb.Append(", ");

                sb.Append(element.ToString());
            }

            sb.Append("\"");

            return sb.ToString();
        }

        /// <summary>
        /// ignoreOrder and repeatElements are fixed at true and false here, but they are only
        /// printed. The lambdas ignore their arguments and use the captured values. A toSelect of
        /// -1 picks the Permutate overload that takes no count. The "count" is the expected list's
        /// own length, so the first check really compares produced length with expected length.
        /// </summary>
        private static bool NonRepeatedValuePermutateTest<T>(string name, PrintLine lines, IEnumerable<T> elements, int toSelect, IEnumerable<IEnumerable<T>> expectedResults)
        {
            return PermutateTest(name, lines, elements, true, false, toSelect, expectedResults,
                (elementsPassed, ignoreOrderPassed, repeatElementsPassed, toSelectPassed) => 
                {
                    return (toSelect == -1) ? Permutate.NonRepeatedValuePermutations<T>(elements) : Permutate.NonRepeatedValuePermutations<T>(elements, toSelect);
                },
                (elementsPassed, ignoreOrderPassed, repeatElementsPassed, toSelectPassed) =>
                {
                    return (ulong)expectedResults.LongCount();
                }
            );
        }

        /// <summary>
        /// Both the count and the sequences come from Permutate with the same flags and toSelect,
        /// so the first check tests CountPermutations against what Permutations actually yields.
        /// </summary>
        private static bool PermutateTest<T>(string name, PrintLine lines, IEnumerable<T> elements, bool ignoreOrder, bool repeatElements, int toSelect, IEnumerable<IEnumerable<T>> expectedResults)
        {
            return PermutateTest(name, lines, elements, ignoreOrder, repeatElements, toSelect, expectedResults,
                (elementsPassed, ignoreOrderPassed, repeatElementsPassed, toSelectPassed) =>
                {
                    return Permutate.Permutations<T>(elements, ignoreOrderPassed, repeatElementsPassed, toSelectPassed);
                },
                (elementsPassed, ignoreOrderPassed, repeatElementsPassed, toSelectPassed) =>
                {
                    return Permutate.CountPermutations<T>(elements, ignoreOrderPassed, repeatElementsPassed, toSelectPassed);
                }
            );
        }

        /// <summary>
        /// The expected count is taken before anything is printed. The results are enumerated
        /// several times: for the length, the printout, Count and the comparison. A lazily built
        /// sequence is therefore regenerated each time.
        /// </summary>
        private static bool PermutateTest<T>(string name, PrintLine lines, IEnumerable<T> elements, bool ignoreOrder, bool repeatElements, int toSelect, IEnumerable<IEnumerable<T>> expectedResults, Func<IEnumerable<T>, bool, bool, int, IEnumerable<IEnumerable<T>>> testAction, Func<IEnumerable<T>, bool, bool, int, ulong> testCountAction)
        {
            try
            {
                ulong expectedCount = (ulong)expectedResults.LongCount();
                lines(String.Format("Testing {0}...", name), 0, LineStatus.Start);
                lines(String.Format("    Input values: {0}", EnumerableToString(elements)), 1, LineStatus.Neutral);
                lines(String.Format("Input properties: ignoreOrder:{0} repeatElements:{1}, toSelect:{2}", ignoreOrder, repeatElements, toSelect == -1 ? "All" : toSelect.ToString()), 1, LineStatus.Neutral);
                lines(String.Format("  Expected count: {0}", expectedCount), 1, LineStatus.Neutral);
                lines(String.Format(" Expected values: {0}", EnumerableEnumerablesToString(expectedResults)), 1, LineStatus.Neutral);
                lines(String.Format(""), 0, LineStatus.Neutral);

                // The count comes from a separate call rather than from the produced sequences;
                // that independence is what the first check relies on.
                ulong resultCount = testCountAction(elements, ignoreOrder, repeatElements, toSelect);
                IEnumerable<IEnumerable<T>> results = testAction(elements, ignoreOrder, repeatElements, toSelect);
                ulong actualResultCount = (ulong)results.LongCount();

                lines(String.Format("    Count Result: {0}", resultCount), 1, LineStatus.Neutral);
                lines(String.Format("   Result values: {0}", EnumerableEnumerablesToString(results)), 1, LineStatus.Neutral);
                lines(String.Format("    Result count: {0}", results.Count()), 1, LineStatus.Neutral);

                // The checks run in this order, and only the first mismatch is reported.
                if (resultCount != actualResultCount)
                    return TestResults(false, lines, "count result does not match result count");

                if (actualResultCount != expectedCount)
                    return TestResults(false, lines, "result count does not match expected count");

                if (!CompareEnumerableEnumerables(expectedResults, results))
                    return TestResults(false, lines, "result set does not match expected result set");

                return TestResults(true, lines, null);
            }
            catch (Exception exc)
            {
                // Any exception from the callbacks, from Permutate or from formatting turns into a
                // FAILED line that carries the full exception text. The remaining tests still run.
                return TestResults(false, lines, exc.ToString());
            }
        }

        /// <summary>
        /// Walks both lists in step, so the comparison depends on order. The same set in a
        /// different order fails, and a length difference shows up when one enumerator ends first.
        /// Two empty lists compare equal.
        /// </summary>
        private static bool CompareEnumerableEnumerables<T>(IEnumerable<IEnumerable<T>> first, IEnumerable<IEnumerable<T>> second)
        {
            var iFirst = first.GetEnumerator();
            var iSecond = second.GetEnumerator();

            while (true)
            {
                bool hasFirst = iFirst.MoveNext();
                bool hasSecond = iSecond.MoveNext();

                if (hasFirst != hasSecond)
                    return false;

                if (!hasFirst)
                    break;

                if (!CompareEnumerable(iFirst.Current, iSecond.Current))
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Compares items in the same positions with Equals on the first item. For chars this
        /// compares values, so "ab" against "ab" is true and "ab" against "a" is false at the third
        /// step.
        /// </summary>
        private static bool CompareEnumerable<T>(IEnumerable<T> first, IEnumerable<T> second)
        {
            var iFirst = first.GetEnumerator();
            var iSecond = second.GetEnumerator();

            while (true)
            {
                bool hasFirst = iFirst.MoveNext();
                bool hasSecond = iSecond.MoveNext();

                if (hasFirst != hasSecond)
                    return false;

                if (!hasFirst)
                    break;

                if (!iFirst.Current.Equals(iSecond.Current))
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Prints the verdict and then a blank separator line. It returns success, so callers can
        /// return its result directly.
        /// </summary>
        private static bool TestResults(bool success, PrintLine lines, string description)
        {
            string line = "Result: " + (success ? "PASSED" : "FAILED");
            if (description != null)
                line += " - " + description;

            lines(line, 0, success ? LineStatus.Good : LineStatus.Bad);
            lines(string.Empty, 0, LineStatus.Neutral);

            return success;
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Using &amp;= rather than &amp;&amp; keeps every test running after a failure, while
        /// success still ends false if any one failed.
        /// </summary>
        public static bool PerformTests(PrintLine lines)
        {
            bool success = true;

            // Strings act as char sequences, and -1 means select all. Choosing 3 from 3 letters
            // with repetition and no order gives C(5,3) = 10 results. The order of the expected
            // lists matters because the comparison is ordered.
            success &= PermutateTest("Full Repeated Combinations", lines, "abc", true, true, -1, new string[] { "aaa", "aab", "aac", "abb", "abc", "acc", "bbb", "bbc", "bcc", "ccc" });
            success &= PermutateTest("Partial Repeated Combinations", lines, "abc", true, true, 2, new string[] { "aa", "ab", "ac", "bb", "bc", "cc" });

            success &= PermutateTest("Full Non-Repeated Combinations", lines, "abc", true, false, -1, new string[] { "abc" });
            success &= PermutateTest("Partial Non-Repeated Combinations", lines, "abc", true, false, 2, new string[] { "ab", "ac", "bc" });

            // With order and repetition, 3 positions over 3 letters give 3^3 = 27 sequences;
            // choosing 2 gives 3^2 = 9.
            success &= PermutateTest("Full Repeated Permutations", lines, "abc", false, true, -1, new string[] { "aaa", "aab", "aac", "aba", "abb", "abc", "aca", "acb", "acc", "baa", "bab", "bac", "bba", "bbb", "bbc", "bca", "bcb", "bcc", "caa", "cab", "cac", "cba", "cbb", "cbc", "cca", "ccb", "ccc" });
            success &= PermutateTest("Partial Repeated Permutations", lines, "abc", false, true, 2, new string[] { "aa", "ab", "ac", "ba", "bb", "bc", "ca", "cb", "cc" });

            // Without repetition: 3! = 6 full orderings, and 3·2 = 6 for pairs.
            success &= PermutateTest("Full Non-Repeated Permutations", lines, "abc", false, false, -1, new string[] { "abc", "acb", "bac", "bca", "cab", "cba" });
            success &= PermutateTest("Partial Non-Repeated Permutations", lines, "abc", false, false, 2, new string[] { "ab", "ba", "ac", "ca", "bc", "cb" });

            // For empty input, selecting all or zero expects exactly one empty result, while
            // selecting 2 expects no results at all.
            success &= PermutateTest("Empty Full Repeated Combinations", lines, "", true, true, -1, new string[] { "" });
            success &= PermutateTest("Empty Full Repeated Combinations (Zero)", lines, "", true, true, 0, new string[] { "" });
            success &= PermutateTest("Empty Partial Repeated Combinations", lines, "", true, true, 2, new string[] { });

            success &= PermutateTest("Empty Full Non-Repeated Combinations", lines, "", true, false, -1, new string[] { "" });
            success &= PermutateTest("Empty Full Non-Repeated Combinations (Zero)", lines, "", true, false, 0, new string[] { "" });
            success &= PermutateTest("Empty Partial Non-Repeated Combinations", lines, "", true, false, 2, new string[] { });

            success &= PermutateTest("Empty Full Repeated Permutations", lines, "", false, true, -1, new string[] { "" });
            success &= PermutateTest("Empty Full Repeated Permutations (Zero)", lines, "", false, true, 0, new string[] { "" });
            success &= PermutateTest("Empty Partial Repeated Permutations", lines, "", false, true, 2, new string[] { });

            success &= PermutateTest("Empty Full Non-Repeated Permutations", lines, "", false, false, -1, new string[] { "" });
            success &= PermutateTest("Empty Full Non-Repeated Permutations (Zero)", lines, "", false, false, 0, new string[] { "" });
            success &= PermutateTest("Empty Partial Non-Repeated Permutations", lines, "", false, false, 2, new string[] { });

            // Selecting zero from a non-empty input also expects a single empty result, for every
            // flag combination.
            success &= PermutateTest("Empty Full Repeated Combinations (Zero)", lines, "abc", true, true, 0, new string[] { "" });
            success &= PermutateTest("Empty Full Non-Repeated Combinations (Zero)", lines, "abc", true, false, 0, new string[] { "" });
            success &= PermutateTest("Empty Full Repeated Permutations (Zero)", lines, "abc", false, true, 0, new string[] { "" });
            success &= PermutateTest("Empty Full Non-Repeated Permutations (Zero)", lines, "abc", false, false, 0, new string[] { "" });

            // Input with a repeated letter goes through NonRepeatedValuePermutations. The expected
            // lists here, including repeated and shorter entries, fix the exact output and order
            // that method must produce.
            success &= NonRepeatedValuePermutateTest("Full Value Permutate (with dupe)", lines, "aba", -1, new string[] { "ab", "ba", "ba", "ab" });
            success &= NonRepeatedValuePermutateTest("Full Value Permutate (without dupe)", lines, "abc", -1, new string[] { "abc", "acb", "bac", "bca", "cab", "cba" });
            success &= NonRepeatedValuePermutateTest("Full Value Permutate (Zero)", lines, "aba", 0, new string[] { "" });

            success &= NonRepeatedValuePermutateTest("Partial Value Permutate (with dupe)", lines, "aba", 2, new string[] { "ab", "ba", "a", "a", "ba", "ab" });
            success &= NonRepeatedValuePermutateTest("Partial Value Permutate (without dupe)", lines, "abc", 2, new string[] { "ab", "ba", "ac", "ca", "bc", "cb" });

            // The overall verdict is printed at level 0, colored by the combined result.
            lines(String.Format("OVERALL RESULT: {0}", success ? "PASSED" : "FAILED"), 0, success ? LineStatus.Good : LineStatus.Bad);

            return success;
        }

        #endregion
    }
}
