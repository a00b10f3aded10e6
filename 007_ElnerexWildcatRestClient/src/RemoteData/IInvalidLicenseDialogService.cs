/*
 * Dialog service for invalid licenses: starts and stops an interval that runs an update handler,
 * shows progress while a task runs, and reports errors with an optional exception.
 */
using Elnerex.UI.WPF;
using System;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public interface IInvalidLicenseDialogService : IDialogService
    {
        void StartLicenseUpdateInterval(EventHandler updateHandler);
        void StopLicenseUpdateInterval();
        void ShowWaitTaskProgress(Task task);
        Task ShowErrorMessageAsync(string message, Exception e = null);
    }
}
