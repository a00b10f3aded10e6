/*
 * Builds an HttpRequestMessage for GET, POST, PUT or DELETE, lets the caller adjust it through a
 * callback, and sends it with HttpClient.SendAsync. There are two overload sets. One takes the
 * address as a string and sends without a cancellation token; the other takes a Uri and passes a
 * CancellationToken to SendAsync. Every method follows the same order: create the request, attach
 * any body, invoke preAction, then send. The callback therefore sees the final method, address and
 * content, and can add headers before anything goes out.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient
{
    internal static class HttpClientExtensions
    {
        #region Public Methods
        
        public static Task<HttpResponseMessage> GetAsync(this HttpClient httpClient, string uri, Action<HttpRequestMessage> preAction)
        {
            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Get, uri);
            // preAction is invoked unconditionally, so callers must pass a delegate even when they
            // have nothing to add; a null one throws before any request is sent.
            preAction(request);

            return httpClient.SendAsync(request);
        }

        public static Task<HttpResponseMessage> PostAsync(this HttpClient httpClient, string uri, HttpContent content, Action<HttpRequestMessage> preAction)
        {
            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Post, uri);
            // The body is set before preAction so the callback can inspect or change content
            // headers as well as request headers.
            request.Content = content;

            preAction(request);
            return httpClient.SendAsync(request);
        }

        public static Task<HttpResponseMessage> PutAsync(this HttpClient httpClient, string uri, HttpContent content, Action<HttpRequestMessage> preAction)
        {
            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Put, uri);
            request.Content = content;

            preAction(request);
            return httpClient.SendAsync(request);
        }

        public static Task<HttpResponseMessage> DeleteAsync(this HttpClient httpClient, string uri, Action<HttpRequestMessage> preAction)
        {
            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Delete, uri);
            preAction(request);

            return httpClient.SendAsync(request);
        }

        public static Task<HttpResponseMessage> GetAsync(this HttpClient httpClient, Uri uri, Action<HttpRequestMessage> preAction, CancellationToken cancellationToken)
        {
            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Get, uri);
            preAction(request);
            // The token goes to SendAsync only, so building the request and running preAction
            // cannot be cancelled.
            return httpClient.SendAsync(request, cancellationToken);
        }

        public static Task<HttpResponseMessage> PostAsync(this HttpClient httpClient, Uri uri, HttpContent content, Action<HttpRequestMessage> preAction, CancellationToken cancellationToken)
        {
            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Post, uri) { Content = content };
            preAction(request);
            return httpClient.SendAsync(request, cancellationToken);
        }

        public static Task<HttpResponseMessage> PutAsync(this HttpClient httpClient, Uri uri, HttpContent content, Action<HttpRequestMessage> preAction, CancellationToken cancellationToken)
        {
            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Put, uri) { Content = content };
            preAction(request);
            return httpClient.SendAsync(request, cancellationToken);
        }

        public static Task<HttpResponseMessage> DeleteAsync(this HttpClient httpClient, Uri uri, Action<HttpRequestMessage> preAction, CancellationToken cancellationToken)
        {
            HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Delete, uri);
            preAction(request);
            return httpClient.SendAsync(request, cancellationToken);
        }
     
        #endregion
    }
}
