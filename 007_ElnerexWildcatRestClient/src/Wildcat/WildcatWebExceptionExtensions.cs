/*
 * Decides whether a WebException warrants sending the request again by checking its Status against
 * a fixed set of name resolution, connection, send, receive, keep-alive, protocol and timeout
 * failures.
 */
using System.Collections.Generic;
using System.Net;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public static class WildcatWebExceptionExtensions
    {
        private static readonly List<WebExceptionStatus> _webExceptionsToProcess = new List<WebExceptionStatus>
        {
            WebExceptionStatus.NameResolutionFailure,
            WebExceptionStatus.ConnectFailure,
            WebExceptionStatus.ReceiveFailure,
            WebExceptionStatus.SendFailure,
            WebExceptionStatus.KeepAliveFailure,
            WebExceptionStatus.ProtocolError,
            WebExceptionStatus.Timeout,
        };

        /// <summary>
        /// With this function we determine if certain web exception should be resended
        /// </summary>
        /// <param name="webException"></param>
        /// <returns></returns>
        public static bool AllowResendingRequests(this WebException webException)
        {
            // A null exception returns false rather than throwing, and any status outside the
            // list, such as RequestCanceled, also returns false.
            return webException != null && _webExceptionsToProcess.Contains(webException.Status);
        }
    }
}
