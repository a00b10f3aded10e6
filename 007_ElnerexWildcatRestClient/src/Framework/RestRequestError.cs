using System;
using System.Net;
using System.Net.Http;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Failure details of one REST call: the exception when nothing came back, otherwise the HTTP
    /// status and the service code of the reply (-1 when the reply carries none).
    /// </summary>
    public class RestRequestError : IRestRequestError
    {
        public RestRequestError(Exception exception, HttpStatusCode? httpStatusCode, int? restErrorCode, string errorMessage = null)
        {
            Exception = exception;
            HttpStatusCode = httpStatusCode;
            RestErrorCode = restErrorCode;
            ErrorMessage = errorMessage ?? exception?.Message ?? httpStatusCode?.ToString();
            ErrorType = exception != null ? exception.GetType().Name : (restErrorCode == -1 ? "HttpError" : "ServiceError");
        }

        public RestRequestError(IRestRequestError source)
        {
            Exception = source.Exception;
            HttpStatusCode = source.HttpStatusCode;
            RestErrorCode = source.RestErrorCode;
            ErrorMessage = source.ErrorMessage;
            ErrorType = source.ErrorType;
        }

        public HttpStatusCode? HttpStatusCode { get; private set; }
        public int? RestErrorCode { get; private set; }
        public Exception Exception { get; private set; }
        public string ErrorMessage { get; private set; }
        public string ErrorType { get; private set; }

        /// <summary>
        /// Reads the service code from the "status" field of a JSON reply; -1 when the body is
        /// empty, not JSON or has no numeric status.
        /// </summary>
        public static int GetWildcatStatusCode(HttpResponseMessage response)
        {
            try
            {
                var text = response?.Content?.ReadAsStringAsync().GetAwaiter().GetResult();
                var status = string.IsNullOrWhiteSpace(text) ? null : JObject.Parse(text)["status"];
                if (status != null && (status.Type == JTokenType.Integer || status.Type == JTokenType.String)
                    && int.TryParse((string)status, out var code))
                {
                    return code;
                }
            }
            catch (Exception)
            {
                // not a JSON object: no service code
            }
            return -1;
        }
    }
}
