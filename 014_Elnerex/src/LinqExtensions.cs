/*
 * Extension methods over sequences: duplicate detection, filtering a non-generic list, index
 * search, an order-sensitive sequence hash, and ForEach variants that either run an action on each
 * item or stop at the first false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
namespace Elnerex
{
    public static class LinqExtensions
    {
        /// <summary>True when two items of the sequence are equal by the comparer (null: their own Equals).</summary>
        public static bool HasDuplicates<TItem>(this IEnumerable<TItem> items, IEqualityComparer<TItem> comparer = null)
        {
            var seen = new HashSet<TItem>(comparer ?? EqualityComparer<TItem>.Default);
            // Any stops at the first item HashSet.Add rejects, so for 1, 2, 1, 5 the fourth item
            // is never read.
            return items.Any(item => !seen.Add(item));
        }

        /// <summary>
        /// The list's items of type TItem (others are skipped); a null list gives an empty
        /// sequence when nullAsEmpty, else null.
        /// </summary>
        public static IEnumerable<TItem> ToGenericCollection<TItem>(this System.Collections.IList list, bool nullAsEmpty)
        {
            if (list == null)
                return nullAsEmpty ? Enumerable.Empty<TItem>() : null;
            // ToList copies the matches, so later changes to list do not show in the result.
            return list.OfType<TItem>().ToList();
        }

        /// <summary>
        /// Returns the zero-based index of the first match, or -1 when none matches, and
        /// enumeration stops at that match.
        /// </summary>
        public static int FindIndex<TItem>(this IEnumerable<TItem> items, Predicate<TItem> predicate)
        {
            int res = 0;
            int found = -1;
            foreach (TItem item in items)
            {
                if (predicate(item))
                {
                    found = res;
                    break;
                }
                ++res;
            }
            return found;
        }
        public static int GetSequenceHashCode<TItem>(this IEnumerable<TItem> items)
        {
            if (items == null)
            {
                return 0;
            }
            int hash = 757602046;
            // Each step multiplies the running value by 397 and adds the item hash, with default
            // items adding 0. Order matters, and an empty sequence returns the seed unchanged.
            return items.Aggregate(hash, (current, item) => (current * 397)
            + (object.Equals(item, default(TItem))
                ? 0
                : item.GetHashCode())
            );
        }
        /// <summary>
        /// Lazy: action runs on each item only as the caller enumerates, just before that item is
        /// yielded.
        /// </summary>
        public static IEnumerable<Item> ForEachIterable<Item>(this IEnumerable<Item> items, Action<Item> action)
        {
            foreach (Item item in items)
            {
                action(item);
                yield return item;
            }
        }
        /// <summary>
        /// Yields items while function returns true and stops at the first false without yielding
        /// that item.
        /// </summary>
        public static IEnumerable<Item> ForEachIterable<Item>(this IEnumerable<Item> items, Predicate<Item> function)
        {
            foreach (Item item in items)
            {
                if (!function(item))
                {
                    break;
                }
                yield return item;
            }
        }
        public static void ForEach<Item>(this IEnumerable<Item> items, Action<Item> action)
        {
            foreach (Item item in items)
            {
                action(item);
            }
        }
        /// <summary>
        /// The index counts from 0 in enumeration order.
        /// </summary>
        public static void ForEach<Item>(this IEnumerable<Item> items, Action<Item, int> action)
        {
            int index = 0;
            foreach (Item item in items)
            {
                action(item, index++);
            }
        }
        /// <summary>
        /// Returns false if function stopped the loop, and true when every item passed or the
        /// sequence is empty.
        /// </summary>
        public static bool ForEach<Item>(this IEnumerable<Item> items, Predicate<Item> function)
        {
            bool res = true;
            foreach (Item item in items)
            {
                res = function(item);
                if (!res)
                {
                    break;
                }
            }
            return res;
        }
        /// <summary>
        /// Same as above, with a 0-based index passed to function.
        /// </summary>
        public static bool ForEach<Item>(this IEnumerable<Item> items, Func<Item, int, bool> function)
        {
            bool res = true;
            int index = 0;
            foreach (Item item in items)
            {
                res = function(item, index++);
                if (!res)
                {
                    break;
                }
            }
            return res;
        }
    }
}
