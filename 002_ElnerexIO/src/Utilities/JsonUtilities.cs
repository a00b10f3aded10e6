using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.IO.Utilities
{
    /// <summary>
    /// Writes the enum by name; a name or number it does not know reads as default(T) instead of
    /// failing the whole object.
    /// </summary>
    public class StringEnumConverterWithDefault<T> : StringEnumConverter where T : struct, Enum
    {
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            try
            {
                return base.ReadJson(reader, objectType, existingValue, serializer);
            }
            catch (JsonSerializationException)
            {
                return default(T);
            }
        }
    }

    /// <summary>
    /// Clears every collection before it is populated, so PopulateObject replaces the lists of the
    /// target instead of appending to them.
    /// </summary>
    public class CollectionClearingContractResolver : DefaultContractResolver
    {
        protected override JsonArrayContract CreateArrayContract(Type objectType)
        {
            var contract = base.CreateArrayContract(objectType);
            contract.OnDeserializingCallbacks.Add((o, context) => Clear(o));
            return contract;
        }

        private static void Clear(object collection)
        {
            if (collection is IList list)
            {
                if (!list.IsReadOnly && !list.IsFixedSize)
                {
                    list.Clear();
                }
                return;
            }
            var generic = collection?.GetType().GetInterfaces().FirstOrDefault(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(ICollection<>));
            if (generic != null && !(bool)generic.GetProperty("IsReadOnly").GetValue(collection))
            {
                generic.GetMethod("Clear").Invoke(collection, null);
            }
        }
    }

    public static class JsonExtensions
    {
        /// <summary>
        /// Converts the token to T; false (and default) when it is null or does not convert.
        /// </summary>
        public static bool TryToObject<T>(this JToken token, out T value)
        {
            value = default;
            if (token == null || token.Type == JTokenType.Null)
            {
                return false;
            }
            try
            {
                value = token.ToObject<T>();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public static bool TryValue<T>(this JValue token, out T value)
        {
            return TryToObject(token, out value);
        }

        public static void AddRange<T>(this JArray array, IEnumerable<T> items)
        {
            foreach (var item in items)
            {
                array.Add(item as JToken ?? (item == null ? JValue.CreateNull() : JToken.FromObject(item)));
            }
        }
    }
}
