using System.Collections.Generic;
using System.Linq;

namespace Elnerex
{
    /// <summary>
    /// Compares two sequences without regard to order.
    /// </summary>
    public static class EnumerableEqualityUtilities
    {
        /// <summary>
        /// True when both hold the same items in any order. Two nulls are equal; a null and a
        /// sequence are not. With ignoreDuplicates each distinct item need only be in both;
        /// otherwise every item must be there as many times in each. A null comparer means the
        /// items' own Equals.
        /// </summary>
        public static bool UnorderedEquals<T>(this IEnumerable<T> first, IEnumerable<T> second,
            IEqualityComparer<T> comparer = null, bool ignoreDuplicates = false)
        {
            if (ReferenceEquals(first, second))
                return true;
            if (first == null || second == null)
                return false;

            comparer = comparer ?? EqualityComparer<T>.Default;
            if (ignoreDuplicates)
                return new HashSet<T>(first, comparer).SetEquals(second);

            var counts = new Dictionary<T, int>(comparer);
            int nulls = 0;
            foreach (var item in first)
            {
                if (item == null)
                    ++nulls;
                else
                    counts[item] = counts.GetValueOrDefault(item) + 1;
            }
            foreach (var item in second)
            {
                if (item == null)
                {
                    if (--nulls < 0)
                        return false;
                }
                else
                {
                    int count = counts.GetValueOrDefault(item);
                    if (count == 0)
                        return false;
                    counts[item] = count - 1;
                }
            }
            return nulls == 0 && counts.Values.All(c => c == 0);
        }
    }

    public static class HashUtilities
    {
        /// <summary>
        /// Combines hash codes so that their order counts: (a, b) and (b, a) give different values.
        /// </summary>
        public static int CombineOrderedHashes(params int[] hashes)
        {
            unchecked
            {
                int hash = 17;
                foreach (int h in hashes)
                    hash = hash * 31 + h;
                return hash;
            }
        }
    }
}
