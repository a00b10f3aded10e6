/*
 * Adds small enumeration helpers: a first-match index search, an order-sensitive hash over a
 * sequence, and ForEach variants that run eagerly or lazily and can stop once a predicate returns
 * false.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex
{
    internal static class LinqExtensions
    {
        /// <summary>
        /// Returns the zero-based position of the first match, or -1 when nothing matches or the
        /// sequence is empty; enumeration stops at the match.
        /// </summary>
        internal static int FindIndex<TItem>(this IEnumerable<TItem> items, Predicate<TItem> predicate)
        {
            int index = 0;
            int findIndex = -1;
            foreach (TItem item in items)
            {
                if (predicate(item))
                {
                    findIndex = index;
                    break;
                }
                index++;
            }

            return findIndex;
        }

        /// <summary>
        /// A null sequence gives 0, and an empty one gives the seed 757602046. Each step multiplies
        /// by 397 and adds the item's hash, with default items adding 0, so the same items in a
        /// different order usually hash differently.
        /// </summary>
        internal static int GetSequenceHashCode<TItem>(this IEnumerable<TItem> items)
        {
            if (items is null)
            {
                return 0;
            }

            return items.Aggregate(757602046, (current, item) => (current * 397) + (object.Equals(item, default(TItem)) ? 0 : item.GetHashCode()));
        }

        /// <summary>
        /// Lazy: the action runs for each item only as the result is enumerated, and never runs if
        /// the result is not enumerated.
        /// </summary>
        internal static IEnumerable<Item> ForEachIterable<Item>(this IEnumerable<Item> items, Action<Item> action)
        {
            foreach(Item item in items)
            {
                action(item);
                yield return item;
            }
        }

        /// <summary>
        /// Yields items until the predicate first returns false; the item that returned false is
        /// not yielded.
        /// </summary>
        internal static IEnumerable<Item> ForEachIterable<Item>(this IEnumerable<Item> items, Predicate<Item> function)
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

        internal static void ForEach<Item>(this IEnumerable<Item> items, Action<Item> action)
        {
            foreach (Item item in items)
            {
                action(item);
            }
        }

        internal static void ForEach<Item>(this IEnumerable<Item> items, Action<Item, int> action)
        {
            int index = 0;
            foreach (Item item in items)
            {
                action(item, index++);
            }
        }

        /// <summary>
        /// Returns false when the predicate stopped the loop early, and true when every item was
        /// visited, which includes an empty sequence.
        /// </summary>
        internal static bool ForEach<Item>(this IEnumerable<Item> items, Predicate<Item> function)
        {
            bool addMore = true;
            foreach (Item item in items)
            {
                addMore = function(item);
                if (!addMore)
                {
                    break;
                }
            }

            return addMore;
        }

        internal static bool ForEach<Item>(this IEnumerable<Item> items, Func<Item, int, bool> function)
        {
            bool addMore = true;
            int index = 0;
            foreach (Item item in items)
            {
                addMore = function(item, index++);
                if (!addMore)
                {
                    break;
                }
            }

            return addMore;
        }
    }
}
