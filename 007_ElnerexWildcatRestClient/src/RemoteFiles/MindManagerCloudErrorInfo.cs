/*
 * Turns an error value, usually an exception caught from a cloud request, into the code,
 * description and type exposed through IRemoteErrorInfo. FlattenException can first dig through
 * the inner exceptions to the first request or name-conflict exception. Init then takes the code
 * and message from the service's own error if there is one, maps an HTTP status to a localized
 * resource message, or falls back to the exception's message text.
 */
using System;
using System.Net;
using System.Net.Http;
using Elnerex.IO.Utilities;
using Elnerex.Wildcat.RestClient.Properties;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    internal class MindManagerCloudErrorInfo : IRemoteErrorInfo
    {
        public string Code { get; private set; } = string.Empty;

        public string Description { get; private set; } = string.Empty;

        internal MindManagerCloudErrorInfo(Object code)
        {
            Init(code);
        }

        /// <summary>
        /// Set by Init, which assigns StandardError on every path.
        /// </summary>
        public EmjErrorType Type { get; private set; }
        /// <summary>
        /// Walks the InnerException chain and stops at the first exception of one of the four
        /// listed types, so an error wrapped by other layers (for example inside an
        /// AggregateException) is reported by its real cause.
        /// </summary>
        internal static Exception FlattenException(Exception e)
        {
            // res starts as the outer exception, so when nothing in the chain matches, the input
            // comes back unchanged; a null input returns null.
            Exception res = e;
            while (e != null)
            {
                if (e is MindManagerErrorException
                    || e is RemoteNameConflictException
                    || e is HttpRequestResultException
                    || e is HttpRequestException)
                {
                    res = e;
                    break;
                }
                else
                {
                    e = e.InnerException;
                }
            }
            return res;
        }

        private void Init(Object code)
        {
            Exception ex = code as Exception;
            if (ex != null)
            {
                // This test must come before the HttpRequestResultException one:
                // MindManagerErrorException derives from it, so swapping them would replace the
                // service's own code and message with generic status text.
                if (ex is MindManagerErrorException mex)
                {
                    Code = mex.ErrorCode;
                    Description = mex.Message;
                }
                else if (code is HttpRequestResultException hex)
                {
                    if (hex.StatusCode != null)
                    {
                        var statuscode = hex.StatusCode.Value;
                        // Code holds the enum name, not the number: a 404 gives "NotFound".
                        Code = statuscode.ToString();
                        switch (statuscode)
                        {
                            case HttpStatusCode.BadRequest:
                            case HttpStatusCode.MethodNotAllowed:
                                Description = Resources.ErrorInvalidRequest;
                                break;
                            case HttpStatusCode.Unauthorized:
                                Description = Resources.ErrorUnauthenticated;
                                break;
                            case HttpStatusCode.Forbidden:
                                Description = Resources.ErrorAcessDenied;
                                break;
                            case HttpStatusCode.NotFound:
                                Description = Resources.ErrorItemNotFound;
                                break;
                            case HttpStatusCode.InternalServerError:
                            case HttpStatusCode.BadGateway:
                            case HttpStatusCode.ServiceUnavailable:
                                Description = Resources.ErrorServiceNotAvailable;
                                break;
                            case HttpStatusCode.NotImplemented:
                            case HttpStatusCode.HttpVersionNotSupported:
                                Description = Resources.ErrorNotSupported;
                                break;
                            case HttpStatusCode.RequestTimeout:
                            case HttpStatusCode.GatewayTimeout:
                                Description = Resources.ErrorTimeout;
                                break;
                            // Any unlisted status, for example 409 Conflict, gets the general
                            // message while Code still names the status.
                            default:
                                Description = Resources.ErrorGeneralException;
                                break;
                        }
                    }
                    else
                    {
                        // With no status there is nothing to map, so the exception's own message
                        // is shown and Code stays empty.
                        Description = ex.Message;
                        Code = string.Empty;
                    }
                }
                else
                {
                    Description = ex.Message;

                    Code = string.Empty;
                }
            }
            else
            {
                // A value that is not an exception is shown as its ToString text, so code must not
                // be null here.
                Description = code.ToString();
                Code = string.Empty;
            }

            Type = EmjErrorType.StandardError;
        }

    }
}
