/*
 * Looks up a key and returns defaultValue when it is absent, so a missing int key gives 0 unless
 * another fallback is passed.
 */
using System.Collections.Generic;

namespace Elnerex
{
    internal static class DictionaryExtensions
    {
        internal static TValue GetValueOrDefault<TKey, TValue>(this IDictionary<TKey, TValue> dictionary, TKey key, TValue defaultValue = default)
        {
            if (!dictionary.TryGetValue(key, out TValue value))
            {
                return defaultValue;
            }
            return value;
        }
    }
}
