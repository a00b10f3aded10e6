namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// A log record about one request: AppendRequestData adds its method, URL and attempt count.
    /// </summary>
    internal class RestRequestLogRecord : LogRecord
    {
        private readonly RestRequest _request;

        public RestRequestLogRecord(RestRequest request, string message)
        {
            _request = request;
            Initialize(message);
        }

        public ILogRecord AppendRequestData()
        {
            return Append("method", _request.HttpMethod)
                   .Append("url", _request.Url)
                   .Append("resendAttempts", _request.ResendAttempts);
        }
    }
}
