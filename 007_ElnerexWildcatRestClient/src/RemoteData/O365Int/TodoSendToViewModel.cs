/*
 * Backs the send-to-To-do dialog: it loads task lists through the client and keeps the current
 * query's TaskListId pointing at one of them. A change of Client only sets a flag, and the load
 * itself waits for OnReady, which then assigns TaskLists. That setter resets a task list id that
 * is no longer present to empty. Changes to TaskLists and to the model's TaskListId both raise
 * HasCurrentTaskList, which re-evaluates DoneCommand, so Done needs a selected list. The overrides
 * supply To-do-specific query, field-mapping and topic-field view models.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using System.ComponentModel;

using System.Runtime.CompilerServices;

using Elnerex.UI.WPF.Commands;
using Elnerex.UI.WPF.ViewModels;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public class TodoSendToViewModel : BaseSendToViewModel<ITodoDataClient, TodoQuery>
    {
        public IEnumerable<TodoTaskList> TaskLists
        {
            get => m_taskLists;
            private set
            {
                // Work happens only when EnumerableEqualityUtilities.Equals reports that the new
                // sequence differs, which avoids redundant notifications and id resets.
                if (!EnumerableEqualityUtilities.Equals(m_taskLists, value, null, false))
                {
                    // The current id is captured before the lists are replaced. If no new list
                    // carries it, the query's TaskListId is set to empty, so the query never keeps
                    // a stale list.
                    string curent = CurrentQuery?.Model.TaskListId ?? string.Empty;
                    m_taskLists = value;
                    if (!m_taskLists.Any(tl => tl.Id == curent))
                    {
                        curent = string.Empty;
                    }

                    NotifyPropertyChanged(nameof(TaskLists));

                    if (CurrentQuery is not null)
                    {
                        CurrentQuery.Model.TaskListId = curent;
                    }
                }
            }
        }

        public bool HasCurrentTaskList => !string.IsNullOrEmpty(CurrentQuery?.Model.TaskListId);

        private protected override bool CanDoneCommand(object obj) =>
            base.CanDoneCommand(obj) && HasCurrentTaskList;

        /// <summary>
        /// The flag is cleared before the await, so another OnReady during the load starts no
        /// second load unless Client changed again. This is an async void handler, so exceptions
        /// are caught here: cancellation is ignored and other errors go to the dialog service.
        /// </summary>
        private protected override async void OnReady(object sender, EventArgs e)
        {
            base.OnReady(sender, e);

            try
            {
                if (m_loadTaskListsPostponed)
                {
                    m_loadTaskListsPostponed = false;

                    await LoadTaskListsAsync();
                }
            }
            catch (OperationCanceledException)
            {
            }
            catch (Exception e1)
            {
                DialogService?.ShowErrorMessage(string.Empty, e1);
            }
        }

        private void OnCurrentQueryModelPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(TodoQuery.TaskListId))
            {
                NotifyPropertyChanged(nameof(HasCurrentTaskList));
            }
        }

        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.NotifyPropertyChanged(propertyName);

            // Notifications cascade: Client defers a list load until OnReady, TaskLists raises
            // HasCurrentTaskList, and that re-queries DoneCommand's CanExecute.
            switch (propertyName)
            {
                case nameof(Client):
                    {
                        m_loadTaskListsPostponed = true;

                        break;
                    }

                case nameof(TaskLists):
                    {
                        NotifyPropertyChanged(nameof(HasCurrentTaskList));

                        break;
                    }

                case nameof(HasCurrentTaskList):
                    {
                        RelayCommand.RaiseCanExecuteChanged(DoneCommand);

                        break;
                    }
            }
        }

        #region Overrides
        /// <summary>
        /// The default query starts with an empty task list id, so Done stays disabled until a list
        /// is chosen.
        /// </summary>
        internal override TodoQuery BuildDefaultQuery() => TodoTaskUtilities.BuildDefaultSendToQuery(string.Empty);

        internal override BaseQueryViewModel<ITodoDataClient, TodoQuery> BuildQueryViewModel(
                                            TodoQuery query, bool isNew)
        {
            var queryViewModel = new TodoQueryViewModel();
            queryViewModel.Initialize(this, query, isNew);

            return queryViewModel;
        }

        internal override BaseFieldMappingViewModel<ITodoDataClient, TodoQuery> BuildFieldMappingViewModel(
                                            IBaseFieldMappingViewModelHost<ITodoDataClient, TodoQuery> host, 
                                                string fieldId)
        {
            var fieldMappingViewModel = new TodoFieldMappingViewModel();
            fieldMappingViewModel.Initialize(host, fieldId);

            return fieldMappingViewModel;
        }

        internal override BaseTopicFieldViewModel<ITodoDataClient, TodoQuery> BuidTopicFieldViewModel(
                                            IBaseTopicFieldViewModelHost<ITodoDataClient, TodoQuery> host, 
                                                Elnerex.RemoteData.TopicField topicField)
        {
            var topicFieldViewModel = new TodoTopicFieldViewModel();
            topicFieldViewModel.Initialize(host, topicField);

            return topicFieldViewModel;
        }

        internal override string GetFieldName(string fieldId) => TodoFieldUtilities.GetFieldName(fieldId);

        internal override string GetTopicFieldName(Elnerex.RemoteData.TopicField topicField) =>
            RemoteDataUtilities.GetTopicFieldName(topicField);
        #endregion Overrides

        private protected override void SubscribeCurrentQueryEvents()
        {
            base.SubscribeCurrentQueryEvents();

            if (CurrentQuery?.Model is null)
                return;

            // Watching the model lets a TaskListId change re-raise HasCurrentTaskList and
            // re-enable or disable Done.
            CurrentQuery.Model.PropertyChanged += OnCurrentQueryModelPropertyChanged;
        }

        private protected override void UnsubscribeCurrentQueryEvents()
        {
            base.UnsubscribeCurrentQueryEvents();

            if (CurrentQuery?.Model is null)
                return;

            CurrentQuery.Model.PropertyChanged -= OnCurrentQueryModelPropertyChanged;
        }

        private async Task LoadTaskListsAsync()
        {
            // The guard returned by MakeAsyncTaskGuard is disposed when the method exits,
            // including on exceptions.
            using var _ = MakeAsyncTaskGuard();

            var lists = await Client.LoadTaskListsAsync();

            // The FlaggedEmails well-known list is excluded; GetValueOrDefault turns a missing
            // well-known name into the enum's default value before the comparison.
            TaskLists = lists.Where(tl => tl.WellKnownListName.GetValueOrDefault() != EmjTodoWellKnownListName.FlaggedEmails);
        }

        private bool m_loadTaskListsPostponed;
        private IEnumerable<TodoTaskList> m_taskLists = Enumerable.Empty<TodoTaskList>();
    }
}
