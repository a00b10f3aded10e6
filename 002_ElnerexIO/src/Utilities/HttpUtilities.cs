using System;
using System.Net;
using System.Net.Http;
using System.Threading;

namespace Elnerex.IO.Utilities
{
    /// <summary>
    /// A request that ended with an unsuccessful HTTP status; StatusCode tells which.
    /// </summary>
    public class HttpRequestResultException : HttpRequestException
    {
        public HttpRequestResultException(string message)
            : base(message)
        {
        }

        public HttpStatusCode? StatusCode { get; set; }
    }

    public static class HttpClientFactory
    {
        /// <summary>
        /// A new client (with gzip/deflate decompression), configured by the caller's action.
        /// </summary>
        public static HttpClient Create(Action<HttpClient> configure)
        {
            var client = new HttpClient(new HttpClientHandler { AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate });
            configure?.Invoke(client);
            return client;
        }
    }

    public static class HttpExtensions
    {
        /// <summary>
        /// Throws HttpRequestResultException carrying the status when the response did not
        /// succeed, disposing its content first when asked.
        /// </summary>
        public static HttpResponseMessage EnsureSuccessStatusCode(this HttpResponseMessage response, bool disposeContent)
        {
            if (!response.IsSuccessStatusCode)
            {
                if (disposeContent)
                {
                    response.Content?.Dispose();
                }
                throw new HttpRequestResultException($"Response status code does not indicate success: {(int)response.StatusCode} ({response.ReasonPhrase}).")
                {
                    StatusCode = response.StatusCode
                };
            }
            return response;
        }

        /// <summary>
        /// HttpClient reports its own timeout as a cancellation. When the caller's token was not
        /// cancelled, this throws the request error found by flatten, or else a TimeoutException;
        /// when it was, it returns and the caller rethrows the cancellation.
        /// </summary>
        public static void ThrowHttpClientTimeoutIfRequired(this OperationCanceledException e, CancellationToken cancellationToken, Func<Exception, Exception> flatten)
        {
            if (cancellationToken.IsCancellationRequested)
            {
                return;
            }
            var flat = flatten?.Invoke(e);
            if (flat != null && !(flat is OperationCanceledException))
            {
                throw flat;
            }
            throw new TimeoutException("The request timed out.", e);
        }
    }
}
