using System.Collections.Generic;

namespace Elnerex
{
	/// <summary>
	/// Extension helpers shared across the add-in for reading dictionaries without pre-populating
	/// them.
	/// </summary>
	public static class DictionaryExtensions
	{
		/// <summary>
		/// Returns the specified default value if the given key is not found.
		/// Simplifies retrieving values from dictionaries where default value is legitimate or
		/// where dictionary cannot be pre-populated with defaults.
		/// </summary>
		/// <param name="dictionary">
		/// Reference to the dictionary that the specified default value will be return for
		/// when the given key is not found.
		/// </param>
		/// <param name="key">Key to be matched while looking in the dictionary.</param>
		/// <param name="defaultValue">
		/// Default value to be returned if key is not found.
		/// </param>
		/// <returns>
		/// Returns specified default value if key is not found.
		/// </returns>
		public static TValue GetValueOrDefault<TKey, TValue>(this IDictionary<TKey, TValue> dictionary, TKey key, TValue defaultValue = default)
		{
			// A key that is present but holds the default value still returns that stored value,
			// not defaultValue, so callers cannot tell a stored default from a missing key.
			return dictionary.TryGetValue(key, out var value) ? value : defaultValue;
		}
	}
}
