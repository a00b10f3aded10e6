/*
 * Wraps the capture and collaboration endpoints. Each public method sends one request through
 * CloudService.SendAsync, which adds the token header and retries once after a renewal, and then
 * turns the JSON reply into model objects. Both public SendItemAsync overloads lead into one
 * private overload, which builds a multipart body with ContentFactory. Single-item replies pass
 * through CreateCaptureItem, which checks the status and deserializes the body. The manager keeps
 * no state beyond the CloudService it was built with, and each response it gets is disposed inside
 * a using block.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.Cloud
{
    public class CaptureManager
    {
        /// <summary>
        /// The shared service supplies the HttpClient and the current id token for every call made
        /// here.
        /// </summary>
        private CloudService m_cloudService;

        /// <summary>
        /// Internal, so outside code gets an instance through CloudService.CaptureManager, which
        /// caches one per service.
        /// </summary>
        internal CaptureManager(CloudService cloudService)
        {
            m_cloudService = cloudService;
        }

        /// <summary>
        /// The id is appended to capture/ as a path segment. The response is disposed only after
        /// CreateCaptureItem has read its body.
        /// </summary>
        public async Task<CaptureItem> GetItemAsync(string id, CancellationToken cancelationToken = default(CancellationToken))
        {
            using (HttpResponseMessage response = await m_cloudService.SendAsync($"{Constants.EndPointCapture}/{id}", HttpMethod.Get, null, cancelationToken))
            {
                return await CreateCaptureItem(response);
            }
        }
        /// <summary>
        /// Forwards to the private overload with no recipient, so the multipart body carries no
        /// user_id or team_id part.
        /// </summary>
        public async Task<CaptureItem> SendItemAsync(CaptureItem item, Stream stream = null, CancellationToken cancelationToken = default(CancellationToken))
        {
            return await SendItemAsync(item, stream, (CollaborateItem)null, cancelationToken);
        }
        /// <summary>
        /// Same path as the overload without a recipient, but here the recipient's Id is added as a
        /// part named user_id or team_id, depending on its concrete type.
        /// </summary>
        public async Task<CaptureItem> SendItemAsync(CaptureItem item, CollaborateItem recipient, Stream stream = null, CancellationToken cancelationToken = default(CancellationToken))
        {
            return await SendItemAsync(item, stream, recipient, cancelationToken);
        }
        /// <summary>
        /// Senders come first and recipients after them, in one list. With None, no request is sent
        /// and an empty list is returned. Example: SendersAndRecipients with a reply holding two
        /// senders and one recipient yields three users.
        /// </summary>
        public async Task<IEnumerable<CollaborateUser>> GetCollaborateUsersAsync(CollaborateUserType userType, CancellationToken cancelationToken = default(CancellationToken))
        {
            List<CollaborateUser> res = new List<CollaborateUser>();

            if (userType != CollaborateUserType.None)
            {
                using (HttpResponseMessage response = await m_cloudService.SendAsync(Constants.EndPointCollaborateUsers, HttpMethod.Get, null, cancelationToken))
                {
                    response.EnsureSuccessStatusCode();
                    string responseContent = await response.Content.ReadAsStringAsync();
                    JObject jobject = JObject.Parse(responseContent);

                    if (jobject != null && jobject.HasValues)
                    {
                        // Senders
                        if (userType.HasFlag(CollaborateUserType.Senders) && jobject[Constants.FieldSenders]?.HasValues == true)
                        {
                            // ReadAsStringAsync takes no token, so cancellation is checked again
                            // before converting.
                            cancelationToken.ThrowIfCancellationRequested();
                            var senders = jobject[Constants.FieldSenders].ToObject<List<CollaborateUser>>();
                            res.AddRange(senders);
                        }
                        // Recipients
                        if (userType.HasFlag(CollaborateUserType.Recipients) && jobject[Constants.FieldRecipients]?.HasValues == true)
                        {
                            cancelationToken.ThrowIfCancellationRequested();
                            var recipients = jobject[Constants.FieldRecipients].ToObject<List<CollaborateUser>>();
                            res.AddRange(recipients);
                        }
                    }
                }
            }
            
            return res;
        }

        /// <summary>
        /// When getAcceptedTeamsOnly is false, pending=true is appended to the query. A missing or
        /// empty teams array leaves the result as an empty list.
        /// </summary>
        public async Task<IEnumerable<CollaborateTeam>> GetTeamsAsync(bool getAcceptedTeamsOnly = false, CancellationToken cancelationToken = default(CancellationToken))
        {
            List<CollaborateTeam> res = new List<CollaborateTeam>();

            string endPoint = getAcceptedTeamsOnly ? Constants.EndPointCloudTeam : Constants.EndPointCloudTeam + "?pending=true";
            using (HttpResponseMessage response = await m_cloudService.SendAsync(endPoint, HttpMethod.Get, null, cancelationToken))
            {
                response.EnsureSuccessStatusCode();
                string responseContent = await response.Content.ReadAsStringAsync();
                JObject jobject = JObject.Parse(responseContent);

                if (jobject?[Constants.FieldTeams]?.HasValues == true)
                {
                    cancelationToken.ThrowIfCancellationRequested();
                    res = jobject[Constants.FieldTeams].ToObject<List<CollaborateTeam>>();
                }
            }

            return res;
        }

        /// <summary>
        /// Throws HttpRequestException for a non-success status, and also for a body that is not
        /// valid JSON. In the second case the message is the reason phrase of a 400, Bad Request.
        /// </summary>
        async Task<CaptureItem> CreateCaptureItem(HttpResponseMessage response)
        {
            response.EnsureSuccessStatusCode();
            string responseContent = await response.Content.ReadAsStringAsync();
            CaptureItem item = null;
            try
            {
                item = JsonConvert.DeserializeObject<CaptureItem>(responseContent);
            }
            catch (JsonReaderException)
            {
                HttpResponseMessage ex = new HttpResponseMessage(HttpStatusCode.BadRequest);
                throw new HttpRequestException(ex.ReasonPhrase);
            }
            return item;
        }
        /// <summary>
        /// The content and the response are both disposed when the block ends. Disposing the
        /// multipart content also disposes the StreamContent and, through it, the stream the caller
        /// passed in.
        /// </summary>
        async Task<CaptureItem> SendItemAsync(CaptureItem item, Stream stream = null, CollaborateItem recipient = null, CancellationToken cancelationToken = default(CancellationToken))
        {
            var contentFactory = new ContentFactory();
            using (HttpContent content = contentFactory.CreateMultipartFormDataContent(item, stream, recipient))
            using (HttpResponseMessage response = await m_cloudService.SendAsync(Constants.EndPointCapture, HttpMethod.Post, content, cancelationToken))
            {
                return await CreateCaptureItem(response);
            }
        }
    }
}
