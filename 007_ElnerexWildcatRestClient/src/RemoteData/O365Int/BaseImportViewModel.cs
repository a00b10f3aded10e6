/*
 * Drives an import dialog over a Microsoft 365 client's queries. Initialize wraps a JSON clone of
 * each client query in a query view model, so edits touch only these copies until DoDoneCommand
 * hands all models back to Client.Queries; deleting a query is the one step that changes the
 * client's list before then. Whenever CurrentQuery changes, a clone of its model is kept as the
 * saved copy, which ConfirmLeaveCurrentQuery and SaveCurrentQueryWorkCopy compare against to find
 * edits; a saved edit gets a new id. Derived classes supply the view models, field names and date
 * criteria, and the date rules here keep the start range from passing the due range when both are
 * custom and every filter must match.
 */
using Elnerex.UI.WPF.Commands;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows.Input;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// The import dialog's view model: the connection, its list of queries (edited as copies, kept
    /// by Done), the current query with its field mappings, and the date filter rules.
    /// </summary>
    public abstract class BaseImportViewModel<TClient, TQuery> :
        BaseWindowViewModel,
        IBaseQueryViewModelHost<TClient, TQuery>
        where TClient : class, IBaseDataClient<TQuery>
        where TQuery : BaseItem, IBaseQuery
    {
        private TClient m_client;
        private IBaseImportDialogService<TQuery> m_dialogService;
        private string m_connectionName = string.Empty;
        private string m_fieldMappingsQuickFilterText = string.Empty;
        private ObservableCollection<BaseQueryViewModel<TClient, TQuery>> m_queries = new ObservableCollection<BaseQueryViewModel<TClient, TQuery>>();
        private BaseQueryViewModel<TClient, TQuery> m_currentQuery;
        /// <summary>
        /// Clone of the current model, taken when it became current or was last saved; null when no
        /// query is current.
        /// </summary>
        private TQuery m_currentQuerySavedCopy;

        /// <summary>
        /// isNew marks a query the client doesn't hold; new queries are left without asking and are
        /// not compared to the saved copy.
        /// </summary>
        internal abstract BaseQueryViewModel<TClient, TQuery> BuildQueryViewModel(TQuery query, bool isNew);

        internal abstract BaseFieldMappingViewModel<TClient, TQuery> BuildFieldMappingViewModel(IBaseFieldMappingViewModelHost<TClient, TQuery> host, string fieldId);

        internal abstract BaseTopicFieldViewModel<TClient, TQuery> BuidTopicFieldViewModel(IBaseTopicFieldViewModelHost<TClient, TQuery> host, Elnerex.RemoteData.TopicField topicField);

        internal abstract string GetFieldName(string fieldId);

        internal abstract string GetTopicFieldName(Elnerex.RemoteData.TopicField topicField);

        private protected abstract EmjMatchCriteria? GetMatchCriteria();

        private protected abstract BaseDateTimeRangeCriteria GetStartDateTimeCriteria();

        private protected abstract BaseDateTimeRangeCriteria GetDueDateTimeCriteria();

        private protected abstract bool AreBothDateFiltersEnabled();

        /// <summary>
        /// Opens on the client's first query (none when it has none).
        /// </summary>
        public virtual void Initialize(TClient client, IBaseImportDialogService<TQuery> dialogService)
        {
            Initialize(client, null, dialogService);
        }

        /// <summary>
        /// Opens on the given query; a query the client does not hold yet is added as a new one.
        /// </summary>
        public virtual void Initialize(TClient client, TQuery query, IBaseImportDialogService<TQuery> dialogService)
        {
            DialogService = dialogService;
            Client = client;
            InitializeCommands();

            // A null client query list gives an empty dialog; each query is cloned, so the
            // client's own objects stay untouched until Done.
            Queries = new ObservableCollection<BaseQueryViewModel<TClient, TQuery>>(
                (client.Queries ?? Enumerable.Empty<TQuery>()).Select(q => BuildQueryViewModel(q.CloneAsJsonObject(), false)));
            if (query == null)
            {
                CurrentQuery = Queries.FirstOrDefault();
            }
            else
            {
                // Matched by id, so a passed query that the client holds is opened through its
                // clone, not through the passed object.
                var current = Queries.FirstOrDefault(q => q.Model.Id == query.Id);
                if (current == null)
                {
                    // Not cloned: the passed object itself becomes the new query's model.
                    current = BuildQueryViewModel(query, true);
                    Queries.Add(current);
                }
                CurrentQuery = current;
            }
        }

        public TClient Client
        {
            get => m_client;
            private protected set
            {
                if (m_client != value)
                {
                    m_client = value;
                    NotifyPropertyChanged();
                    // The name is copied once per client change; later renames update it through
                    // DoRenameConnectionCommand.
                    ConnectionName = m_client?.Name ?? string.Empty;
                }
            }
        }

        public string ConnectionName
        {
            get => m_connectionName;
            private set
            {
                if (m_connectionName != value)
                {
                    m_connectionName = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public IBaseImportDialogService<TQuery> DialogService
        {
            get => m_dialogService;
            private set
            {
                if (m_dialogService != value)
                {
                    // The handlers leave the old service before the new one gets them, so Idle and
                    // Ready from a replaced service no longer reach this view model.
                    UnsubscribeDialogServiceEvents();
                    m_dialogService = value;
                    SubscribeDialogServiceEvents();
                    NotifyPropertyChanged();
                }
            }
        }

        public ObservableCollection<BaseQueryViewModel<TClient, TQuery>> Queries
        {
            get => m_queries;
            private set
            {
                if (m_queries != value)
                {
                    m_queries = value;
                    NotifyPropertyChanged();
                }
            }
        }

        public BaseQueryViewModel<TClient, TQuery> CurrentQuery
        {
            get => m_currentQuery;
            set
            {
                if (m_currentQuery != value)
                {
                    UnsubscribeCurrentQueryEvents();
                    m_currentQuery = value;
                    // Taken on every change of the current query, including a return to a query
                    // left earlier, so whatever the model holds on arrival counts as saved.
                    m_currentQuerySavedCopy = value?.Model.CloneAsJsonObject();
                    SubscribeCurrentQueryEvents();
                    NotifyPropertyChanged();
                }
            }
        }

        public bool HasCurrentQuery => CurrentQuery != null;

        public string FieldMappingsQuickFilterText
        {
            get => m_fieldMappingsQuickFilterText;
            set
            {
                // Null is stored as empty text, and the change is raised even when the text is the
                // same.
                m_fieldMappingsQuickFilterText = value ?? string.Empty;
                NotifyPropertyChanged();
            }
        }

        #region Commands

        public ICommand NewQueryCommand { get; private set; }
        public ICommand SelectQueryCommand { get; private set; }
        public ICommand DeleteQueryCommand { get; private set; }
        public ICommand RenameQueryCommand { get; private set; }
        public ICommand RenameConnectionCommand { get; private set; }
        public ICommand DeleteConnectionCommand { get; private set; }
        public ICommand ResetFieldMappingsCommand { get; private set; }
        public ICommand DoneCommand { get; private set; }
        public ICommand CancelCommand { get; private set; }

        /// <summary>
        /// Done needs an idle dialog and a current query with at least one mapped field.
        /// </summary>
        private protected virtual bool CanDoneCommand(object obj) => !IsBusy && HasCurrentQuery && CurrentQuery.HasMappedFields;

        /// <summary>
        /// Keeps the current query (renewing its id when an existing query was changed) and hands
        /// the dialog's queries to the client.
        /// </summary>
        private protected virtual void DoDoneCommand(object obj)
        {
            // Checked again because the command can be executed without asking CanExecute first.
            if (!CanDoneCommand(obj))
                return;

            // Only the current query is saved here; other queries were kept or reverted when they
            // were left.
            SaveCurrentQueryWorkCopy();
            // All models, new ones included, replace the client's list, which drops any client
            // query no longer in the dialog.
            Client.Queries = Queries.Select(q => q.Model).ToList();
            RequestClose(true);
        }

        private protected virtual void DoCancelCommand(object obj) => RequestClose(false);

        private protected virtual void DoNewQueryCommand(object obj)
        {
            // ConfirmLeaveCurrentQuery answers true on every path, so this runs its keep-or-revert
            // step and then always goes on.
            if (!ConfirmLeaveCurrentQuery())
                return;

            // The new query is marked new, so leaving it later asks nothing.
            var query = BuildQueryViewModel(DialogService.CreateNewQuery(), true);
            Queries.Add(query);
            CurrentQuery = query;
        }

        /// <summary>
        /// Moves to another query; unsaved changes of the current one are kept or dropped as the
        /// user confirms.
        /// </summary>
        private protected virtual void DoSelectQueryCommand(object obj)
        {
            // Ignores anything that isn't a query view model, and ignores re-selecting the current
            // one.
            if (obj is BaseQueryViewModel<TClient, TQuery> query && query != CurrentQuery && ConfirmLeaveCurrentQuery())
            {
                CurrentQuery = query;
            }
        }

        private protected virtual void DoDeleteQueryCommand(object obj)
        {
            if (!HasCurrentQuery || !DialogService.ConfirmationQueryDelete(CurrentQuery.Model))
                return;

            var index = Queries.IndexOf(CurrentQuery);
            Queries.Remove(CurrentQuery);
            // The client loses the query at once, matched by the saved copy's id, so the deletion
            // holds even if the dialog is cancelled; a new query the client never held matches
            // nothing.
            Client.Queries = Client.Queries.Where(q => q.Id != m_currentQuerySavedCopy?.Id).ToList();
            // Cleared first, so the setter below compares the next query against null rather than
            // against the removed one.
            m_currentQuery = null;
            // Selects the query that slid into the removed slot, or the new last one. Example:
            // deleting index 2 of 3 gives Math.Min(2, 1) = 1; deleting the only query gives
            // Math.Min(0, -1) = -1, which ElementAtOrDefault answers with null.
            CurrentQuery = Queries.ElementAtOrDefault(Math.Min(index, Queries.Count - 1));
        }

        private protected virtual void DoRenameQueryCommand(object obj)
        {
            if (HasCurrentQuery && DialogService.RenameQuery(CurrentQuery.Model))
            {
                // Raised on the query view model so that bindings to its model pick up the new
                // name.
                CurrentQuery.NotifyPropertyChanged(nameof(CurrentQuery.Model));
            }
        }

        private protected virtual void DoRenameConnectionCommand(object obj)
        {
            if (DialogService.RenameConnection())
            {
                // Re-read here because the rename goes through the dialog service, not through the
                // Client setter.
                ConnectionName = Client.Name;
            }
        }

        /// <summary>
        /// Removing the connection signs out and closes the dialog.
        /// </summary>
        private protected virtual void DoDeleteConnectionCommand(object obj)
        {
            if (DialogService.ConfirmationConnectionDelete())
            {
                // Logout clears the client's tokens and user; closing with false hands no queries
                // to the client.
                Client.Logout();
                RequestClose(false);
            }
        }

        private protected virtual bool CanResetFieldMappingsCommand(object obj) => HasCurrentQuery && CurrentQuery.HasFieldMappings;

        private protected virtual void DoResetFieldMappingsCommand(object obj)
        {
            if (CanResetFieldMappingsCommand(obj))
            {
                CurrentQuery.ResetFieldMappings();
            }
        }

        private protected virtual void InitializeCommands()
        {
            // Every command except Cancel is off while busy; Cancel is always on.
            NewQueryCommand = new RelayCommand(DoNewQueryCommand, _ => !IsBusy);
            SelectQueryCommand = new RelayCommand(DoSelectQueryCommand, _ => !IsBusy);
            DeleteQueryCommand = new RelayCommand(DoDeleteQueryCommand, _ => !IsBusy && HasCurrentQuery);
            RenameQueryCommand = new RelayCommand(DoRenameQueryCommand, _ => !IsBusy && HasCurrentQuery);
            RenameConnectionCommand = new RelayCommand(DoRenameConnectionCommand, _ => !IsBusy);
            DeleteConnectionCommand = new RelayCommand(DoDeleteConnectionCommand, _ => !IsBusy);
            ResetFieldMappingsCommand = new RelayCommand(DoResetFieldMappingsCommand, CanResetFieldMappingsCommand);
            DoneCommand = new RelayCommand(DoDoneCommand, CanDoneCommand);
            CancelCommand = new RelayCommand(DoCancelCommand);
        }

        #endregion Commands

        /// <summary>
        /// Empty hooks for derived classes, wired to the dialog service's Idle and Ready events by
        /// the DialogService setter.
        /// </summary>
        private protected virtual void OnIdle(object sender, EventArgs e)
        {
        }

        private protected virtual void OnReady(object sender, EventArgs e)
        {
        }

        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.NotifyPropertyChanged(propertyName);

            // The nested call for HasCurrentQuery matches no case, so the recursion stops after
            // one level.
            switch (propertyName)
            {
                case nameof(CurrentQuery):
                    NotifyPropertyChanged(nameof(HasCurrentQuery));
                    break;
            }
        }

        #region Date filter rules

        /// <summary>
        /// With both date filters on custom ranges, a start date can't come after the due date:
        /// moving one range's bound past the other's moves that one along.
        /// </summary>
        private protected void AutoAdjustDueDateWhenStartDateFromChanges()
        {
            // Example: a start-from of day 10 and a due-from of day 5 move due-from to day 10.
            if (TryGetCustomRanges(out var start, out var due) && start.From.HasValue && due.From.HasValue && due.From < start.From)
                due.From = start.From;
            // This check runs whenever the due range was fetched, that is, with both filters on
            // and All matching, even if the ranges are not custom. It keeps due-to no earlier than
            // due-from; for example, from day 10 and to day 8 make to day 10.
            if (due != null && due.From.HasValue && due.To.HasValue && due.To < due.From)
                due.To = due.From;
        }

        private protected void AutoAdjustDueDateWhenStartDateToChanges()
        {
            // Example: a start-to of day 20 and a due-to of day 15 make due-to day 20.
            if (TryGetCustomRanges(out var start, out var due) && start.To.HasValue && due.To.HasValue && due.To < start.To)
                due.To = start.To;
        }

        private protected void AutoAdjustStartDateWhenDueDateFromChanges()
        {
            // Here the due range wins: start-from is lowered to due-from.
            if (TryGetCustomRanges(out var start, out var due) && start.From.HasValue && due.From.HasValue && start.From > due.From)
                start.From = due.From;
        }

        private protected void AutoAdjustStartDateWhenDueDateToChanges()
        {
            // Start-to is lowered to due-to. The check below then keeps start-from no later than
            // start-to, and, like the due check, it runs whenever start was fetched.
            if (TryGetCustomRanges(out var start, out var due) && start.To.HasValue && due.To.HasValue && start.To > due.To)
                start.To = due.To;
            if (start != null && start.From.HasValue && start.To.HasValue && start.From > start.To)
                start.From = start.To;
        }

        /// <summary>
        /// When every filter must match, the two date ranges are brought in line.
        /// </summary>
        private protected virtual void OnMatchCriteriaChanged()
        {
            // Only the start-driven rules run, so switching to All moves the due range to fit the
            // start range, never the other way round.
            if (GetMatchCriteria() == EmjMatchCriteria.All)
            {
                AutoAdjustDueDateWhenStartDateFromChanges();
                AutoAdjustDueDateWhenStartDateToChanges();
            }
        }

        private bool TryGetCustomRanges(out BaseDateTimeRangeCriteria start, out BaseDateTimeRangeCriteria due)
        {
            start = null;
            due = null;
            // Both out values stay null unless both date filters are on and all filters must
            // match.
            if (!AreBothDateFiltersEnabled() || GetMatchCriteria() != EmjMatchCriteria.All)
                return false;
            start = GetStartDateTimeCriteria();
            due = GetDueDateTimeCriteria();
            // True only when both ranges exist and both are set to custom dates.
            return start?.Criteria == EmjDateTimeCriteria.Custom && due?.Criteria == EmjDateTimeCriteria.Custom;
        }

        #endregion

        #region IBaseQueryViewModelHost<TClient, TQuery>

        string IBaseQueryViewModelHost<TClient, TQuery>.GetFieldName(string fieldId) => GetFieldName(fieldId);

        string IBaseQueryViewModelHost<TClient, TQuery>.GetTopicFieldName(Elnerex.RemoteData.TopicField topicField) => GetTopicFieldName(topicField);

        /// <summary>
        /// Builds a plain mapping from the field to the topic field; derived classes take no part
        /// in it.
        /// </summary>
        BaseFieldMapping IBaseQueryViewModelHost<TClient, TQuery>.BuidFieldMapping(string fieldId, Elnerex.RemoteData.TopicField topicField) =>
            new BaseFieldMapping { FieldId = fieldId, TopicField = topicField };

        BaseFieldMappingViewModel<TClient, TQuery> IBaseQueryViewModelHost<TClient, TQuery>.BuildFieldMappingViewModel(
            IBaseFieldMappingViewModelHost<TClient, TQuery> host, string fieldId) => BuildFieldMappingViewModel(host, fieldId);

        BaseTopicFieldViewModel<TClient, TQuery> IBaseQueryViewModelHost<TClient, TQuery>.BuidTopicFieldViewModel(
            IBaseTopicFieldViewModelHost<TClient, TQuery> host, Elnerex.RemoteData.TopicField topicField) => BuidTopicFieldViewModel(host, topicField);

        #endregion

        private protected virtual void SubscribeCurrentQueryEvents()
        {
        }

        private protected virtual void UnsubscribeCurrentQueryEvents()
        {
        }

        private void SubscribeDialogServiceEvents()
        {
            if (m_dialogService == null)
                return;
            m_dialogService.Idle += OnIdle;
            m_dialogService.Ready += OnReady;
        }

        private void UnsubscribeDialogServiceEvents()
        {
            if (m_dialogService == null)
                return;
            m_dialogService.Idle -= OnIdle;
            m_dialogService.Ready -= OnReady;
        }

        /// <summary>
        /// Asks before a changed query is left: keep the changes, or go back to the saved copy.
        /// </summary>
        private bool ConfirmLeaveCurrentQuery()
        {
            var query = CurrentQuery;
            // There is nothing to ask for a missing or new query, when there is no saved copy, or
            // when the model still equals the saved copy as JSON.
            if (query == null || query.IsNew || m_currentQuerySavedCopy == null || m_currentQuerySavedCopy.EqualsAsJsonObject(query.Model))
                return true;

            if (DialogService.ConfirmationSaveQueryChanges(query.Model))
            {
                // Keeping the edits saves them, which renews the id of this existing query.
                SaveCurrentQueryWorkCopy();
            }
            else
            {
                // Dropping the edits replaces the view model in place with a fresh one over the
                // saved copy, so the list shows the query as it was.
                var index = Queries.IndexOf(query);
                Queries[index] = BuildQueryViewModel(m_currentQuerySavedCopy, false);
            }
            // Leaving is never refused; the user only chooses between keeping and dropping the
            // edits.
            return true;
        }

        private void SaveCurrentQueryWorkCopy()
        {
            var query = CurrentQuery;
            if (query == null)
                return;

            // A changed query gets a new id, so the host sees it as a new query.
            if (!query.IsNew && m_currentQuerySavedCopy != null && !m_currentQuerySavedCopy.EqualsAsJsonObject(query.Model))
            {
                // Only an existing query whose model differs from the saved copy gets the new id;
                // new or unchanged queries keep theirs.
                query.Model.RenewId();
            }
            // From now on the query counts as held, so leaving it after more edits asks first.
            query.IsNew = false;
            // The fresh snapshot makes the saved model the base for the next comparison.
            m_currentQuerySavedCopy = query.Model.CloneAsJsonObject();
        }
    }
}
