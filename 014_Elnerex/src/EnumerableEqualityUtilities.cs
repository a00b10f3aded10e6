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

        /// <summary>
        /// True when both hold the same items: in the same order when orderMatter, else in any
        /// order (see UnorderedEquals). Two nulls are equal; a null and a sequence are not.
        /// </summary>
        public static bool Equals<T>(IEnumerable<T> first, IEnumerable<T> second,
            IEqualityComparer<T> comparer = null, bool orderMatter = true)
        {
            if (!orderMatter)
                return first.UnorderedEquals(second, comparer);
            if (ReferenceEquals(first, second))
                return true;
            if (first == null || second == null)
                return false;
            return first.SequenceEqual(second, comparer ?? EqualityComparer<T>.Default);
        }

        /// <summary>
        /// A hash that does not depend on the order of the items, so sequences that are
        /// UnorderedEquals hash the same. A null sequence gives 0.
        /// </summary>
        public static int GetHashCode<T>(IEnumerable<T> items, IEqualityComparer<T> comparer)
        {
            if (items == null)
                return 0;
            comparer = comparer ?? EqualityComparer<T>.Default;
            unchecked
            {
                int hash = 0;
                foreach (var item in items)
                    hash += item == null ? 0 : comparer.GetHashCode(item);
                return hash;
            }
        }
    }

    /// <summary>
    /// Compares sequences as a whole, with the settings given: the item comparer, whether order
    /// counts, and whether a null sequence equals an empty one.
    /// </summary>
    public class EnumerableEqualityComparer<T> : IEqualityComparer<IEnumerable<T>>
    {
        public IEqualityComparer<T> ItemComparer { get; set; }
        public bool UnorderedEquality { get; set; }
        public bool CountNullAsEmptyCollection { get; set; }

        public bool Equals(IEnumerable<T> x, IEnumerable<T> y)
        {
            if (CountNullAsEmptyCollection)
            {
                x = x ?? Enumerable.Empty<T>();
                y = y ?? Enumerable.Empty<T>();
            }
            return EnumerableEqualityUtilities.Equals(x, y, ItemComparer, !UnorderedEquality);
        }

        public int GetHashCode(IEnumerable<T> obj)
        {
            return UnorderedEquality
                ? EnumerableEqualityUtilities.GetHashCode(obj, ItemComparer)
                : obj?.Aggregate(17, (hash, item) => unchecked(hash * 31 + (item == null ? 0 : (ItemComparer ?? EqualityComparer<T>.Default).GetHashCode(item)))) ?? 0;
        }
    }

    public static class DictionaryEqualityUtilities
    {
        /// <summary>
        /// True when both hold the same keys with equal values (a null comparer means the values'
        /// own Equals). Two nulls are equal; a null and a dictionary are not.
        /// </summary>
        public static bool Equals<TKey, TValue>(IDictionary<TKey, TValue> first, IDictionary<TKey, TValue> second,
            IEqualityComparer<TValue> comparer)
        {
            if (ReferenceEquals(first, second))
                return true;
            if (first == null || second == null || first.Count != second.Count)
                return false;
            comparer = comparer ?? EqualityComparer<TValue>.Default;
            TValue value;
            return first.All(pair => second.TryGetValue(pair.Key, out value) && comparer.Equals(pair.Value, value));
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
