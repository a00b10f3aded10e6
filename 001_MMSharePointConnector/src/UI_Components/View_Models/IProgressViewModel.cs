/*
 * Describes a progress dialog's view model: status flags, step and summary texts, a value range
 * for a progress bar, close and stop commands, and StartAsync to begin the work.
 */
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows.Input;
using Elnerex.UI.WPF;
using Elnerex.UI.WPF.ViewModels;
using MMSharePointConnector.Commands;

namespace MMSharePointConnector.UI_Components.View_Models
{
    public interface IProgressViewModel : IDialogResultViewModel
    {
        bool IsStarted { get; }

        bool IsCompleted { get; }

        bool IsInProgress { get; }

        string Description { get; }

        string CurrentStepDescription { get; }

        string SuccessResultSummary { get; }

        string ErrorsSummary { get; }

        double MinValue { get; }

        double MaxValue { get; }

        double CurrentValue { get; }

        /// <summary>
        /// ICommand here is System.Windows.Input.ICommand, not the interop command interface.
        /// </summary>
        ICommand CloseCommand { get; }

        ICommand StopCommand { get; }

        IDialogService DialogService { get; set; }

        Task<bool> StartAsync();
    }
}
