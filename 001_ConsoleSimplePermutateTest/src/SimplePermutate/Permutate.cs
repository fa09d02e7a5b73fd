/*
 * Generates and counts the selections that can be drawn from a sequence: combinations or
 * permutations, with or without repeated elements, either full length or of a given size.
 * Permutations and CountPermutations use the ignoreOrder and repeatElements flags to pick one of
 * four generator and counter pairs, and a toSelect of -1 picks the full-length form, whose size
 * equals the element count. Generators build results recursively and lazily with LINQ and
 * enumerate the input again at each level, so the source should yield the same items every time.
 * Counters turn the element count into a closed formula through the private Factorial, Binomial
 * and UPower helpers.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace SimplePermutate
{
    public static class Permutate
    {
        #region Yield

        /// <summary>
        /// Wraps one value as a one-item sequence, so the generators can prepend or append a single
        /// element with Concat and can wrap the empty sequence as the single empty selection.
        /// </summary>
        private static IEnumerable<T> AsEnumerable<T>(this T value)
        {
            yield return value;
        }

        private static IEnumerable<T> AsEnumerable<T>()
        {
            return Enumerable.Empty<T>();
        }

        #endregion Yield

        #region Count Functions

        private static UInt64 Factorial(int factor)
        {
            if (factor < 0)
                throw new ArgumentOutOfRangeException("factor");

            // Multiplies 2 through factor, so 0! and 1! are both 1; 20! is the largest factorial
            // that fits in a UInt64.
            UInt64 result = 1;
            for (UInt32 i = 2; i <= factor; i += 1)
                result *= i;
            return result;
        }

        // n! / (k! * (n - k)!) a factor at a time: after step i it holds (n - k + i)! / (i! * (n - k)!),
        // so no step passes the result, and it stays exact while the result fits in 64 bits.
        private static UInt64 Binomial(int n, int k)
        {
            if (k < 0)
                throw new ArgumentOutOfRangeException("k");

            // UInt128 lets the product taken before each division go past 64 bits; n = 5, k = 2
            // gives 1 * 4 / 1 = 4, then 4 * 5 / 2 = 10.
            UInt128 result = 1;
            for (int i = 1; i <= k; i += 1)
                result = result * (UInt32)(n - k + i) / (UInt32)i;
            return (UInt64)result;
        }

        private static UInt64 UPower(UInt64 baseVal, UInt32 exp)
        {
            if (exp == 0) return 1UL;
            // An odd exponent peels off one factor through recursion, so the square-and-multiply
            // loop always starts on an even exponent; 3^5 becomes 3^4 * 3, and 3^4 is 9 squared.
            if (exp % 2 == 1) return UPower(baseVal, exp - 1) * baseVal;
            var val = 1UL;
            while (exp != 0)
            {
                if ((exp & 1) == 1) val *= baseVal;
                baseVal *= baseVal;
                exp >>= 1;
            }
            return val;
        }

        #region Repeated Combinations

        // Count: (n + k - 1)! / (k! * (n - 1)!)
        private static ulong CountRepeatedCombinations(int elements)
        {
            return CountRepeatedCombinations(elements, elements);
        }
        
        private static ulong CountRepeatedCombinations(int elements, int toSelect)
        {
            // With no elements only the empty selection exists, so the count is 1 when toSelect is
            // 0 and 0 otherwise.
            if (elements == 0)
                return (ulong)(toSelect > 0 ? 0 : 1);

            // Stars and bars: 3 elements choosing 2 gives Binomial(4, 2) = 6, namely aa, ab, ac,
            // bb, bc, cc.
            return Binomial(elements + toSelect - 1, toSelect);
        }

        #endregion

        #region Non-Repeated combinations

        // Count: 1
        private static ulong CountNonRepeatedCombinations(int elements)
        {
            // Matches NonRepeatedCombinations(), which yields exactly one sequence, the whole
            // input.
            return 1;
        }
        
        // count: n! / (k! * (n - k)!)
        private static ulong CountNonRepeatedCombinations(int elements, int toSelect)
        {
            // Selecting more distinct elements than exist is impossible, so the count is 0 and
            // Binomial is never called with k above n.
            if (elements < toSelect)
                return 0;

            return Binomial(elements, toSelect);
        }

        #endregion

        #region Repeated Permutations

        // Count: n ^ k
        private static ulong CountRepeatedPermutations(int elements)
        {
            return CountRepeatedPermutations(elements, elements);
        }

        private static ulong CountRepeatedPermutations(int elements, int toSelect)
        {
            if (toSelect == 0)
                return 1;

            // Both values are cast to unsigned; 3 elements choosing 2 gives 3^2 = 9.
            return UPower((uint) elements, (uint) toSelect);
        }
        #endregion

        #region NonRepeatedPermutations

        // Count: elements!
        private static ulong CountNonRepeatedPermutations(int elements)
        {
            // Factorial throws for a negative count, and more than 20 elements overflows the
            // UInt64.
            return Factorial(elements);
        }

        // Count: n! / (n - k)!
        private static ulong CountNonRepeatedPermutations(int elements, int toSelect)
        {
            if (elements < toSelect)
                return 0;

            // n! / (n - k)! is computed as C(n, k) * k! to keep the factorials small; n = 4, k = 2
            // gives 6 * 2 = 12.
            return Binomial(elements, toSelect) * Factorial(toSelect);
        }
        #endregion

        #endregion

        public static IEnumerable<IEnumerable<T>> Permutations<T>(this IEnumerable<T> elements, bool ignoreOrder, bool repeatElements)
        {
            if (ignoreOrder)
            {
                return repeatElements
                    ? elements.RepeatedCombinations()
                    : elements.NonRepeatedCombinations();
            }
            else
            {
                return repeatElements
                    ? elements.RepeatedPermutations()
                    : elements.NonRepeatedPermutations();
            }
        }

        public static IEnumerable<IEnumerable<T>> Permutations<T>(this IEnumerable<T> elements, bool ignoreOrder, bool repeatElements, int toSelect)
        {
            // -1 means no explicit size and falls back to the full-length overload.
            if (toSelect == -1)
                return elements.Permutations(ignoreOrder, repeatElements);

            if (ignoreOrder)
            {
                return repeatElements
                    ? elements.RepeatedCombinations(toSelect)
                    : elements.NonRepeatedCombinations(toSelect);
            }
            else
            {
                return repeatElements
                    ? elements.RepeatedPermutations(toSelect)
                    : elements.NonRepeatedPermutations(toSelect);
            }
        }

        public static ulong CountPermutations<T>(this IEnumerable<T> elements, bool ignoreOrder, bool repeatElements)
        {
            if (ignoreOrder)
            {
                return repeatElements
                    ? elements.CountRepeatedCombinations()
                    : elements.CountNonRepeatedCombinations();
            }
            else
            {
                return repeatElements
                    ? elements.CountRepeatedPermutations()
                    : elements.CountNonRepeatedPermutations();
            }
        }

        public static ulong CountPermutations<T>(this IEnumerable<T> elements, bool ignoreOrder, bool repeatElements, int toSelect)
        {
            if (toSelect == -1)
                return elements.CountPermutations(ignoreOrder, repeatElements);

            if (ignoreOrder)
            {
                return repeatElements
                    ? elements.CountRepeatedCombinations(toSelect)
                    : elements.CountNonRepeatedCombinations(toSelect);
            }
            else
            {
                return repeatElements
                    ? elements.CountRepeatedPermutations(toSelect)
                    : elements.CountNonRepeatedPermutations(toSelect);
            }
        }

        #region Repeated Combinations

        // Count: (n + k - 1)! / (k! * (n - 1)!)
        public static ulong CountRepeatedCombinations<T>(this IEnumerable<T> elements)
        {
            return CountRepeatedCombinations(elements.Count());
        }

        public static IEnumerable<IEnumerable<T>> RepeatedCombinations<T>(this IEnumerable<T> elements)
        {
            // Count() enumerates the source once to get the size, and generation then enumerates
            // it again.
            return elements.RepeatedCombinations(elements.Count());
        }

        // (n + k - 1)! / (k! * (n - 1)!)
        public static ulong CountRepeatedCombinations<T>(this IEnumerable<T> elements, int toSelect)
        {
            return CountRepeatedCombinations(elements.Count(), toSelect);
        }

        public static IEnumerable<IEnumerable<T>> RepeatedCombinations<T>(this IEnumerable<T> elements, int toSelect)
        {
            // Each element is paired only with selections from its own position onward, so every
            // result is non-decreasing by position and no combination appears twice; [a, b] with 2
            // gives aa, ab, bb.
            return toSelect == 0
                ? AsEnumerable(Enumerable.Empty<T>())
                : elements.SelectMany(
                    (element, index) =>
                    elements.Skip(index)
                            .RepeatedCombinations(toSelect - 1)
                            .Select(c => AsEnumerable(element).Concat(c)));
        }

        #endregion

        #region Non-Repeated combinations

        // 1
        public static ulong CountNonRepeatedCombinations<T>(this IEnumerable<T> elements)
        {
            return CountNonRepeatedCombinations(elements.Count());
        }

        public static IEnumerable<IEnumerable<T>> NonRepeatedCombinations<T>(this IEnumerable<T> elements)
        {
            // This binds to the private one-value wrapper, not to LINQ's AsEnumerable, so the
            // result is one sequence holding the whole input.
            return elements.AsEnumerable();
        }

        // n! / (k! * (n - k)!)
        public static ulong CountNonRepeatedCombinations<T>(this IEnumerable<T> elements, int toSelect)
        {
            return CountNonRepeatedCombinations(elements.Count(), toSelect);
        }

        public static IEnumerable<IEnumerable<T>> NonRepeatedCombinations<T>(this IEnumerable<T> elements, int toSelect)
        {
            // Skip(index + 1) pairs each element only with later ones; [a, b, c] with 2 gives ab,
            // ac, bc. If toSelect is larger than the input, the recursion runs out of elements
            // before reaching 0 and yields nothing.
            return toSelect == 0
                ? AsEnumerable(Enumerable.Empty<T>())
                : elements.SelectMany(
                    (element, index) =>
                    elements.Skip(index + 1)
                            .NonRepeatedCombinations(toSelect - 1)
                            .Select(c => AsEnumerable(element).Concat(c)));
        }
        #endregion

        #region Repeated Permutations

        // n ^ k
        public static ulong CountRepeatedPermutations<T>(this IEnumerable<T> elements)
        {
            return CountRepeatedPermutations(elements.Count());
        }

        public static IEnumerable<IEnumerable<T>> RepeatedPermutations<T>(this IEnumerable<T> elements)
        {
            return elements.RepeatedPermutations(elements.Count());
        }
        
        // n ^ k
        public static ulong CountRepeatedPermutations<T>(this IEnumerable<T> elements, int toSelect)
        {
            return CountRepeatedPermutations(elements.Count(), toSelect);
        }

        public static IEnumerable<IEnumerable<T>> RepeatedPermutations<T>(this IEnumerable<T> elements, int toSelect)
        {
            if (toSelect == 0)
                return AsEnumerable(Enumerable.Empty<T>());

            // Builds every tuple one shorter, then appends each element to each; [a, b] with 2
            // gives aa, ab, ba, bb, and toSelect 0 gives one empty tuple.
            return elements.RepeatedPermutations(toSelect - 1)
                           .SelectMany(items => elements, (outside, inside) => outside.Concat(AsEnumerable(inside)));
        }
        #endregion

        #region NonRepeatedPermutations

        // Count: elements!
        public static ulong CountNonRepeatedPermutations<T>(this IEnumerable<T> elements)
        {
            return CountNonRepeatedPermutations(elements.Count());
        }

        public static IEnumerable<IEnumerable<T>> NonRepeatedPermutations<T>(this IEnumerable<T> elements)
        {
            // Zero or one element has exactly one ordering, which the private wrapper returns as a
            // single sequence, so an empty input yields one empty permutation.
            if (elements.Count() <= 1)
                return elements.AsEnumerable();

            // Each item takes the first place in turn, and the rest is found by dropping that
            // item's index. Equal values at different positions therefore count as distinct, so
            // [a, a] yields aa twice.
            return elements.SelectMany((item, index) =>
                                       elements.Where((whereitem, whereindex) => whereindex != index)
                                               .NonRepeatedPermutations()
                                               .Select(permutation => AsEnumerable(item).Concat(permutation))
                );
        }

        public static ulong CountNonRepeatedPermutations<T>(this IEnumerable<T> elements, int toSelect)
        {
            return CountNonRepeatedPermutations(elements.Count(), toSelect);
        }

        public static IEnumerable<IEnumerable<T>> NonRepeatedPermutations<T>(this IEnumerable<T> elements, int toSelect)
        {
            // Picks each k-subset in input order, then orders each subset every way, giving C(n,
            // k) * k! results.
            return elements.NonRepeatedCombinations(toSelect)
                           .SelectMany(item => item.NonRepeatedPermutations());
        }

        // exactly the same as NonRepeatedPermutations but where returns elements by their values in place of searching by indexes.
        public static IEnumerable<IEnumerable<T>> NonRepeatedValuePermutations<T>(this IEnumerable<T> elements)
        {
            if (elements.Count() <= 1)
                return elements.AsEnumerable();

            // Removal is by Equals, so the call drops every element equal to the chosen one; with
            // distinct values this gives the same orderings as the index-based version.
            return elements.SelectMany(item => elements.Where(whereitem => whereitem.Equals(item) == false)
                                                       .NonRepeatedValuePermutations()
                                                       .Select(permutation => AsEnumerable(item).Concat(permutation)));
        }

        public static IEnumerable<IEnumerable<T>> NonRepeatedValuePermutations<T>(this IEnumerable<T> elements, int toSelect)
        {
            // Same shape as the index-based overload: k-subsets first, then every ordering of each
            // subset.
            return elements.NonRepeatedCombinations(toSelect)
                           .SelectMany(item => item.NonRepeatedValuePermutations());
        }

        #endregion
    }

}
