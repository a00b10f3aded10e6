/*
 * Sends GET, POST, PUT or DELETE requests through a given HttpClient and turns each successful
 * JSON response body into an object of type T. Every Process method checks the status first and
 * then reads the body through Deserialize inside the using block. The body is therefore fully read
 * before the response is disposed.
 */
using Microsoft.Http;
using System.Runtime.Serialization.Json;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Wildcat Rest API Access
    /// </summary>
    static class HttpResponseUtilities<T> where T : class
    {
        /// <summary>
        /// Given an HttpResponse where the content body for the message is JSON 
        /// data, deserialize and return a .NET object of type T.
        /// </summary>
        /// <param name="response">The response from the Wildcat Rest Server.</param>
        public static T Deserialize(HttpResponseMessage response)
        {
            // A new serializer is built on each call. The as cast yields null instead of throwing
            // when the object read is not a T.
            DataContractJsonSerializer serializer = new DataContractJsonSerializer(typeof(T));
            return serializer.ReadObject(response.Content.ReadAsStream()) as T;
        }

        public static T ProcessGetRequest(HttpClient httpClient, string url)
        {
            using (HttpResponseMessage response = httpClient.Get(url))
            {
                // Throws on a non-success status, so an error body is never parsed as T.
                response.EnsureStatusIsSuccessful();
                return HttpResponseUtilities<T>.Deserialize(response);
            }
        }

        public static T ProcessPostRequest(HttpClient httpClient, string url, HttpContent httpContent)
        {
            using (HttpResponseMessage response = httpClient.Post(url, httpContent))
            {
                response.EnsureStatusIsSuccessful();
                return HttpResponseUtilities<T>.Deserialize(response);
            }
        }

        public static T ProcessPutRequest(HttpClient httpClient, string url, HttpContent httpContent)
        {
            using (HttpResponseMessage response = httpClient.Put(url, httpContent))
            {
                response.EnsureStatusIsSuccessful();
                return HttpResponseUtilities<T>.Deserialize(response);
            }           
        }

        public static T ProcessDeleteRequest(HttpClient httpClient, string url)
        {
            using (HttpResponseMessage response = httpClient.Delete(url))
            {
                response.EnsureStatusIsSuccessful();
                return HttpResponseUtilities<T>.Deserialize(response);
            }
        }
    }
}
