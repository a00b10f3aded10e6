/*
 * Drives the query rename dialog: Query supplies the query and the initial QueryName.
 * RenameQueryCommand takes the new name as its parameter and rejects blank names and names already
 * used by another query in Queries. It then writes the trimmed name into the query and closes the
 * dialog with a true result. QueryName ignores assignments and changes only through Query or a
 * successful rename.
 */
using Elnerex.UI.WPF;
using Elnerex.UI.WPF.Commands;
using Elnerex.Wildcat.RestClient.Properties;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public class JiraQueryRenameViewModel : JiraBaseWindowViewModel
    {
        #region Private Members

        private IEnumerable<JiraQuery> m_queries;

        private JiraQuery m_query;

        private string m_queryName = string.Empty;

        #endregion

        #region Ctor

        public JiraQueryRenameViewModel()
        {
            InitializeCommands();
        }

        #endregion

        #region Public properties

        public IEnumerable<JiraQuery> Queries
        {
            get { return m_queries; }
            set
            {
                m_queries = value;
                NotifyPropertyChanged(nameof(Queries));
            }
        }

        public JiraQuery Query
        {
            get { return m_query; }
            set
            {
                m_query = value;
                // Query must not be null; its Name becomes the initial QueryName.
                m_queryName = m_query.Name;
                NotifyPropertyChanged(nameof(Query), nameof(QueryName));
            }
        }

        public string QueryName
        {
            get
            {
                return m_queryName;
            }
            set
            {
            }
        }

        #endregion

        #region Ineternal Public properties

        /// <summary>
        /// Shows the duplicate-name message box.
        /// </summary>
        internal IDialogService DialogService { get; set; }

        #endregion

        #region Commands

        public ICommand RenameQueryCommand { get; private set; }

        #endregion

        #region Command handlers

        private async void DoRenameQueryCommandAsync(object obj)
        {
            // Repeats the can-execute test, so a blank name is ignored even when the handler runs
            // directly.
            if (!CanRenameQueryCommand(obj))
            {
                return;
            }

            // Past the check, the parameter is known to be a non-blank string.
            var name = ((string)obj).Trim();

            // Check if exists the queries with the same name by no including the current query
            if (m_queries?.Where(q => q != m_query).Any(q => q.Name.Equals(name, StringComparison.OrdinalIgnoreCase)) == true)
            {
                // The same name as someone else's
                await DialogService?.ShowMessageBoxAsync(Resources.ErrorQueryDuplicateName, Resources.JiraTitle, MessageBoxButton.OK);
                // Names compare case-insensitively against every other query, so the current query
                // may keep its own name; on a match the dialog stays open and nothing changes.
                return;
            }

            // Both the view model's copy and the query itself take the new name.
            m_queryName = name;
            m_query.Name = name;
            NotifyPropertyChanged(nameof(QueryName));

            RequestClose(true);
        }

        private bool CanRenameQueryCommand(object obj)
        {
            // Null, non-string and whitespace-only parameters all count as blank.
            return !string.IsNullOrEmpty(((obj as string) ?? string.Empty).Trim());
        }

        #endregion

        #region Private methods

        private void InitializeCommands()
        {
            RenameQueryCommand = new RelayCommand(DoRenameQueryCommandAsync, CanRenameQueryCommand);
        }

        #endregion
    }
}
