/*
 * Exception for a failed cloud call whose response body carries a JSON error with a message and a
 * code. EnsureSuccessStatusCodeAsync is the entry point: it checks a response and throws this
 * exception, carrying the HTTP status, when the body holds such an error.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;
using Elnerex.IO.Utilities;
using Newtonsoft.Json.Linq;
using Error = Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.CloudError;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    internal class MindManagerErrorException : HttpRequestResultException
    {
        internal MindManagerErrorException(Error error) : this(error.Message, error.Code) { }
        private string m_errorCode = string.Empty;

        internal MindManagerErrorException(string errorMessage, string errorCode) : base(errorMessage)
        {
            ErrorCode = errorCode;
        }

        internal string ErrorCode
        {
            // When no code came with the error, the HTTP status set at throw time is used instead;
            // with neither, the result is an empty string.
            get => string.IsNullOrEmpty(m_errorCode) ? StatusCode?.ToString() ?? string.Empty : m_errorCode;
            private set { m_errorCode = value; }
        }

        /// <summary>
        /// Returns the same response when it succeeded; otherwise it always throws, either this
        /// exception or whatever the EnsureSuccessStatusCode(true) extension raises.
        /// </summary>
        internal static async Task<HttpResponseMessage> EnsureSuccessStatusCodeAsync(HttpResponseMessage response)
        {
            var res = response;
            if (!response.IsSuccessStatusCode)
            {
                Error error = null;
                try
                {
                    var jobj = await response.Content.ReadAsJObjectAsync();
                    error = jobj.ToObject<Error>();
                }
                catch
                {
                    // no json can serialize
                }
                // Only an error body with a non-empty message counts; an empty body, non-JSON body
                // or JSON without a message takes the else branch.
                if (!string.IsNullOrEmpty(error?.Message))
                {
                    // The response is not handed back once this throws, so its content is released
                    // here.
                    response.Content?.Dispose();
                    throw new MindManagerErrorException(error) { StatusCode = response.StatusCode };
                }
                else
                {
                    response.EnsureSuccessStatusCode(true);
                }
            }
            return res;
        }
    }
}
