/*
 * Dialog view model for sending a query through a client. It creates the current query view model,
 * either from a default query marked new or from an existing one, and acts as the outermost host
 * that field mapping and topic field view models call back into for names and new objects. When a
 * query becomes current, a JSON clone of its model is kept. On Done, an existing query that
 * differs from that clone gets a renewed Id. Subclasses supply names and the default query and may
 * override the factory methods, and Done is enabled only once at least one field is mapped.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public abstract class BaseSendToViewModel<TClient, TQuery> :
        BaseWindowViewModel,
        IBaseQueryViewModelHost<TClient, TQuery>
        where TClient : class, IBaseDataSendTo<TQuery>
        where TQuery : BaseItem, IBaseQuery
    {
        private TClient m_client;
        private IBaseSendToDialogService m_dialogService;
        private string m_fieldMappingsQuickFilterText = string.Empty;
        private BaseQueryViewModel<TClient, TQuery> m_currentQuery;
        private TQuery m_currentQuerySavedCopy;

        protected BaseSendToViewModel()
        {
        }

        /// <summary>
        /// Display name for a field id, shown as FieldName by each field mapping view model.
        /// </summary>
        internal abstract string GetFieldName(string fieldId);

        /// <summary>
        /// Display name for a topic field, shown as TopicFieldName by field mapping and topic field
        /// view models.
        /// </summary>
        internal abstract string GetTopicFieldName(Elnerex.RemoteData.TopicField topicField);

        /// <summary>
        /// Query used when the dialog opens without one; it is wrapped with isNew set to true.
        /// </summary>
        internal abstract TQuery BuildDefaultQuery();

        /// <summary>
        /// DialogService and Client are set before the query view model is built, so overrides
        /// called during its initialization can use them. Commands are created last.
        /// </summary>
        public virtual void Initialize(TClient client, IBaseSendToDialogService dialogService)
        {
            DialogService = dialogService;
            Client = client;
            CurrentQuery = BuildQueryViewModel(BuildDefaultQuery(), true);
            InitializeCommands();
        }

        public virtual void Initialize(TClient client, TQuery query, IBaseSendToDialogService dialogService)
        {
            DialogService = dialogService;
            Client = client;
            CurrentQuery = BuildQueryViewModel(query, false);
            InitializeCommands();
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
                    // The clone is taken at assignment, before any editing, and
                    // SaveCurrentQueryWorkCopy compares against it to detect changes. A null query
                    // leaves no snapshot.
                    m_currentQuerySavedCopy = value?.Model.CloneAsJsonObject();
                    SubscribeCurrentQueryEvents();

                    NotifyPropertyChanged();
                }
            }
        }

        public bool HasCurrentQuery
        {
            get => null != CurrentQuery;
        }

        public string FieldMappingsQuickFilterText
        {
            get => m_fieldMappingsQuickFilterText;
            // Raises a notification on every assignment, even for an equal value. Each query view
            // model listens for this name and refreshes its filtered list.
            set
            {
                m_fieldMappingsQuickFilterText = value;
                NotifyPropertyChanged();
            }
        }

        /// <summary>
        /// New queries show the send label and existing ones the OK label. The value is
        /// re-announced whenever CurrentQuery changes.
        /// </summary>
        public string DoneCommandText
        {
            get =>
                HasCurrentQuery && CurrentQuery.IsNew ?
                    Elnerex.Wildcat.RestClient.Properties.Resources.SendToCommand :
                    Elnerex.Wildcat.RestClient.Properties.Resources.OkCommand;
        }

        public IBaseSendToDialogService DialogService
        {
            get => m_dialogService;
            private set
            {
                if (m_dialogService != value)
                {
                    UnsubscribeDialogServiceEvents();
                    m_dialogService = value;
                    SubscribeDialogServiceEvents();
                    NotifyPropertyChanged();
                }
            }
        }
        #region Commands
        public System.Windows.Input.ICommand ResetFieldMappingsCommand
        {
            get;
            private set;
        }

        public System.Windows.Input.ICommand DoneCommand
        {
            get;
            private set;
        }

        public System.Windows.Input.ICommand CancelCommand
        {
            get;
            private set;
        }

        private protected virtual bool CanResetFieldMappingsCommand(object obj)
        {
            return HasCurrentQuery && CurrentQuery.HasFieldMappings;
        }

        private protected virtual void DoResetFieldMappingsCommand(object obj)
        {
            // Repeats the enabled check, so a direct call with no current query or no field
            // mappings returns instead of failing.
            if (false == CanResetFieldMappingsCommand(obj))
            {
                return;
            }
            
            CurrentQuery.ResetFieldMappings();
        }

        private protected virtual void DoCancelCommand(object obj)
        {
            RequestClose(false);
        }

        /// <summary>
        /// Disabled while busy, and until the current query's model holds at least one mapping.
        /// </summary>
        private protected virtual bool CanDoneCommand(object obj)
        {
            return false == IsBusy && HasCurrentQuery && CurrentQuery.HasMappedFields;
        }

        private protected virtual void DoDoneCommand(object obj)
        {
            // Saving runs before RequestClose(true), so the Id renewal and the IsNew reset happen
            // before closing.
            SaveCurrentQueryWorkCopy();
            RequestClose(true);
        }
        #endregion Commands

        /// <summary>
        /// Handlers for the dialog service's Idle and Ready events, left empty here for overrides.
        /// </summary>
        private protected virtual void OnIdle(object sender, System.EventArgs e)
        {
        }

        private protected virtual void OnReady(object sender, System.EventArgs e)
        {
        }
        
        public override void NotifyPropertyChanged
        (
            [System.Runtime.CompilerServices.CallerMemberName] string propertyName = null
        )
        {
            base.NotifyPropertyChanged(propertyName);

            switch (propertyName)
            {
                case nameof (CurrentQuery):
                    NotifyPropertyChanged
                    (
                        nameof (HasCurrentQuery),
                        nameof (DoneCommandText)
                    );
                    return;
            }
        }

        #region IBaseQueryViewModelHost<TClient, TQuery>
        /// <summary>
        /// These explicit implementations forward to the internal members, so subclasses change the
        /// behaviour by overriding those members.
        /// </summary>
        string IBaseQueryViewModelHost<TClient, TQuery>.GetFieldName(string fieldId)
        {
            return GetFieldName(fieldId);
        }

        string IBaseQueryViewModelHost<TClient, TQuery>.GetTopicFieldName(Elnerex.RemoteData.TopicField topicField)
        {
            return GetTopicFieldName(topicField);
        }

        BaseFieldMapping IBaseQueryViewModelHost<TClient, TQuery>.BuidFieldMapping(
            string fieldId, Elnerex.RemoteData.TopicField topicField)
        {
            return BuidFieldMapping(fieldId, topicField);
        }

        BaseFieldMappingViewModel<TClient, TQuery> IBaseQueryViewModelHost<TClient, TQuery>.BuildFieldMappingViewModel(
            IBaseFieldMappingViewModelHost<TClient, TQuery> host, string fieldId)
        {
            return BuildFieldMappingViewModel(host, fieldId);
        }

        BaseTopicFieldViewModel<TClient, TQuery> IBaseQueryViewModelHost<TClient, TQuery>.BuidTopicFieldViewModel(
            IBaseTopicFieldViewModelHost<TClient, TQuery> host, Elnerex.RemoteData.TopicField topicField)
        {
            return BuidTopicFieldViewModel(host, topicField);
        }
        #endregion IBaseQueryViewModelHost<TClient, TQuery>

        /// <summary>
        /// Each factory creates its view model and calls Initialize with the given host before
        /// returning it, so callers always receive an initialized instance.
        /// </summary>
        internal virtual BaseQueryViewModel<TClient, TQuery> BuildQueryViewModel(TQuery query, bool isNew)
        {
            var mapViewModel = new BaseQueryViewModel<TClient, TQuery>();
            mapViewModel.Initialize(this, query, isNew);
            return mapViewModel;
        }

        internal virtual BaseFieldMapping BuidFieldMapping(string fieldId, Elnerex.RemoteData.TopicField topicField)
        {
            return
                new BaseFieldMapping
                {
                    FieldId = fieldId,
                    TopicField = topicField
                };
        }

        internal virtual BaseFieldMappingViewModel<TClient, TQuery> BuildFieldMappingViewModel(
            IBaseFieldMappingViewModelHost<TClient, TQuery> host, string fieldId)
        {
            var mapViewModel = new BaseFieldMappingViewModel<TClient, TQuery>();
            mapViewModel.Initialize(host, fieldId);
            return mapViewModel;
        }

        internal virtual BaseTopicFieldViewModel<TClient, TQuery> BuidTopicFieldViewModel(
            IBaseTopicFieldViewModelHost<TClient, TQuery> host, Elnerex.RemoteData.TopicField topicField)
        {
            var topicFieldViewModel = new BaseTopicFieldViewModel<TClient, TQuery>();
            topicFieldViewModel.Initialize(host, topicField);
            return topicFieldViewModel;
        }

        private protected virtual void InitializeCommands()
        {
            ResetFieldMappingsCommand = new Elnerex.UI.WPF.Commands.RelayCommand(DoResetFieldMappingsCommand, CanResetFieldMappingsCommand);
            DoneCommand = new Elnerex.UI.WPF.Commands.RelayCommand(DoDoneCommand, CanDoneCommand);
            CancelCommand = new Elnerex.UI.WPF.Commands.RelayCommand(DoCancelCommand);
        }

        private protected virtual void SubscribeDialogServiceEvents()
        {
            if (null == m_dialogService)
            {
                return;
            }

            m_dialogService.Idle += OnIdle;
            m_dialogService.Ready += OnReady;
        }

        private protected virtual void UnsubscribeDialogServiceEvents()
        {
            if (null == m_dialogService)
            {
                return;
            }

            m_dialogService.Idle -= OnIdle;
            m_dialogService.Ready -= OnReady;
        }

        private protected virtual void SubscribeCurrentQueryEvents()
        {
        }

        private protected virtual void UnsubscribeCurrentQueryEvents()
        {
        }

        /// <summary>
        /// Renews the Id only for an existing query whose model no longer equals the snapshot as
        /// JSON. For example, opening a saved query and changing one field's topic field gives it a
        /// new Id, while closing it unchanged keeps the old one. A new query keeps its Id. In every
        /// case IsNew is then cleared.
        /// </summary>
        private protected virtual void SaveCurrentQueryWorkCopy()
        {
            var query = CurrentQuery;
            if (null == query)
            {
                return;
            }
            
            // Save copy of modified query if needed 
            if (false == query.IsNew &&
                (m_currentQuerySavedCopy is object && false == m_currentQuerySavedCopy.EqualsAsJsonObject(query.Model)))
            {
                query.Model.RenewId();
            }

            query.IsNew = false;
        }
    }
}
