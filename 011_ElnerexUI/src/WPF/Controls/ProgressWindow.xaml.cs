/*
 * Shows a modal progress window that runs an asynchronous job, closes itself when the job ends,
 * and rethrows any job failure to the caller of ShowDialog. The constructor starts an optional
 * timer, and Opacity is set to 1 only when it ticks, or at once when no interval is given. On
 * Loaded the job is queued on the dispatcher, and its continuation posts back a step that sets
 * DialogResult unless the window has already closed. Job must be set before the window loads.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;

namespace Elnerex.UI.WPF.Controls
{
    /// <summary>
    /// Interaction logic for ProgressWindow.xaml
    /// </summary>
    public partial class ProgressWindow : BaseWindow
    {
        #region Default values
        public const string ProgressMessagePropertyDefault = "Progress message";
        #endregion

        #region Property definitions
        public static readonly DependencyProperty ProgressMessageProperty =
            DependencyProperty.Register(nameof(ProgressMessage), typeof(string), typeof(ProgressWindow), new UIPropertyMetadata(ProgressMessagePropertyDefault));
        #endregion

        #region Constructor
        /// <summary>
        /// A default showInterval of zero skips the timer, so Opacity becomes 1 during
        /// construction.
        /// </summary>
        public ProgressWindow(IntPtr parentHwnd = default, TimeSpan showInterval = default)
            : base(parentHwnd)
        {
            InitializeComponent(); 
            this.ShowInterval = showInterval;
            StartShowInterval();
            Loaded += OnLoaded;
            Closed += OnClosed;
        }
        #endregion

        #region Properties
        public string ProgressMessage
        {
            get { return (string)this.GetValue(ProgressMessageProperty); }
            set { this.SetValue(ProgressMessageProperty, value); }
        }

        public Func<Task> Job {  get; set; }
        
        public Task JobTask { get; private set; } = null;
        public bool IsClosed { get; private set; } = false;

        private DispatcherTimer ShowTimer { get; set; }
        private TimeSpan ShowInterval { get; }
        #endregion

        #region Private members
        private void OnShowTimer(object sender, EventArgs e)
        {
            this.Opacity = 1;
            StopShowInterval();
        }
        /// <summary>
        /// Event handler for 'Loaded' event.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnLoaded(object sender, EventArgs e)
        {
            // Setting DialogResult on a window shown with ShowDialog closes it; the IsClosed check
            // skips this when the window was already closed, for example by the user, before the
            // job ended.
            Action closeWndAction = () =>
            {
                if (!IsClosed)
                {
                    this.DialogResult = true;
                }
            };

            Action act = () =>
            {
                if (Job != null)
                {
                    // The continuation runs whether the job succeeded, failed or was canceled, and
                    // posts the close step back through the dispatcher because DialogResult must
                    // be set on the window's thread.
                    JobTask = Job();
                    JobTask.ContinueWith(t => { return this.Dispatcher.BeginInvoke(closeWndAction); },
                        TaskContinuationOptions.ExecuteSynchronously);
                }
            };
            // BeginInvoke lets the Loaded handler return before Job is called. If Job is null,
            // nothing here closes the window.
            this.Dispatcher.BeginInvoke(act);
        }

        private void OnClosed(object sender, EventArgs e)
        {
            StopShowInterval();
            IsClosed = true;
        }
        #endregion

        #region Public members
        public new bool? ShowDialog()
        {
            bool? results = base.ShowDialog();
            // A faulted JobTask holds an AggregateException: a single inner exception is rethrown
            // as is, while a nested AggregateException is flattened first. A canceled job leaves
            // Exception null, so the dialog result is returned normally.
            if (JobTask?.Exception != null)
            {
                if (JobTask.Exception.InnerException is AggregateException)
                {
                    throw JobTask.Exception.Flatten();
                }
                throw JobTask.Exception.InnerException;
            }

            return results;
        }
        public void StartShowInterval()
        {
            // Any running timer is stopped first, so repeated calls never leave two timers
            // ticking.
            StopShowInterval();
            if (ShowInterval != default)
            {
                ShowTimer = new DispatcherTimer() { Interval = ShowInterval };
                ShowTimer.Tick += OnShowTimer;
                ShowTimer.Start();
            }
            else
            {
                this.Opacity = 1;
            }
        }
        public void StopShowInterval()
        {
            if (ShowTimer != null)
            {
                ShowTimer.Stop();
                ShowTimer = null;
            }
        }
        #endregion
    }
}
