namespace MMSharePointConnector.UI_Components.View_Models
{
    using System;
    using System.Threading.Tasks;
    using System.Windows.Input;
    using Commands;
    using Elnerex.UI.WPF;
    using Elnerex.UI.WPF.Commands;
    using Elnerex.UI.WPF.ViewModels;
    using Properties;

    /// <summary>
    /// Progress of sending topics to SharePoint: runs the send queue, counts its finished items,
    /// and closes or stops on request.
    /// </summary>
    public class SendTopicsProgressViewModel : ObservableModel, IProgressViewModel, IDisposable
    {
        private SPCommandQueue m_queue;
        private TaskCompletionSource<bool> m_finished;
        private int m_finishedCount;

        public SendTopicsProgressViewModel(SPCommandQueue queue)
        {
            m_queue = queue;
            m_queue.ChildCommandFinished += OnChildCommandFinished;
            CloseCommand = new RelayCommand(_ => RequestCloseDialog?.Invoke(this, new RequestCloseDialogEventArgs(IsCompleted)));
            StopCommand = new RelayCommand(_ => m_queue?.Cancel(), _ => IsInProgress);
        }

        public event EventHandler<RequestCloseDialogEventArgs> RequestCloseDialog;

        public bool IsStarted { get; private set; }

        public bool IsCompleted { get; private set; }

        public bool IsInProgress => IsStarted && !IsCompleted;

        public string Description => Resources.Operation_SendingTopicsToSP;

        public string CurrentStepDescription =>
            MaxValue == 1 ? Resources.Dialog_SendProgress_ProgressTextSingular : string.Format(Resources.Dialog_SendProgress_ProgressText, MaxValue);

        public string SuccessResultSummary =>
            m_finishedCount == 1 ? Resources.Msg1TaskSentToSp : string.Format(Resources.MsgXTasksSentToSp, m_finishedCount);

        public string ErrorsSummary => m_queue?.Errors?.Count > 0 ? ErrorHandling.GetErrorSummary(m_queue.Errors) : string.Empty;

        public double MinValue => 0;

        public double MaxValue => m_queue?.CommandCount ?? 0;

        public double CurrentValue => m_finishedCount;

        public ICommand CloseCommand { get; }

        public ICommand StopCommand { get; }

        public IDialogService DialogService { get; set; }

        /// <summary>Runs the queue; true when every topic was sent.</summary>
        public async Task<bool> StartAsync()
        {
            m_finished = new TaskCompletionSource<bool>();
            m_queue.ExecutionFinished += OnQueueFinished;
            IsStarted = true;
            NotifyPropertyChanged(nameof(IsStarted), nameof(IsInProgress), nameof(CurrentStepDescription), nameof(MaxValue));
            if (!m_queue.Execute())
                OnQueueFinished(m_queue);
            bool success = await m_finished.Task;
            IsCompleted = true;
            NotifyPropertyChanged(nameof(IsCompleted), nameof(IsInProgress), nameof(SuccessResultSummary), nameof(ErrorsSummary));
            return success;
        }

        private void OnChildCommandFinished(object sender, SPCommand commandCompleted)
        {
            m_finishedCount++;
            NotifyPropertyChanged(nameof(CurrentValue));
        }

        private void OnQueueFinished(object sender)
        {
            m_queue.ExecutionFinished -= OnQueueFinished;
            m_finished?.TrySetResult(m_queue.Success);
        }

        public void Dispose()
        {
            if (m_queue != null)
            {
                m_queue.ChildCommandFinished -= OnChildCommandFinished;
                m_queue.ExecutionFinished -= OnQueueFinished;
                m_queue = null;
            }
        }
    }
}
