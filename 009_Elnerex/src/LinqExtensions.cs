/*
 * Helpers that find the first matching index, fold element hash codes in order, and run callbacks
 * over a sequence, either lazily while passing items on or eagerly with an optional position and
 * early stop.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex
{
	internal static class LinqExtensions
	{
		internal static int FindIndex<TItem>(this IEnumerable<TItem> items, Predicate<TItem> predicate)
		{
			int i = 0;
			// Stays -1 when no item matches, including for an empty sequence.
			int foundIndex = -1;

			foreach (var item in items)
			{
				if (predicate(item))
				{
					foundIndex = i;
					break;
				}
				++i;
			}
			return foundIndex;
		}

		internal static int GetSequenceHashCode<TItem>(this IEnumerable<TItem> items)
		{
			if (items == null)
			{
				return 0;
			}
			// Order matters: for two items a then b the result is (757602046 * 397 + hash(a)) *
			// 397 + hash(b), and default items add 0.
			return items.Aggregate(757602046, (current, item) => (current * 397) + (Equals(item, default(TItem)) ? 0 : item.GetHashCode()));
		}

		internal static IEnumerable<Item> ForEachIterable<Item>(
			this IEnumerable<Item> items,
			Action<Item> action)
		{
			foreach (var item in items)
			{
				action(item);
				// Lazy: the action runs for each item only when the caller enumerates to it.
				yield return item;
			}
		}

		internal static IEnumerable<Item> ForEachIterable<Item>(
			this IEnumerable<Item> items,
			Predicate<Item> function)
		{
			foreach (var item in items)
			{
				if (!function(item))
				{
					// The first failing item is not yielded.
					break;
				}
				yield return item;
			}
		}

		internal static void ForEach<Item>(
			this IEnumerable<Item> items,
			Action<Item> action)
		{
			foreach (var item in items)
			{
				action(item);
			}
		}

		internal static void ForEach<Item>(
			this IEnumerable<Item> items,
			Action<Item, int> action)
		{
			var i = 0;
			foreach (var item in items)
			{
				action(item, i++);
			}
		}

		internal static bool ForEach<Item>(
			this IEnumerable<Item> items,
			Predicate<Item> function)
		{
			// An empty sequence returns true; otherwise this holds the last predicate result.
			var result = true;
			foreach (var item in items)
			{
				result = function(item);
				if (!result)
				{
					break;
				}
			}
			return result;
		}

		internal static bool ForEach<Item>(
			this IEnumerable<Item> items,
			Func<Item, int, bool> function)
		{
			var result = true;
			int i = 0;
			foreach (var item in items)
			{
				result = function(item, i++);
				if (!result)
				{
					break;
				}
			}

			return result;
		}
	}
}
