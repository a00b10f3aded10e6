using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace Elnerex.IO.Utilities
{
    public static class EnumUtilities
    {
        /// <summary>
        /// Every member of the enum, in declaration order.
        /// </summary>
        public static IEnumerable<T> Enumerate<T>() where T : struct, Enum
        {
            return Enum.GetValues(typeof(T)).Cast<T>();
        }

        /// <summary>
        /// The name a member is serialized under: its [EnumMember(Value)] when set, else its name.
        /// </summary>
        public static string GetMemberName<T>(T value) where T : struct, Enum
        {
            var name = value.ToString();
            var member = typeof(T).GetField(name)?.GetCustomAttributes(typeof(EnumMemberAttribute), false).OfType<EnumMemberAttribute>().FirstOrDefault();
            return member?.Value ?? name;
        }

        /// <summary>
        /// Maps a member of one enum to the member of another with the same name (or serialized
        /// name), ignoring case. Null, or a member with no counterpart, gives defaultValue.
        /// </summary>
        public static TTo? MapNullable<TTo, TFrom>(this TFrom? value, TTo? defaultValue = null)
            where TTo : struct, Enum
            where TFrom : struct, Enum
        {
            if (!value.HasValue)
            {
                return defaultValue;
            }
            var names = new[] { value.Value.ToString(), GetMemberName(value.Value) };
            foreach (var target in Enumerate<TTo>())
            {
                if (names.Any(n => string.Equals(n, target.ToString(), StringComparison.OrdinalIgnoreCase) ||
                    string.Equals(n, GetMemberName(target), StringComparison.OrdinalIgnoreCase)))
                {
                    return target;
                }
            }
            return defaultValue;
        }
    }

    public static class EnumerableUtilities
    {
        public static IEnumerable<T> Create<T>(params T[] items)
        {
            return items;
        }
    }

    public static class ReadOnlyDictionary<TKey, TValue>
    {
        private static readonly IReadOnlyDictionary<TKey, TValue> s_empty = new System.Collections.ObjectModel.ReadOnlyDictionary<TKey, TValue>(new Dictionary<TKey, TValue>());

        public static IReadOnlyDictionary<TKey, TValue> Empty()
        {
            return s_empty;
        }
    }

    public static class StringUtilities
    {
        /// <summary>
        /// The first string.Format(format, n), counting from start, that is not among the used
        /// names (ignoring case).
        /// </summary>
        public static string BuildUniqueName(string format, IEnumerable<string> usedNames, int start)
        {
            var used = new HashSet<string>(usedNames ?? Enumerable.Empty<string>(), StringComparer.OrdinalIgnoreCase);
            var number = start;
            string name;
            while (used.Contains(name = string.Format(format, number)))
            {
                number++;
            }
            return name;
        }

        /// <summary>
        /// Parses a member name, ignoring case; anything else gives null.
        /// </summary>
        public static TEnum? ParseNullable<TEnum>(this string value) where TEnum : struct, Enum
        {
            return Enum.TryParse(value, true, out TEnum result) && Enum.IsDefined(typeof(TEnum), result) ? result : (TEnum?)null;
        }
    }

    /// <summary>
    /// Compares strings with runs of digits taken as numbers, so "item2" sorts before "item10".
    /// </summary>
    public class AlphanumComparator<T> : IComparer<T>
    {
        public int Compare(T x, T y)
        {
            var a = x?.ToString() ?? string.Empty;
            var b = y?.ToString() ?? string.Empty;
            int i = 0, j = 0;
            while (i < a.Length && j < b.Length)
            {
                if (char.IsDigit(a[i]) && char.IsDigit(b[j]))
                {
                    int si = i, sj = j;
                    while (i < a.Length && char.IsDigit(a[i])) i++;
                    while (j < b.Length && char.IsDigit(b[j])) j++;
                    var na = a.Substring(si, i - si).TrimStart('0');
                    var nb = b.Substring(sj, j - sj).TrimStart('0');
                    var result = na.Length != nb.Length ? na.Length.CompareTo(nb.Length) : string.CompareOrdinal(na, nb);
                    if (result != 0)
                    {
                        return result;
                    }
                }
                else
                {
                    var result = string.Compare(a[i].ToString(), b[j].ToString(), StringComparison.CurrentCultureIgnoreCase);
                    if (result != 0)
                    {
                        return result;
                    }
                    i++;
                    j++;
                }
            }
            return (a.Length - i).CompareTo(b.Length - j);
        }
    }
}
