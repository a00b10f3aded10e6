/*
 * The view model behind a task list import dialog and its query view model. Setting the client
 * flags a postponed load. The flag is consumed when the dialog reports Ready: the task lists are
 * fetched, wrapped in a grouped collection view, and the chosen list id is checked against them.
 * Starting a preview clears the selection and flags a second postponed load that runs on Idle,
 * filling the query's preview selection. Change notifications from the current query, its model,
 * its options and both date criteria are turned into refreshes of the computed flags and into
 * automatic date adjustments.
 */
using Elnerex.UI.WPF.Commands;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int;

/// <summary>
/// View model of the task list import page: it loads the lists (the dynamic ones first), keeps
/// the preview state, and tells which filters can be edited.
/// </summary>
public class TodoImportViewModel : BaseImportViewModel<ITodoDataClient, TodoQuery>
{
    /// <summary>
    /// Starts empty rather than null, so the Any and equality checks in the setter work before the
    /// first load.
    /// </summary>
    private IEnumerable<TodoTaskListViewModel> m_taskLists = Enumerable.Empty<TodoTaskListViewModel>();
    private CollectionViewSource m_taskListsView;
    /// <summary>
    /// Set when Client changes and cleared in OnReady; the load runs once per flag.
    /// </summary>
    private bool m_loadTaskListsPostponed;
    /// <summary>
    /// Set by DoStartPreviewCommand and cleared in OnIdle, so preview tasks load on the next Idle
    /// rather than inside the command.
    /// </summary>
    private bool m_loadPreviewTasksPostponed;
    private bool m_previewMode;

    public IEnumerable<TodoTaskListViewModel> TaskLists
    {
        get => m_taskLists;
        private set
        {
            // Only a sequence that EnumerableEqualityUtilities reports as different replaces the
            // lists and rebuilds the view.
            if (!EnumerableEqualityUtilities.Equals(m_taskLists, value, null, false))
            {
                // A chosen list that is no longer there is cleared.
                var current = CurrentQuery?.Model.TaskListId ?? string.Empty;
                m_taskLists = value;
                if (!m_taskLists.Any(tl => tl.Id == current))
                {
                    current = string.Empty;
                }
                NotifyPropertyChanged(nameof(TaskLists));

                // A fresh CollectionViewSource is built each time, so the reference check in
                // TaskListsView always raises a change. Its items are grouped by ViewGroupName.
                var cvs = new CollectionViewSource();
                cvs.GroupDescriptions.Add(new PropertyGroupDescription(nameof(TodoTaskListViewModel.ViewGroupName)));
                cvs.Source = m_taskLists;
                TaskListsView = cvs;

                // With no current query there is no chosen id to keep or clear.
                if (CurrentQuery != null)
                {
                    CurrentQuery.Model.TaskListId = current;
                }
            }
        }
    }

    public CollectionViewSource TaskListsView
    {
        get => m_taskListsView;
        private set
        {
            if (!ReferenceEquals(m_taskListsView, value))
            {
                m_taskListsView = value;
                NotifyPropertyChanged(nameof(TaskListsView));
            }
        }
    }

    public new TodoQueryViewModel CurrentQuery
    {
        get => (TodoQueryViewModel)base.CurrentQuery;
        set => base.CurrentQuery = value;
    }

    public bool IsPreviewMode
    {
        get => m_previewMode;
        set
        {
            if (m_previewMode != value)
            {
                m_previewMode = value;
                NotifyPropertyChanged(nameof(IsPreviewMode));
            }
        }
    }

    /// <summary>
    /// The choices of the start and due date filters, as the Planner dialog lists them (Custom, the picked range, last).
    /// </summary>
    public IEnumerable<DateCriteriaItem> DateCriteriaItems { get; } = PlannerImportViewModel.BuildDateCriteriaItems();

    /// <summary>
    /// An empty id counts the same as no list.
    /// </summary>
    public bool HasCurrentTaskList => !string.IsNullOrEmpty(CurrentQuery?.Model.TaskListId);

    /// <summary>
    /// The comparison with true turns a null query or null selection into false.
    /// </summary>
    public bool HasPreviewItems => CurrentQuery?.PrieviewSelection?.Any() == true;

    /// <summary>
    /// Because it requires !IsBusy, this is false while a load holds the busy state. CanDoneCommand
    /// then skips the preview item check for that time.
    /// </summary>
    public bool IsPreviewViewState => !IsBusy && HasCurrentQuery && IsPreviewMode;

    public ICommand StartPreviewCommand { get; private set; }
    public ICommand StopPreviewCommand { get; private set; }

    /// <summary>
    /// Done also needs a list; while previewing, at least one chosen task.
    /// </summary>
    private protected override bool CanDoneCommand(object obj) =>
        base.CanDoneCommand(obj) && HasCurrentTaskList && (!IsPreviewViewState || HasPreviewItems);

    /// <summary>
    /// Preview can start only when Done could run and no preview is already showing.
    /// </summary>
    private protected virtual bool CanStartPreviewCommand(object obj) => CanDoneCommand(obj) && !IsPreviewViewState;

    private protected virtual void DoStartPreviewCommand(object obj)
    {
        if (!CanStartPreviewCommand(obj))
            return;

        // Clears both the persisted chosen items and the shown selection before the new tasks
        // arrive.
        CurrentQuery.BuildPrieviewSelection(Enumerable.Empty<TodoTask>(), true);
        IsPreviewMode = true;
        m_loadPreviewTasksPostponed = true;
    }

    private protected virtual void DoStopPreviewCommand(object obj)
    {
        if (!IsPreviewViewState)
            return;

        IsPreviewMode = false;
        // Leaving preview also drops the chosen preview items, because cleanSelection is true.
        CurrentQuery.BuildPrieviewSelection(Enumerable.Empty<TodoTask>(), true);
    }

    /// <summary>
    /// As an async void handler, nothing can catch its exceptions further up. Cancellation is
    /// ignored here and any other error is shown in a dialog.
    /// </summary>
    private protected override async void OnReady(object sender, EventArgs e)
    {
        base.OnReady(sender, e);
        try
        {
            if (m_loadTaskListsPostponed)
            {
                // The flag is reset before the await, so another Ready raised during the load does
                // not start a second load.
                m_loadTaskListsPostponed = false;
                await LoadTaskListsAsync();
            }
        }
        catch (OperationCanceledException)
        { }
        catch (Exception ex)
        {
            DialogService?.ShowErrorMessage(string.Empty, ex);
        }
    }

    private protected override async void OnIdle(object sender, EventArgs e)
    {
        base.OnIdle(sender, e);
        try
        {
            if (m_loadPreviewTasksPostponed)
            {
                m_loadPreviewTasksPostponed = false;
                await LoadPreviewTasksAsync();
            }
        }
        catch (OperationCanceledException)
        { }
        catch (Exception ex)
        {
            DialogService?.ShowErrorMessage(string.Empty, ex);
        }
    }

    /// <summary>
    /// The derived notifications re-enter this method with other names. Those names fall through
    /// the switch, so the recursion stops after one level.
    /// </summary>
    public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
    {
        base.NotifyPropertyChanged(propertyName);

        switch (propertyName)
        {
            case nameof(Client):
                // The lists are loaded when the dialog is ready.
                m_loadTaskListsPostponed = true;
                break;
            case nameof(IsPreviewMode):
                NotifyPropertyChanged(nameof(IsPreviewViewState));
                break;
            // Replacing the lists can clear the chosen id, and a new query brings its own id.
            // Either way HasCurrentTaskList may change.
            case nameof(TaskLists):
            case nameof(CurrentQuery):
                NotifyPropertyChanged(nameof(HasCurrentTaskList));
                break;
        }
    }

    private protected override void InitializeCommands()
    {
        base.InitializeCommands();
        StartPreviewCommand = new RelayCommand(DoStartPreviewCommand, CanStartPreviewCommand);
        StopPreviewCommand = new RelayCommand(DoStopPreviewCommand, _ => IsPreviewViewState);
    }

    /// <summary>
    /// Covers an id change made directly on the model, including the clearing done in the TaskLists
    /// setter.
    /// </summary>
    private void OnCurrentQueryModelPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        if (e.PropertyName == nameof(TodoQuery.TaskListId))
        {
            NotifyPropertyChanged(nameof(HasCurrentTaskList));
        }
    }

    private void OnCurrentQueryPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        if (e.PropertyName == nameof(TodoQueryViewModel.PrieviewSelection))
        {
            NotifyPropertyChanged(nameof(HasPreviewItems));
        }
    }

    private void OnCurrentQueryDateCriteriaChanged(object sender, PropertyChangedEventArgs e)
    {
        // Both criteria share this handler, and the sender is compared by reference. Anything that
        // is not the start criteria is treated as the due criteria; for example, a From change on
        // the due criteria calls AutoAdjustStartDateWhenDueDateFromChanges.
        var isStart = sender == CurrentQuery?.Model.Options.StartDateTimeCriteria;
        switch (e.PropertyName)
        {
            case nameof(BaseDateTimeRangeCriteria.From):
                if (isStart) AutoAdjustDueDateWhenStartDateFromChanges(); else AutoAdjustStartDateWhenDueDateFromChanges();
                break;
            case nameof(BaseDateTimeRangeCriteria.To):
                if (isStart) AutoAdjustDueDateWhenStartDateToChanges(); else AutoAdjustStartDateWhenDueDateToChanges();
                break;
        }
    }

    private void OnCurrentQueryOptionsPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        if (e.PropertyName == nameof(TodoQueryOptions.MatchCriteria))
        {
            OnMatchCriteriaChanged();
        }
    }

    /// <summary>
    /// Attaches to the query, its model, its options and each date criteria. Each one is skipped
    /// when null.
    /// </summary>
    private protected override void SubscribeCurrentQueryEvents()
    {
        base.SubscribeCurrentQueryEvents();
        if (CurrentQuery?.Model == null)
            return;

        CurrentQuery.PropertyChanged += OnCurrentQueryPropertyChanged;
        CurrentQuery.Model.PropertyChanged += OnCurrentQueryModelPropertyChanged;
        if (CurrentQuery.Model.Options != null)
        {
            CurrentQuery.Model.Options.PropertyChanged += OnCurrentQueryOptionsPropertyChanged;
            if (CurrentQuery.Model.Options.StartDateTimeCriteria != null)
                CurrentQuery.Model.Options.StartDateTimeCriteria.PropertyChanged += OnCurrentQueryDateCriteriaChanged;
            if (CurrentQuery.Model.Options.DueDateTimeCriteria != null)
                CurrentQuery.Model.Options.DueDateTimeCriteria.PropertyChanged += OnCurrentQueryDateCriteriaChanged;
        }
    }

    /// <summary>
    /// Must visit the same objects as SubscribeCurrentQueryEvents so that each handler added there
    /// is removed.
    /// </summary>
    private protected override void UnsubscribeCurrentQueryEvents()
    {
        base.UnsubscribeCurrentQueryEvents();
        if (CurrentQuery?.Model == null)
            return;

        CurrentQuery.PropertyChanged -= OnCurrentQueryPropertyChanged;
        CurrentQuery.Model.PropertyChanged -= OnCurrentQueryModelPropertyChanged;
        if (CurrentQuery.Model.Options != null)
        {
            CurrentQuery.Model.Options.PropertyChanged -= OnCurrentQueryOptionsPropertyChanged;
            if (CurrentQuery.Model.Options.StartDateTimeCriteria != null)
                CurrentQuery.Model.Options.StartDateTimeCriteria.PropertyChanged -= OnCurrentQueryDateCriteriaChanged;
            if (CurrentQuery.Model.Options.DueDateTimeCriteria != null)
                CurrentQuery.Model.Options.DueDateTimeCriteria.PropertyChanged -= OnCurrentQueryDateCriteriaChanged;
        }
    }

    /// <summary>
    /// The concrete type created here is what the CurrentQuery cast expects.
    /// </summary>
    internal override BaseQueryViewModel<ITodoDataClient, TodoQuery> BuildQueryViewModel(TodoQuery query, bool isNew)
    {
        var result = new TodoQueryViewModel();
        result.Initialize(this, query, isNew);
        return result;
    }

    internal override BaseFieldMappingViewModel<ITodoDataClient, TodoQuery> BuildFieldMappingViewModel(IBaseFieldMappingViewModelHost<ITodoDataClient, TodoQuery> host, string fieldId)
    {
        var result = new TodoFieldMappingViewModel();
        result.Initialize(host, fieldId);
        return result;
    }

    internal override BaseTopicFieldViewModel<ITodoDataClient, TodoQuery> BuidTopicFieldViewModel(IBaseTopicFieldViewModelHost<ITodoDataClient, TodoQuery> host, Elnerex.RemoteData.TopicField topicField)
    {
        var result = new TodoTopicFieldViewModel();
        result.Initialize(host, topicField);
        return result;
    }

    internal override string GetFieldName(string fieldId) => TodoFieldUtilities.GetFieldName(fieldId);

    internal override string GetTopicFieldName(Elnerex.RemoteData.TopicField topicField) => RemoteDataUtilities.GetTopicFieldName(topicField);

    private protected override EmjMatchCriteria? GetMatchCriteria() => CurrentQuery?.Model?.Options?.MatchCriteria;

    private protected override BaseDateTimeRangeCriteria GetStartDateTimeCriteria() => CurrentQuery?.Model?.Options?.StartDateTimeCriteria;

    private protected override BaseDateTimeRangeCriteria GetDueDateTimeCriteria() => CurrentQuery?.Model?.Options?.DueDateTimeCriteria;

    /// <summary>
    /// A null query, model or options counts as disabled.
    /// </summary>
    private protected override bool AreBothDateFiltersEnabled() =>
        (CurrentQuery?.Model?.StartDateEnabled ?? false) && (CurrentQuery?.Model?.DueDateEnabled ?? false);

    /// <summary>
    /// The dynamic lists come first and are listed even when the server call fails; flagged
    /// e-mails are no tasks to import.
    /// </summary>
    private async Task LoadTaskListsAsync()
    {
        // The guard is disposed when the method exits, including when an exception escapes.
        using var guard = MakeAsyncTaskGuard();

        // The four dynamic lists are built from the current user alone, so they exist even if the
        // server call below fails.
        var dynamicLists = new List<TodoTaskList>
        {
            TodoTaskUtilities.BuildMyTasksList(Client.CurrentUser),
            TodoTaskUtilities.BuildSharedWithMeList(Client.CurrentUser),
            TodoTaskUtilities.BuildImportantList(Client.CurrentUser),
            TodoTaskUtilities.BuildPlannedList(Client.CurrentUser)
        };

        var userLists = Enumerable.Empty<TodoTaskList>();
        try
        {
            // Any exception, cancellation included, leaves userLists empty.
            userLists = await Client.LoadTaskListsAsync();
        }
        catch (Exception)
        {
            // The dynamic lists are still shown.
        }

        // Dynamic lists come first. A list without a well-known name gets the enum default and is
        // kept, since only FlaggedEmails is dropped. Each list is copied into a view model through
        // a JSON round trip.
        TaskLists = dynamicLists
            .Concat(userLists.Where(tl => tl.WellKnownListName.GetValueOrDefault() != EmjTodoWellKnownListName.FlaggedEmails))
            .Select(tl => tl.CloneAsJsonObject<TodoTaskList, TodoTaskListViewModel>())
            .ToList();
    }

    private async Task LoadPreviewTasksAsync()
    {
        using var guard = MakeAsyncTaskGuard();

        // Uses the default token, so this load cannot be cancelled from here. Its errors reach the
        // handler in OnIdle.
        var previewItems = await Client.LoadTasksAsync(CurrentQuery.Model.TaskListId, CurrentQuery.Model.Options, default(System.Threading.CancellationToken));
        // cleanSelection is false, so the items chosen before the load stay in the options.
        CurrentQuery.BuildPrieviewSelection(previewItems, false);
    }
}

/// <summary>
/// A task list query in the dialog, with its preview selection.
/// </summary>
public class TodoQueryViewModel
    : BaseQueryViewModel<ITodoDataClient, TodoQuery>
    , IBasePrieviewItemViewModelHost<TodoPreviewTask>
{
    /// <summary>
    /// Starts empty so HasPreviewItems and the equality check work before any preview.
    /// </summary>
    private IEnumerable<TodoPrieviewSelectionViewModel> m_previewSelection = Enumerable.Empty<TodoPrieviewSelectionViewModel>();

    public IEnumerable<TodoPrieviewSelectionViewModel> PrieviewSelection
    {
        get => m_previewSelection;
        set
        {
            if (!EnumerableEqualityUtilities.Equals(m_previewSelection, value))
            {
                m_previewSelection = value;
                NotifyPropertyChanged();
            }
        }
    }

    /// <summary>
    /// The chosen preview items live in the query options, so the choice is saved with the query
    /// model. The value is null when Model or Options is null.
    /// </summary>
    ICollection<TodoPreviewTask> IBasePrieviewItemViewModelHost<TodoPreviewTask>.PreviewItems => Model?.Options?.PreviewItems;

    /// <summary>
    /// SendTo queries take a separate set of mapping variants.
    /// </summary>
    internal IEnumerable<TodoTaskMapping.MappingVariant> Variants =>
        Model.QueryType == EmjBaseQueryType.SendTo ? TodoTaskMapping.c_sendToVariants.Value : TodoTaskMapping.c_variants.Value;

    internal void BuildPrieviewSelection(IEnumerable<TodoTask> previewTasks, bool cleanSelection = false)
    {
        // Model.Options must be non-null here.
        if (cleanSelection)
            Model.Options.PreviewItems.Clear();

        // ToList fixes the sequence once, so the equality check in the setter and the bindings see
        // the same objects.
        PrieviewSelection = previewTasks.Select(t =>
        {
            var selection = new TodoPrieviewSelectionViewModel();
            selection.Initialize(this, t);
            return selection;
        }).ToList();
    }

    internal override void BuildFieldVariants()
    {
        FieldVariants = Variants.Select(v => v as BaseFieldMappingVariant).ToList();
    }

    /// <summary>
    /// Each mapping's mapped flag is set from its variant's default, and its topic field becomes
    /// the first topic field variant. A mapping whose field has no variant is unmapped and keeps
    /// its topic field.
    /// </summary>
    internal override void ResetFieldMappings()
    {
        foreach (var m in FieldMappings)
        {
            var variant = Variants.FirstOrDefault(v => v.FieldId == m.FieldId);
            m.IsMapped = variant?.IsMappedDefault ?? false;
            if (variant != null)
                m.TopicField = variant.TopicFieldVariants.First();
        }
    }
}

/// <summary>
/// Adds nothing to its base; BuidTopicFieldViewModel creates this type for the task list dialog.
/// </summary>
public class TodoTopicFieldViewModel : BaseTopicFieldViewModel<ITodoDataClient, TodoQuery>
{
}
