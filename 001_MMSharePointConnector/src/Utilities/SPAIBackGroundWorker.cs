using System;
using System.Windows.Forms;
using System.Threading;
using System.ComponentModel;

namespace MMSharePointConnector.Utilities
{
    public class SPAIBackGroundWorker
        : IDisposable
    {
        public delegate void workerFinishedHandler(object sender, bool successful);

        // Backround Worker
        private BackgroundWorker m_bw = null;
        /// <summary>
        /// The worker is created lazily, and is created again after Dispose clears m_bw.
        /// </summary>
        private BackgroundWorker SpaiBackgroundWorker
        {
            get
            {
                if (m_bw == null)
                {
                    InitializeBackroundWorker();
                }

                return m_bw;
            }
        }

        // Backround Worker initializer
        private void InitializeBackroundWorker()
        {
            m_bw = new BackgroundWorker();
            m_bw.WorkerSupportsCancellation = true;
            m_bw.DoWork += __bgWorker_DoWork;
            m_bw.RunWorkerCompleted += __bgWorker_RunWorkerCompleted;
        }

        // Indicates whether background work can be cancelled
        protected bool IsBackgroundWorkCanBeCancelled { get; set; }

        // Indicates whether work was successful
        protected bool _successful = true;
        // keep track of the error from the operation
        protected string _errorDetails = "";

        // description of the operation used for logging purposes
        protected string _logOperationDescription = "";
        // error message format shown to the user
        protected string _errorMessage = "";

        // Indicates whether task runs in background or synchronously
        protected bool _runInBackground = true;

        // Indicates whether to show error message
        protected bool _showErrorMessage = true;

        // Work done event
        public event workerFinishedHandler Finished;

        #region Constructor

        // Allows the component to wait for the thread running the background processing to finish processing any outstanding tasks.
        private AutoResetEvent m_completedEvent = new AutoResetEvent(false);

        /// <summary>
        ///     Constructor
        /// </summary>
        public SPAIBackGroundWorker()
        {
            _errorMessage = MMSharePointConnector.Properties.Resources.ErrMsg_Initialization;            
        }

        #endregion

        #region other public members

        /// <summary>
        ///     Gets or sets a value indicating whether a task runs in background or synchronously
        /// </summary>
        public bool DoWorkInBackground
        {
            get
            {
                return _runInBackground;
            }

            set
            {
                _runInBackground = value;
            }
        }

        /// <summary>
        ///     Starts up the work in either a synchronous or asynchronous way
        /// </summary>
        public bool StartWork()
        {
            if (_runInBackground)
            {
                // BackgroundWorker can be busy only with IsBackgroundWorkCanBeCancelled operations
                if (!SpaiBackgroundWorker.IsBusy || IsBackgroundWorkCanBeCancelled)
                {
                    // cancel any possibly running work and start a new one
                    CancelWork();

                    // Try executing the task asynchronously
                    SpaiBackgroundWorker.RunWorkerAsync(this);

                    return true;
                }
                return false;
            }
            // The synchronous path runs on the calling thread and raises Finished before
            // returning, without calling finished().
            doWorkNonBackGround();
            return true;
        }

        /// <summary>
        ///     Dispose
        /// </summary>
        public void Dispose()
        {
            try
            {
                // cancel any possibly running work
                CancelWork();

                // Cleanup BackgroundWorker
                SpaiBackgroundWorker.Dispose();
            }
            finally
            {
                m_bw = null;
            }
        }

        /// <summary>
        ///     Cancels currently running work in a background
        /// </summary>
        public void CancelWork()
        {
            try
            {
                // check whether background worker is busy
                if (SpaiBackgroundWorker.IsBusy)
                {
                    // Request work cancellation
                    SpaiBackgroundWorker.CancelAsync();

                    // Wait util background worker has finished its work (if any) and replace the background worker
                    m_completedEvent?.WaitOne();

                    // newly created BackgroundWorker doesn't maintain events to the methods we want to execute for the background operation.
                    // So, disconnect previously connected !!!to the old worker!!! methods and re-connect them to the new BackgroundWorker instance.

                    m_bw.DoWork -= __bgWorker_DoWork;

                    // prepare new BackgroundWorker for future operations
                    InitializeBackroundWorker();
                }
                else // reset completion event in case if it was set
                {
                    // Clears a signal left over from earlier work so the next cancel really waits.
                    m_completedEvent?.Reset();
                }
            }
            catch (Exception) {
                // Not a big deal -- nothing special to do
            }
        }

        #endregion

        #region Background work

        /// <summary>
        ///     Executes background operation
        /// </summary>
        private void __bgWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                // get reference to the background worker object. It's always there when creating a new thread
                BackgroundWorker bw = sender as BackgroundWorker;

                // perform the work
                doWork(bw, e);

                // indicate that background worker has finished its work
                // Note: product's background worker is single threaded, so setting its completion event initially will not create any side-effects.
                // However if it changes to multi-thread background worker in the future, then setting up the completion event may cause blocking
                // on the main thread until all pending background workers are finished.
                m_completedEvent.Set();
            }
            catch (Exception ex)
            {
                m_completedEvent.Set();
                handleError(ex);
            }
        }

        /// <summary>
        ///     Is called when background processing is finished
        /// </summary>
        private void __bgWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                // Reset state and unwire back events - worker might be canceled in a foreground instead by calling CancelWork().
                BackgroundWorker bw = sender as BackgroundWorker;
                // A completion from a worker that has already been replaced unhooks itself, but
                // finished() and Finished still run for it.
                if (bw != null && m_bw != bw)
                {
                    bw.RunWorkerCompleted -= __bgWorker_RunWorkerCompleted;
                }

                // call finisher in the main thread
                finished();

                fireFinished();
            }
            catch (Exception ex)
            {
                handleError(ex);
            }
        }

        #endregion

        #region public properties

        /// <summary>
        ///     Indicates whether the operation was successful
        /// </summary>
        public bool Success
        {
            get
            {
                return _successful;
            }
        }

        /// <summary>
        ///     Returns an error in case the operation was not successful
        /// </summary>
        public string ErrorDetails
        {
            get
            {
                return _errorDetails;
            }
        }

        /// <summary>
        ///     Gets or sets whether to show error message
        /// </summary>
        public bool ShowErrorMessage
        {
            get
            {
                return _showErrorMessage;
            }

            set
            {
                _showErrorMessage = value;
            }
        }

        #endregion

        #region protected methods

        /// <summary>
        ///     Executes task in synchronous way
        /// </summary>
        private void doWorkNonBackGround()
        {
            // simply call operations sequentially            
            try
            {
                doWork();
            }
            catch
            {
                _successful = false;
            }

            fireFinished();
        }

        /// <summary>
        ///     This function is needed to be customized for each specific operation
        ///     Long runnint operation to be handled in background
        /// </summary>
        ///<param name="worker">
        ///     <para>The worker thread that's executing doWork,</para>
        ///     <para>or</para>
        ///     <para>
        ///          <see langref="null"/>
        ///          if run synchronously.
        ///     </para>
        /// </param>
        /// <param name="e">
        ///     <para>DoWorkEventArgs containing event data.</para>
        ///     <para>or</para>
        ///     <para>
        ///          <see langref="null"/>
        ///          if run synchronously.
        ///     </para>
        /// </param>
        protected virtual void doWork(BackgroundWorker worker = null, DoWorkEventArgs e = null)
        {
        }

        /// <summary>
        ///     This function is needed to be customized for each specific operation
        ///     Cleanup after the operation
        /// </summary>
        protected virtual void finished()
        {
        }

        /// <summary>
        ///     This function is needed to be customized for each specific operation
        ///     Handles exception occured during worker thread  execution
        /// </summary>
        /// <param name="ex"></param>
        protected virtual void handleError(Exception ex)
        {
            // _successful is only ever set to false and never reset, so once a run fails the
            // instance keeps reporting failure.
            _successful = false;
            Logging.LogException(ex, _logOperationDescription);
            // The error format gets the app name as {0} and the exception message as {1}.
            if (_showErrorMessage)
                UIMessaging.ShowErrorMsg(
                    Utils.StringFormat(
                        _errorMessage,
                        Utils.GetAppName(),
                        ex.Message));
            _errorDetails = ex.Message;
        }

        #endregion

        #region private methods

        /// <summary>
        /// Fires Work Done ("Finished") event
        /// </summary>
        private void fireFinished()
        {
            if (this.Finished != null)
            {
                this.Finished(this, _successful);
            }
        }

        #endregion
    }
}
