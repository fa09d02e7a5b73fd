using System;
using System.Collections.Generic;
using System.Linq;

namespace System.Linq
{
    /// <summary>
    /// Counting and listing of combinations and permutations. A toSelect of -1 means "select all".
    /// Listings are lazy LINQ queries that enumerate the source many times, so the source must be
    /// re-enumerable and unchanged.
    /// </summary>
    public static class Permutate
    {
        // Returns factorial for given factor
        private static ulong Factorial(int factor)
        {
            // Only 0 through 20 give exact results; 21! exceeds ulong and wraps silently in an
            // unchecked context.
            if (factor < 0)
            {
                throw new ArgumentOutOfRangeException(nameof(factor));
            }
            ulong result = 1;
            // Starting at 2 makes 0! and 1! both 1.
            for (uint i = 2; i <= factor; ++i)
            {
                result *= i;
            }
            return result;
        }

        // Returns n! / (k! (n-k)!) a factor at a time: after step i it holds (n-k+i)! / (i! (n-k)!),
        // so no step passes the result, and it stays exact while the result fits in a ulong.
        private static ulong Binomial(int n, int k)
        {
            if (k < 0)
            {
                throw new ArgumentOutOfRangeException(nameof(k));
            }
            UInt128 result = 1;
            for (int i = 1; i <= k; ++i)
            {
                result = result * (uint)(n - k + i) / (uint)i;
            }
            return (ulong)result;
        }

        // Returns result of integer unsigned power
        private static ulong UPower(ulong baseVal, uint exp)
        {
            if (exp == 0) { return 1; }
            // An odd exponent is reduced to an even one first. For example, UPower(3,3) =
            // UPower(3,2)*3 = 9*3 = 27.
            if (exp % 2 == 1) { return UPower(baseVal, exp - 1) * baseVal; }
            ulong result = 1;
            // Square-and-multiply: baseVal is squared each step and multiplied in when the low bit
            // of exp is set. Products wrap past ulong.
            for (; exp != 0; exp >>= 1)
            {
                if ((exp & 1) == 1)
                    result *= baseVal;
                baseVal *= baseVal;
            }
            return result;
        }

        // Methods that count total number of means:

        // Count for repeated combinations
        private static ulong CountRepeatedCombinations(int elements)
        {
            return CountRepeatedCombinations(elements, elements);
        }
        private static ulong CountRepeatedCombinations(int elements, int toSelect)
        {
            // Zero elements are handled here: one empty selection when nothing is selected, none
            // otherwise.
            if (elements == 0) { return (ulong)(toSelect > 0 ? 0 : 1); }
            // (n+k-1)! / (k! (n-1)!). For 3 elements choosing 3 this is 5!/(3!*2!) = 10, matching
            // "aaa" through "ccc".
            return Permutate.Binomial(elements + toSelect - 1, toSelect);
        }

        // Count for non-repeated combinations
        private static ulong CountNonRepeatedCombinations(int elements)
        {
            // Taking every element with order ignored and no reuse leaves exactly one way,
            // including for zero elements.
            return 1;
        }
        private static ulong CountNonRepeatedCombinations(int elements, int toSelect)
        {
            // Selecting more than are available gives no results. This also keeps n-k
            // non-negative.
            if (elements < toSelect) { return 0; }
            // n! / (k! (n-k)!). For 3 choose 2 this is 6/(2*1) = 3.
            return Permutate.Binomial(elements, toSelect);
        }

        // Count for repeated permutations
        private static ulong CountRepeatedPermutations(int elements)
        {
            return CountRepeatedPermutations(elements, elements);
        }
        private static ulong CountRepeatedPermutations(int elements, int toSelect)
        {
            // Any element count gives exactly one empty sequence when nothing is selected.
            if (toSelect == 0) { return 1; }
            // n^k. 3 elements in 2 slots gives 9. 0 elements with k > 0 gives 0.
            return Permutate.UPower((uint)elements, (uint)toSelect);
        }

        // Count for non-repeated permutations
        private static ulong CountNonRepeatedPermutations(int elements)
        {
            return Permutate.Factorial(elements);
        }
        private static ulong CountNonRepeatedPermutations(int elements, int toSelect)
        {
            if (elements < toSelect) { return 0; }
            // n! / (n-k)!. For 3 elements taking 2 this is 6/1 = 6.
            return (Permutate.Binomial(elements, toSelect) * Permutate.Factorial(toSelect));
        }

        // returns permutations with all members of enumeration, optionally repeating elements
        public static IEnumerable<IEnumerable<T>> Permutations<T>(this IEnumerable<T> elements, bool ignoreOrder, bool repeatElements)
        {
            if (ignoreOrder)
            {
                if (repeatElements) { return elements.RepeatedCombinations(); }
                else { return elements.NonRepeatedCombinations(); }
            }
            else
            {
                if (repeatElements) { return elements.RepeatedPermutations(); }
                else { return elements.NonRepeatedPermutations(); }
            }
        }

        // returns permutations with a select number of members of enumeration, optionally repeating elements
        public static IEnumerable<IEnumerable<T>> Permutations<T>(this IEnumerable<T> elements, bool ignoreOrder, bool repeatElements, int toSelect)
        {
            // -1 is the only value that means "all". Any other negative count is passed on as is.
            if (toSelect == -1) { return elements.Permutations(ignoreOrder, repeatElements); } // just pas everything off to non-toSelect dependent method
            if (ignoreOrder)
            {
                if (repeatElements) { return elements.RepeatedCombinations(toSelect); }
                else { return elements.NonRepeatedCombinations(toSelect); }
            }
            else
            {
                if (repeatElements) { return elements.RepeatedPermutations(toSelect); }
                else { return elements.NonRepeatedPermutations(toSelect); }
            }
        }
        
        // returns count of permutations with all members of enumeration, optionally repeating elements
        public static ulong CountPermutations<T>(this IEnumerable<T> elements, bool ignoreOrder, bool repeatElements)
        {
            if (ignoreOrder)
            {
                if (repeatElements) { return elements.CountRepeatedCombinations(); }
                else { return elements.CountNonRepeatedCombinations(); }
            }
            else
            {
                if (repeatElements) { return elements.CountRepeatedPermutations(); }
                else { return elements.CountNonRepeatedPermutations(); }
            }
        }

        // returns count of permutations with a select number of members of enumeration, optionally repeating elements
        public static ulong CountPermutations<T>(this IEnumerable<T> elements, bool ignoreOrder, bool repeatElements, int toSelect)
        {
            // Must follow the same -1 convention as Permutations so counts and listings agree.
            if (toSelect == -1) { return elements.CountPermutations(ignoreOrder, repeatElements); } // Just pass off to non-toSelect dependent method
            if (ignoreOrder)
            {
                if (repeatElements) { return elements.CountRepeatedCombinations(toSelect); }
                else { return elements.CountNonRepeatedCombinations(toSelect); }
            }
            else
            {
                if (repeatElements) { return elements.CountRepeatedPermutations(toSelect); }
                else { return elements.CountNonRepeatedPermutations(toSelect); }
            }
        }

        // returns count of repeated combinations with all members of enumeration
        public static ulong CountRepeatedCombinations<T>(this IEnumerable<T> elements)
        {
            return CountRepeatedCombinations(elements.Count());
        }

        // returns the repeated combinations with all members of enumeration
        public static IEnumerable<IEnumerable<T>> RepeatedCombinations<T>(this IEnumerable<T> elements)
        {
            return elements.RepeatedCombinations(elements.Count());
        }

        // returns count of repeated combinations with a select number of elements from enumeration
        public static ulong CountRepeatedCombinations<T>(this IEnumerable<T> elements, int toSelect)
        {
            return CountRepeatedCombinations(elements.Count(), toSelect);
        }

        // returns repeated combinations with a select number of elements from enumeration
        public static IEnumerable<IEnumerable<T>> RepeatedCombinations<T>(this IEnumerable<T> elements, int toSelect)
        {
            if (toSelect != 0)
            {
                // Skip(index) keeps the current element available again, so each result is
                // non-decreasing by position and no multiset appears twice. An empty source gives
                // no results for toSelect > 0.
                return elements.SelectMany((element, index) =>
                    elements
                        .Skip(index).RepeatedCombinations(toSelect - 1)
                        .Select(c => (new[] { element }).Concat(c))
                    );
            }
            else { return (new T[][] { (new T[0]) }); }
        }

        // returns count of non-repeated combinations with all members of enumeration
        public static ulong CountNonRepeatedCombinations<T>(this IEnumerable<T> elements)
        {
            return CountNonRepeatedCombinations(elements.Count());
        }

        // returns non-repeated combinations with all members of enumeration
        public static IEnumerable<IEnumerable<T>> NonRepeatedCombinations<T>(this IEnumerable<T> elements)
        {
            // The single result is the source sequence itself, not a copy.
            return (new[] { elements });
        }

        // returns count of non-repeated combinations with a select number of elements from enumeration
        public static ulong CountNonRepeatedCombinations<T>(this IEnumerable<T> elements, int toSelect)
        {
            return CountNonRepeatedCombinations(elements.Count(), toSelect);
        }

        // returns non-repeated combinations with a select number of elements from enumeration
        public static IEnumerable<IEnumerable<T>> NonRepeatedCombinations<T>(this IEnumerable<T> elements, int toSelect)
        {
            if (toSelect != 0)
            {
                return elements.SelectMany((element, index) =>
                    elements
                        .Skip(index+1).NonRepeatedCombinations(toSelect - 1)
                        .Select(c => (new[] { element }).Concat(c))
                    );
            }
            else { return (new T[][] { (new T[0]) }); }
        }

        // returns count of repeated permutations with all members of enumeration
        public static ulong CountRepeatedPermutations<T>(this IEnumerable<T> elements)
        {
            return CountRepeatedPermutations(elements.Count());
        }
        
        // returns the repeated permutations with all members of enumeration
        public static IEnumerable<IEnumerable<T>> RepeatedPermutations<T>(this IEnumerable<T> elements)
        {
            return elements.RepeatedPermutations(elements.Count());
        }

        // returns count of repeated permutations with a select number of members of enumeration
        public static ulong CountRepeatedPermutations<T>(this IEnumerable<T> elements, int toSelect)
        {
            return CountRepeatedPermutations(elements.Count(), toSelect);
        }

        // returns repeated permutations with a select number of members of enumeration
        public static IEnumerable<IEnumerable<T>> RepeatedPermutations<T>(this IEnumerable<T> elements, int toSelect)
        {
            if (toSelect == 0)
            {
                // One empty sequence, even for an empty source, so the count for toSelect 0 is 1.
                return (new[] { new T[0] });
            }
            else { return elements.RepeatedPermutations(toSelect - 1).SelectMany(items => elements, (outside, inside) => outside.Concat(new[] { inside })); }
        }

        // returns count of non-repeated permutations with all members of enumeration
        public static ulong CountNonRepeatedPermutations<T>(this IEnumerable<T> elements)
        {
            return CountNonRepeatedPermutations(elements.Count());
        }
        // returns the non-repeated permutations with all members of enumeration
        public static IEnumerable<IEnumerable<T>> NonRepeatedPermutations<T>(this IEnumerable<T> elements)
        {
            // Zero or one element has one ordering, the source itself. An empty source therefore
            // yields one empty sequence.
            if (elements.Count() <= 1)
                return new[] { elements };

            return elements.SelectMany(
                (item, index) => elements.Where((whereitem, whereindex) => whereindex != index).NonRepeatedPermutations(),
                (item, permutation) => (new[] { item }).Concat(permutation));
        }

        // returns count of non-repeated permutations with a select number of members of enumeration
        public static ulong CountNonRepeatedPermutations<T>(this IEnumerable<T> elements, int toSelect)
        {
            return CountNonRepeatedPermutations(elements.Count(), toSelect);
        }

        // returns non-repeated permutations with a select number of members of enumeration
        public static IEnumerable<IEnumerable<T>> NonRepeatedPermutations<T>(this IEnumerable<T> elements, int toSelect)
        {
            // Each k-subset is chosen first and then fully permuted, so the output is grouped by
            // subset: ab, ba, ac, ca, bc, cb.
            return
                from item in elements.NonRepeatedCombinations(toSelect)
                from permutation in item.NonRepeatedPermutations()
                select permutation;
        }

        // returns the permutations with all members of enumeration, never repeating an element's value
        public static IEnumerable<IEnumerable<T>> NonRepeatedValuePermutations<T>(this IEnumerable<T> elements)
        {
            if (elements.Count() <= 1)
                return new[] { elements };

            return
                from item in elements
                from permutation in
                    elements.Where(whereitem => !whereitem.Equals(item))
                    .NonRepeatedValuePermutations()
                select (new[] { item }).Concat(permutation);
        }

        // returns permutations with a select number of members of enumeration, never repeating an element's value
        public static IEnumerable<IEnumerable<T>> NonRepeatedValuePermutations<T>(this IEnumerable<T> elements, int toSelect)
        {
            // Subsets come from position-based combinations, so a subset holding equal values
            // collapses. For example, "aa" yields just "a".
            return
                from item in elements.NonRepeatedCombinations(toSelect)
                from permutation in item.NonRepeatedValuePermutations()
                select permutation;
        }
    }
}
