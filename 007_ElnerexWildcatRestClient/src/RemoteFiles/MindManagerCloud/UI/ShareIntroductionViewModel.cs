/*
 * Backs the share introduction dialog: it exposes the DontShowAgain and AllowShare flags of a
 * ShareIntroductionResult for binding and, when the share command runs, marks sharing as allowed
 * and asks the view to close with a true result. DataModel must be assigned before either flag is
 * set, since the setters write straight into it while the getters fall back to false when it is
 * null.
 */
using Elnerex.UI.WPF.Commands;
using Elnerex.UI.WPF.ViewModels;
using System;
using System.Windows.Input;
using Elnerex.UI.WPF;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.UI
{
    /// <summary>
    /// The view model for the share introduction dialog.
    /// </summary>
    public class ShareIntroductionViewModel : ObservableModel, IDialogResultViewModel
    {
        private ShareIntroductionResult m_dataModel;

        /// <summary>
        /// Initializes a new instance of the <see cref="ShareIntroductionViewModel"/> class.
        /// </summary>
        public ShareIntroductionViewModel()
        {
            InitializeCommands();
        }

        /// <inheritdoc/>
        public event EventHandler<RequestCloseDialogEventArgs> RequestCloseDialog;

        /// <summary>
        /// Changing DataModel raises a notification for DataModel only, not for the two flags that
        /// read from it.
        /// </summary>
        public ShareIntroductionResult DataModel
        {
            get
            {
                return m_dataModel;
            }
            set
            {
                if (m_dataModel != value)
                {
                    m_dataModel = value;
                    NotifyPropertyChanged(nameof(DataModel));
                }
            }
        }

        public bool DontShowAgain
        {
            get
            {
                return DataModel?.DontShowAgain ?? false;
            }
            set
            {
                // The result object is updated in place, so whoever passed in the same
                // ShareIntroductionResult sees the choice after the dialog closes.
                if (DataModel.DontShowAgain != value)
                {
                    DataModel.DontShowAgain = value;
                    NotifyPropertyChanged(nameof(DontShowAgain));
                }
            }
        }

        public bool AllowShare
        {
            get
            {
                return DataModel?.AllowShare ?? false;
            }
            set
            {
                if (DataModel.AllowShare != value)
                {
                    DataModel.AllowShare = value;
                    NotifyPropertyChanged(nameof(AllowShare));
                }
            }
        }

        #region Commands

        public ICommand ShareCommand { get; private set; }
        private void DoShareCommand(object obj)
        {
            // Going through the property notifies bound views before the close request is raised.
            AllowShare = true;
            // A true argument lets the listener treat the dialog as accepted; nothing is raised if
            // no one has subscribed.
            RequestCloseDialog?.Invoke(this, new RequestCloseDialogEventArgs(true));
        }

        #endregion

        #region Helper Methods

        private void InitializeCommands()
        {
            ShareCommand = new RelayCommand(DoShareCommand);
        }

        #endregion
    }
}
