using System;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// One call of a REST API: a relative URL, a method and optional content. A client queues it
    /// (RestClient.QueueRequest / ExecuteRequest), sends it, and on a reply reads it with
    /// ProcessResponseAsync. A failed request may be sent again, so content is created anew for
    /// each send.
    /// </summary>
    public abstract class RestRequest
    {
        private readonly TaskCompletionSource<object> _completion = new TaskCompletionSource<object>();

        protected RestRequest(RestRequestCallbacks callbacks)
        {
            Callbacks = callbacks ?? new RestRequestCallbacks();
            Callbacks.RestRequest = this;
        }

        public RestRequestCallbacks Callbacks { get; private set; }

        internal abstract string Url { get; }

        internal abstract HttpMethod HttpMethod { get; }

        /// <summary>
        /// False keeps the request body out of the log (e.g. a password).
        /// </summary>
        internal virtual bool AllowContentLogging
        {
            get { return true; }
        }

        public HttpResponseMessage Response { get; internal set; }

        public RestRequestError RestError { get; internal set; }

        public bool IsSuccessful { get; internal set; }

        public object Result { get; internal set; }

        public int ResendAttempts { get; internal set; }

        public int MaximumResendAttempts { get; set; }

        public bool RequestCancelled { get; private set; }

        /// <summary>
        /// The client session the request was queued in; replies of an earlier session are not
        /// taken as the current session's.
        /// </summary>
        internal string SessionId { get; set; }

        internal bool ThrottleRequest { get; set; }

        /// <summary>
        /// Completes when the request has its final outcome: the result, a fault, or cancelled.
        /// </summary>
        internal Task<object> Completion
        {
            get { return _completion.Task; }
        }

        protected virtual HttpContent CreateContent()
        {
            return null;
        }

        /// <summary>
        /// Reads the successful reply in Response; the default has no result.
        /// </summary>
        protected virtual Task<object> ProcessResponseAsync()
        {
            return TaskUtilities.CreateTaskFromObject<object>(null);
        }

        internal HttpContent GetContent()
        {
            return CreateContent();
        }

        internal Task<object> ReadResponseAsync()
        {
            return ProcessResponseAsync();
        }

        internal void ClearResponseResults()
        {
            Response = null;
            RestError = null;
            IsSuccessful = false;
            Result = null;
        }

        internal void CancelRequest()
        {
            RequestCancelled = true;
            IsSuccessful = false;
            Callbacks.OnRequestCancelled();
            _completion.TrySetCanceled();
        }

        internal void SetCompleted()
        {
            _completion.TrySetResult(Result);
        }

        internal void SetFailed()
        {
            var error = RestError;
            var exception = error.Exception ?? new HttpRequestException(
                string.Format("{0} {1} failed: HTTP {2}, service code {3}", HttpMethod, Url, (int?)error.HttpStatusCode, error.RestErrorCode));
            if (_completion.TrySetException(exception))
            {
                // observed here, so an outcome nobody awaits is not reported as unobserved
                var unused = _completion.Task.Exception;
            }
        }
    }

    /// <summary>
    /// A request whose reply is a JSON object (T = JObject) or array (T = JArray) that
    /// ConvertResults turns into the request's result.
    /// </summary>
    public abstract class RestRequest<T> : RestRequest where T : JToken
    {
        protected RestRequest(RestRequestCallbacks callbacks) : base(callbacks)
        {
        }

        internal abstract object ConvertResults(T jToken);

        protected override async Task<object> ProcessResponseAsync()
        {
            JToken token;
            if (typeof(T) == typeof(JArray))
            {
                token = await Response.Content.ReadAsJArrayAsync().ConfigureAwait(false);
            }
            else
            {
                token = await Response.Content.ReadAsJObjectAsync().ConfigureAwait(false);
            }
            return ConvertResults((T)token);
        }
    }
}
