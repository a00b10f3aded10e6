/*
 * Saves a GET response body to a file. Execute sends the request through the base class. The
 * content then arrives through IProcessHttpContent, which recreates the file at _filePath and
 * streams the content into it. An IO failure is recorded on the callback as unsuccessful, with an
 * error result, and is not rethrown.
 */
using System.IO;
using System.Net;

using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    public abstract class DownloadFileRequest : WildcatRequest, IProcessHttpContent
    {
        protected readonly string _filePath;

        protected DownloadFileRequest(RestRequestCallback callback, string filePath)
            : base(callback)
        {
            _filePath = filePath;
        }

        protected bool Execute(string url)
        {
            return SendGetRequest(url);
        }

        void IProcessHttpContent.ProcessHttpContent(HttpContent httpContent)
        {
            try
            {
                if (File.Exists(_filePath))
                {
                    File.Delete(_filePath);
                }

                using (var file = new FileStream(_filePath, FileMode.Create))
                {
                    httpContent.WriteTo(file);
                }
            }
            catch (IOException exception)
            {
                // Only IOException is handled here. The error carries status OK because the HTTP
                // response itself arrived.
                this.Callback.IsSuccessful = false;
                this.Callback.Result = new RestRequestError(exception, HttpStatusCode.OK, -1);
            }
        }
    }
}
