using System;
using Elnerex.UI.WPF.ViewModels;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Base of the remote data dialogs' view models: busy state while work runs, and the request
    /// that closes the dialog with a result.
    /// </summary>
    public class RemoteDataBaseWindowViewModel : ObservableAsyncModel, IDialogResultViewModel
    {
        public event EventHandler<RequestCloseDialogEventArgs> RequestCloseDialog;

        /// <summary>
        /// Keeps IsBusy set until the returned guard is disposed.
        /// </summary>
        protected IDisposable MakeAsyncTaskGuard()
        {
            return new RAIIGuard(BeginAsyncTask, EndAsyncTask);
        }

        protected void RequestClose(bool? dialogResult)
        {
            RequestCloseDialog?.Invoke(this, new RequestCloseDialogEventArgs(dialogResult));
        }
    }
}
