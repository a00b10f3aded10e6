/*
 * Debug-only helpers whose calls are compiled out of non-DEBUG builds. One replaces the Wildcat
 * client's default request headers with a single Cookie header; the other sends a synchronous GET
 * and fails on a non-success status or an unparsable JSON body.
 */
using System.Diagnostics;
using System.Web.Script.Serialization;

using Microsoft.Http;
using Microsoft.Http.Headers;

namespace Elnerex.Wildcat.RestClient
{
    static class DebugExtensions
    {
        [Conditional("DEBUG")]
        public static void DebugSetCookie(this RestAccessManager restClient, string newCookie)
        {
            // This replaces the headers rather than merging them, so any defaults set earlier on
            // the client are dropped.
            var defaultHeaders = new RequestHeaders();
            defaultHeaders.Add("Cookie", newCookie);

            restClient.WildcatClient.HttpClient.DefaultHeaders = defaultHeaders;
        }

        [Conditional("DEBUG")]
        public static void DebugGetRequest(this HttpClient httpClient, string url)
        {
            using (var response = httpClient.Get(url))
            {
                response.EnsureStatusIsSuccessful();
                var javaScriptSerializer = new JavaScriptSerializer();
                // The parsed result is discarded, so this call only checks that the body is valid
                // JSON.
                javaScriptSerializer.DeserializeObject(response.Content.ReadAsString());
            }
        }
    }
}
