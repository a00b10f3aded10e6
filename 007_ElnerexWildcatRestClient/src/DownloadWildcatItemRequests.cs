using System.IO;
using System.ComponentModel;
using Microsoft.Http;
using Elnerex.MindManager.MffCore;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Writes response content to _filePath. Any existing file at that path is deleted first.
    /// </summary>
    public abstract class DownloadWildcatItemRequest : WildcatRequest
    {
        #region Private fields

        private readonly string _filePath;
        private HttpResponseMessage _response;

        #endregion

        protected DownloadWildcatItemRequest(RestRequestCallback callback, string filePath)
            : base(callback)
        {
            _filePath = filePath;
        }

        /// <summary>
        /// Derived requests pass their URL through this method so the GET is sent from one place.
        /// </summary>
        protected bool Execute(string url)
        {
            return SendGetRequest(url);
        }

        /* Actual file download may take significant amount of time. That's why it's performed on the background thread. In order to prevent
         * deadlocks we need to postpone response disposal until download is finished. 
         */
        internal override bool PreventAutomaticResponseDispose
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// The request is marked successful before the download runs. Completion is signalled from
        /// OnFileDownloadCompleted, not when this method returns.
        /// </summary>
        internal override void ProcessResponse(HttpResponseMessage response)
        {
            _response = response;

            // Remove existing file
            if (File.Exists(_filePath))
            {
                File.Delete(_filePath);
            }

            var backgroundWorker = new FileDownloadBackgroundWorker(response.Content, _filePath);
            backgroundWorker.RunWorkerCompleted += OnFileDownloadCompleted;
            IsSuccessful = true;
            // The handler is attached before the worker starts, so completion cannot be missed.
            backgroundWorker.RunWorkerAsync();
        }

        /// <summary>
        /// Runs after the background copy finishes. If the copy failed, the request is marked
        /// unsuccessful before the callback is told the request completed.
        /// </summary>
        private void OnFileDownloadCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null)
            {
                IsSuccessful = false;
            }
            _response.Dispose();
            Callback.OnRequestComplete();
            OnResponseProcessingEnded();
        }
    }

    /// <summary>
    /// Downloads the content of a version by passing its version id to GetContentUrl.
    /// </summary>
    public class WildcatDownloadFileVersionRequest : DownloadWildcatItemRequest
    {
        #region Private fields

        private string _versionId; 

        #endregion

        #region Constructors

        public WildcatDownloadFileVersionRequest(RestRequestCallback callback, string filePath) : base(callback, filePath) { } 
        #endregion

        public override RestRequestType RequestType { get { return RestRequestType.DownloadFileVersion; } }

        
        #region Public methods

        public bool Execute(string versionId)
        {
            _versionId = versionId;
            var relativeUrl = RecordRequestsUrls.GetContentUrl(_versionId);

            return base.Execute(relativeUrl);
        } 
        #endregion

        internal override bool ResendInternal()
        {
            return Execute(_versionId);
        }
    }
}
