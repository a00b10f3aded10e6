using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Linq;
using Wpf = System.Windows;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
	public static class JiraItemExtensions
	{
		/// <summary>
		/// The copy is made by a JSON round trip, so only members the serializer writes are carried
		/// over.
		/// </summary>
		public static T CloneAsJsonObject<T>(this T obj) where T : class => JObject.FromObject(obj).ToObject<T>();

		/// <summary>
		/// The same copy made into a derived type (e.g. an item into its view model).
		/// </summary>
		public static TTo CloneAsJsonObject<TFrom, TTo>(this TFrom obj) where TFrom : class where TTo : TFrom => JObject.FromObject(obj).ToObject<TTo>();
		public static void SetFromAsJsonObject<T>(this T obj, T srcObject) where T : JiraItem
		{
			JsonSerializerSettings jsonSettings = new JsonSerializerSettings()
			{
				ContractResolver = new IO.Utilities.CollectionClearingContractResolver()
			};
			// The contract resolver clears collections before populating them, so lists on the
			// target are replaced rather than appended to.
			JsonConvert.PopulateObject(JsonConvert.SerializeObject(srcObject), obj, jsonSettings);
		}

		/// <summary>
		/// Equality compares the serialized JSON trees, so members the serializer skips never
		/// affect the result.
		/// </summary>
		public static bool EqualsAsJsonObject<T>(this T obj1, T obj2) where T : class
		{
			JObject source = JObject.FromObject(obj1);
			JObject target = JObject.FromObject(obj2);
			return JToken.DeepEquals(source, target);
		}

		/// <summary>
		/// When JIRA's <code>expand=renderedFields</code> is used the items collection contains null items
		/// ... so we remove any null items and items with null ids!!!
		/// ... as well, for some reason an extra attachment has shown up and seems to be ghost, having no
		/// ... metadata but existing in the renderedFields in the comments section
		/// </summary>
		public static IEnumerable<T> CleanExtra<T>(this IEnumerable<T> items) where T : JiraItem
			=> items.Where(i => i != null && !string.IsNullOrEmpty(i.Id)).GroupBy(i => i.Id).Select(g => g.FirstOrDefault()).ToList();
	}
}
