/*
 * Calls two JSON endpoints, each with a new HttpClient: a license status read from a caller-given
 * URL, and a conversation list read with a bearer JWT built for the user. Each request chains
 * continuations in which the response status is checked and the body is read as a JObject, and
 * Unwrap flattens the nested task so callers get a single task. A non-success status is logged and
 * rethrown, so the returned task faults, while a 404 on conversations gives a null result. GetJwt
 * signs a short-lived HMAC-SHA256 token whose payload carries the user id.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using JWT;
using JWT.Algorithms;
using JWT.Serializers;
using Elnerex.IO.Log;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.InnovationCloud
{
    public class CrowdcastClient
    {
        public CrowdcastClient()
        {
            
        }

        public Task<JObject> GetLicenseStatus(string url)
        {
            var licenseClient = new HttpClient();
            licenseClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            licenseClient.BaseAddress = new Uri(url);

            // The empty relative path sends the request to the BaseAddress itself.
            Task<HttpResponseMessage> task = licenseClient.GetAsync("");
            return task.ContinueWith(licenseTask => 
            {
                HttpResponseMessage response = licenseTask.Result;
                try
                {
                    response.EnsureSuccessStatusCode();
                    return response.Content.ReadAsJObjectAsync();
                }
                catch (Exception ex)
                {
                    ClientLogManager.LogExceptionAsError(ex, "REST", $"{nameof(CrowdcastClient)}.{nameof(GetLicenseStatus)}");
                    throw ex;
                }
            }).Unwrap();
        }

        /// <returns>Null, or the conversations thread list</returns>
        public Task<JToken> GetConversations(string url, string userId)
        {
            string conversationUrl = "support/api/conversations/";

            var pulseClient = new HttpClient();
            pulseClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            pulseClient.BaseAddress = new Uri(url);
            pulseClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", GetJwt(userId));

            Task<HttpResponseMessage> task = pulseClient.GetAsync(conversationUrl);
            return task.ContinueWith(conversationTask =>
            {
                HttpResponseMessage response = conversationTask.Result;
                // A 404 completes the task with null instead of reaching EnsureSuccessStatusCode
                // and faulting.
                if (response.StatusCode == HttpStatusCode.NotFound)
                {
                    return MakeTask(null); //No conversations
                }

                try
                {
                    response.EnsureSuccessStatusCode();
                    // A body that parses to null, or has no "conversations" key, also gives null;
                    // otherwise the token under that key is returned as is.
                    return response.Content.ReadAsJObjectAsync().ContinueWith(jTask =>
                        {
                            JToken conversations = null;
                            if (jTask.Result != null)
                            {
                                conversations = jTask.Result["conversations"];
                            }

                            return MakeTask(conversations);
                        }).Unwrap();
                }
                catch (Exception ex)
                {
                    ClientLogManager.LogExceptionAsError(ex, "REST", $"{nameof(IntercomClient)}.{nameof(GetConversations)}");
                    throw ex;
                }
            }).Unwrap();
        }

        public string GetJwt(string userEid)
        {
            // Current Unix time rounded to whole seconds, e.g. 1000.6 seconds after the epoch
            // becomes 1001.
            double cur_time = Math.Round((DateTime.UtcNow - new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds);
            // iat is now and exp is 1800 seconds later, so with cur_time 1000 the token expires at
            // 2800.
            var payload = new Dictionary<string, object>
            {
            {"aud", "YOUR_JWT_AUDIENCE"},
            {"iss", "http://vendor.example/desktop"},
            {"exp", System.Convert.ToInt64(cur_time + (30 * 60))}, //30 minutes
            {"iat", System.Convert.ToInt64(cur_time)},
            {"userEid", userEid}
            };

            // The key string is base64url-decoded into raw bytes, and the payload is signed with
            // HMAC-SHA256 over those bytes.
            var key = new JwtBase64UrlEncoder().Decode("YOUR_JWT_SIGNING_KEY");
            var token = new JwtEncoder(new HMACSHA256Algorithm(), new JsonNetSerializer(), new JwtBase64UrlEncoder()).Encode(payload, key);

            return token;
        }

        /// <summary>
        /// Wraps a known value in a started task so every continuation branch returns a
        /// Task&lt;JToken&gt; for Unwrap.
        /// </summary>
        private Task<JToken> MakeTask(JToken token)
        {
            var t = new Task<JToken>(() => token);
            t.Start();
            return t;
        }
    }
}
