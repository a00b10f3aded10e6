/*
 * Writes an HTTP response body to a file on a BackgroundWorker thread. The constructor binds the
 * content and path and attaches DoDownload to DoWork, so a caller only has to start the worker
 * with RunWorkerAsync.
 */
using System;
using Microsoft.Http;
using System.IO;

namespace Elnerex.Wildcat.RestClient
{
    class FileDownloadBackgroundWorker : System.ComponentModel.BackgroundWorker
    {
        #region fields

        private string _filePath;
        private HttpContent _content;

        #endregion

        #region constructor

        /// <summary>
        /// Private, so a worker cannot be built without content and a destination path.
        /// </summary>
        private FileDownloadBackgroundWorker()
        {
        }

        public FileDownloadBackgroundWorker(HttpContent content, string filePath)
        {
            _content = content;
            _filePath = filePath;
            // The worker offers no progress or cancellation; the write runs as one uninterrupted
            // WriteTo call.
            this.WorkerReportsProgress = false;
            this.WorkerSupportsCancellation = false;
            this.DoWork += new System.ComponentModel.DoWorkEventHandler(this.DoDownload);
        }

        #endregion

        #region private methods

        /// <summary>
        /// Write errors are rethrown and reported through the completed event, though a failed
        /// download can leave a partial or empty file. FileMode.Create overwrites an existing file.
        /// </summary>
        private void DoDownload(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            FileStream fileStream = null;
            try
            {
                fileStream = new FileStream(_filePath, System.IO.FileMode.Create);
                _content.WriteTo(fileStream);
            }
            finally
            {
                // The stream stays null when the FileStream constructor itself threw, so only an
                // opened stream is closed. Closing in finally releases the file even when WriteTo
                // fails.
                if (fileStream != null)
                {
                    fileStream.Close();
                }
            }
        }
        #endregion
    }
}
