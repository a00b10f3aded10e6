/*
 * Decides whether a failed web request may be sent again by checking the WebException status
 * against a fixed set of name-resolution, connection, send, receive, keep-alive, protocol and
 * timeout failures; callers use AllowResendingRequests as an extension method on a caught
 * exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace Elnerex.Wildcat.RestClient
{
    public static class WildcatWebExceptionExtensions
    {
        /// <summary>
        /// Static and shared by all callers; a status not in this list, such as RequestCanceled,
        /// makes AllowResendingRequests return false.
        /// </summary>
        private static List<WebExceptionStatus> _webExceptionsToProcess = new List<WebExceptionStatus>
                                                                              {
                                                                                  WebExceptionStatus.NameResolutionFailure,
                                                                                  WebExceptionStatus.ConnectFailure,
                                                                                  WebExceptionStatus.ReceiveFailure,
                                                                                  WebExceptionStatus.SendFailure,
                                                                                  WebExceptionStatus.KeepAliveFailure,
                                                                                  WebExceptionStatus.ProtocolError,
                                                                                  WebExceptionStatus.Timeout
                                                                              };

        public static bool AllowResendingRequests(this WebException webException)
        {
            // A null exception returns false instead of throwing, because the null check
            // short-circuits before Status is read.
            return webException != null && _webExceptionsToProcess.Contains(webException.Status);
        }
    }
}
