using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Extensions
{
    internal static class NewtonsoftJsonExtensions
    {
        /// <summary>
        /// Creates one instance of an object defined by the type T from the object stored under the key
        /// </summary>
        /// <typeparam name="T">the return type of the factory</typeparam>
        /// <param name="jObject">jobject containing the object</param>
        /// <param name="CreateItemDelegate">factory function to create one T</param>
        /// <returns>the created object</returns>
        public static T Convert<T>(this JObject jObject, string key, Func<JObject, T> CreateItemDelegate)
        {
            // A missing or non-object value reaches the factory as null, so the factory must
            // accept null.
            var obj = jObject[key] as JObject;
            return CreateItemDelegate(obj);
        }

        /// <summary>
        /// Creates one instance of an object defined by the type T for each object in the jArray
        /// and places it into a list
        /// </summary>
        /// <typeparam name="T">the return type of the factory</typeparam>
        /// <param name="jObject">jobject containing the jarray</param>
        /// <param name="CreateItemDelegate">factory function to create one T</param>
        /// <returns>a list of objects</returns>
        public static List<T> JObjectsToList<T>(this JObject jObject, string key, Func<JObject, T> CreateItemDelegate)
        {
            // Unlike JTokensToList, a missing key here ends in an exception rather than an empty
            // list.
            var jArray = jObject[key] as JArray;
            return jArray.JObjectsToList(CreateItemDelegate);
        }

        /// <summary>
        /// Creates one instance of an object defined by the type T for each object in the jArray
        /// and places it into a list
        /// </summary>
        /// <typeparam name="T">the return type of the factory</typeparam>
        /// <param name="jarray">jarray containing the objects</param>
        /// <param name="CreateItemDelegate">factory function to create one T</param>
        /// <returns>a list of object</returns>
        public static List<T> JObjectsToList<T>(this JArray jarray, Func<JObject, T> CreateItemDelegate)
        {
            // Items that are not objects reach the factory as null.
            return jarray.Select(t => CreateItemDelegate(t as JObject)).ToList();
        }

        public static List<T> JTokensToList<T>(this JObject jObject, string key)
        {
            var jarray = jObject[key] as JArray;
            // A missing or non-array value gives an empty list rather than null.
            return jarray == null ? new List<T>() : jarray.Values<T>().ToList();
        }

        public static List<T> JTokensToList<T>(this JArray jarray)
        {
            return jarray.Values<T>().ToList();
        }

        /// <summary>
        /// Mft uses Timestamp timestamps: 1465239359000 for example is 2016-06-06 18:55:59Z
        /// <Remarks>Anything out of the DateTime range is converted to DateTime.MaxValue</Remarks>
        /// </summary>
        public static DateTime ToDateTime(this JToken jToken)
        {
            var jValue = jToken as JValue;
            // Null, JSON null and non-integer values such as strings or floats are all rejected.
            if ((jValue == null) || (jValue.Value == null) || (jToken.Type != JTokenType.Integer))
            {
                throw new InvalidDataException("Invalid timestamp value");
            }
            var timestamp = (long)jToken;

            // Milliseconds from the epoch at which the value is mapped to DateTime.MaxValue
            // instead of being converted.
            const long MaxValueInMilliseconds = 253370764800000;
            if (timestamp >= MaxValueInMilliseconds)
            {
                return DateTime.MaxValue;
            }

            // Milliseconds are divided into seconds, for example 1500 gives 1970-01-01 00:00:01.5;
            // the result has an unspecified DateTimeKind.
            return new DateTime(1970, 1, 1, 0, 0, 0, 0).AddSeconds(timestamp / 1000.0);
        }

        public static HttpContent ToHttpContent(this JObject jObject)
        {
            return new StringContent(jObject.ToString(), Encoding.UTF8, "application/json");
        }
    }
}
