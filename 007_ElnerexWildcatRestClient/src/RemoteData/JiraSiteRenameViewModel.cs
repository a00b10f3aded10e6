/*
 * Drives the site rename dialog: JiraClient supplies the client and the initial SiteName.
 * RenameSiteCommand trims its string parameter, writes it to the client's Name and closes the
 * dialog with a true result. Unlike query renaming there is no duplicate-name check, and SiteName
 * ignores assignments.
 */
using Elnerex.UI.WPF.Commands;
using System.Windows.Input;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public class JiraSiteRenameViewModel : JiraBaseWindowViewModel
    {
        #region Private Members

        private JiraDataClient m_jiraClient;

        private string m_siteName = string.Empty;

        #endregion

        #region Ctor

        public JiraSiteRenameViewModel()
        {
            InitializeCommands();
        }

        #endregion

        #region Public properties

        public JiraDataClient JiraClient
        {
            get { return m_jiraClient; }
            set
            {
                m_jiraClient = value;
                // JiraClient must not be null; its Name becomes the initial SiteName.
                m_siteName = m_jiraClient.Name;
                NotifyPropertyChanged(nameof(JiraClient), nameof(SiteName));
            }
        }

        public string SiteName
        {
            get
            {
                return m_siteName;
            }
            set
            {
            }
        }

        #endregion

        #region Commands

        public ICommand RenameSiteCommand { get; private set; }

        #endregion

        #region Command handlers

        private void DoRenameSiteCommand(object obj)
        {
            // Repeats the can-execute test, so a blank name is ignored even when the handler runs
            // directly.
            if (!CanRenameSiteCommand(obj))
            {
                return;
            }

            var name = ((string)obj).Trim();

            m_siteName = name;
            // Both the view model's copy and the client itself take the new name.
            m_jiraClient.Name = name;
            NotifyPropertyChanged(nameof(SiteName));

            RequestClose(true);
        }

        private bool CanRenameSiteCommand(object obj)
        {
            // Null, non-string and whitespace-only parameters all count as blank.
            return !string.IsNullOrEmpty(((obj as string) ?? string.Empty).Trim());
        }

        #endregion

        #region Private methods

        private void InitializeCommands()
        {
            RenameSiteCommand = new RelayCommand(DoRenameSiteCommand, CanRenameSiteCommand);
        }

        #endregion
    }
}
