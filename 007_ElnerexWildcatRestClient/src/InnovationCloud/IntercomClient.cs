/*
 * Talks to the server at the IntercomUrl setting through one HttpClient per instance, whose Basic
 * auth, base address and JSON Accept header are set once in the constructor and apply to every
 * request. GetConversations reads a user's conversation list, giving null on a 404 or a missing
 * key and a faulted task on other status errors. SendEvent and SetUserCustomData build JSON bodies
 * and hand them to Post, which sends them without being awaited and only logs failures. MakeTask
 * wraps a value so every continuation branch returns the same task type for Unwrap.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using Elnerex.IO.Log;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.InnovationCloud
{
    public class IntercomClient
    {
        private HttpClient _intercomClient = new HttpClient();

        public IntercomClient()
        {
            // Setup the HTTP request
            var authInfo = string.Format("{0}:{1}", "YOUR_INTERCOM_APP_ID", "YOUR_INTERCOM_API_KEY");
            // Basic auth needs the id:key pair as ASCII bytes encoded in base64.
            authInfo = Convert.ToBase64String(Encoding.ASCII.GetBytes(authInfo));
            _intercomClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", authInfo);
            _intercomClient.BaseAddress = new Uri(Properties.Settings.Default.IntercomUrl);
            _intercomClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
        }

        /// <returns>Null, or the conversations thread list</returns>
        public Task<JToken> GetConversations(bool unreadOnly, string userId)
        {
            // Retrieve the conversations
            string getConversationsUrl = "conversations?type=user";
            if (unreadOnly)
            {
                getConversationsUrl += "&unread=true";
            }
            // Only the user id is escaped; unreadOnly true with id "a b" gives
            // "conversations?type=user&unread=true&user_id=a%20b".
            getConversationsUrl += "&user_id=" + Uri.EscapeUriString(userId);

            Task<HttpResponseMessage> task = _intercomClient.GetAsync(getConversationsUrl);
            return task.ContinueWith(conversationTask => 
            {
                HttpResponseMessage response = conversationTask.Result;
                // A 404 completes the task with null instead of faulting in
                // EnsureSuccessStatusCode.
                if (response.StatusCode == HttpStatusCode.NotFound)
                {
                    return MakeTask(null); //No conversations
                }

                try
                {
                    response.EnsureSuccessStatusCode();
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

        /// <summary>
        /// Posts the event to "events" with created_at in whole Unix seconds; the metadata key is
        /// added only when metadata is given.
        /// </summary>
        public void SendEvent(string eventName, string userId, Dictionary<string, string> metadata)
        {
            JObject jsonObject = new JObject();
            jsonObject["event_name"] = eventName;
            jsonObject["user_id"] = userId;

            double cur_time = Math.Round((DateTime.UtcNow - new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds);
            jsonObject["created_at"] = (long)cur_time;

            if (metadata != null)
            {
                JObject metadataJson = new JObject();
                foreach (KeyValuePair<string, string> p in metadata)
                {
                    // Each pair becomes one string property; dictionary keys are unique, so none
                    // overwrites another.
                    metadataJson[p.Key] = p.Value;
                }

                jsonObject["metadata"] = metadataJson;
            }

            // The task from Post is dropped, so this method returns before the request is
            // answered.
            Post("events", jsonObject, nameof(SendEvent));
        }

        public void SetUserCustomData(string userId, Dictionary<string, string> customData)
        {
            JObject jsonObject = new JObject();
            jsonObject["user_id"] = userId;

            JObject metadataJson = new JObject();
            // Unlike metadata in SendEvent, customData is not checked, so a null dictionary throws
            // in this foreach.
            foreach (KeyValuePair<string, string> p in customData)
            {
                metadataJson[p.Key] = p.Value;
            }

            jsonObject["custom_attributes"] = metadataJson;

            // The values go to "users" under custom_attributes, and the answer is not awaited.
            Post("users", jsonObject, nameof(SetUserCustomData));
        }

        /// <summary>
        /// Sends the body without waiting for the answer; a failure is only logged.
        /// </summary>
        private Task Post(string path, JObject body, string caller)
        {
            var content = new StringContent(body.ToString(), Encoding.UTF8, "application/json");
            // The continuation runs after the send ends; a network failure or a non-success status
            // throws inside the try and is only logged, so the returned task still completes
            // normally.
            return _intercomClient.PostAsync(path, content).ContinueWith(postTask =>
            {
                try
                {
                    postTask.Result.EnsureSuccessStatusCode();
                }
                catch (Exception ex)
                {
                    ClientLogManager.LogExceptionAsError(ex, "REST", $"{nameof(IntercomClient)}.{caller}");
                }
            });
        }

        /// <summary>
        /// Wraps a known value in a started task so it can be returned where a Task&lt;JToken&gt;
        /// is expected.
        /// </summary>
        private Task<JToken> MakeTask(JToken token)
        {
            var t = new Task<JToken>(() => token);
            t.Start();
            return t;
        }
    }
}
