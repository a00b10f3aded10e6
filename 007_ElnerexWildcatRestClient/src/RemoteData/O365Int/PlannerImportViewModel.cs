/*
 * View model for an import dialog in which the user picks a plan, sets group-by, title and
 * start/due date filters, may preview matching tasks, and then confirms. Setting Client flags a
 * plan load that OnReady runs: LoadPlansAsync puts three built-in plans before the client's own
 * plans and assigns Plans, which rebuilds the grouped plan view and the group-by choices. Starting
 * a preview clears the selection, enters preview mode and flags a task load that OnIdle runs
 * against the current plan and options. The NotifyPropertyChanged override cascades base state
 * changes into the derived view-state and enabled flags. Handlers attached to the current query,
 * its model and its options feed their changes into the same flags.
 */
using Microsoft.Identity.Client;
using Elnerex.RemoteData;
using Elnerex.UI.WPF.Commands;
using Elnerex.Wildcat.RestClient.Properties;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Data;
using System.Windows.Input;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int;

/// <summary>
/// Specializes the base import workflow for IPlannerDataClient and PlannerQuery, adding plan
/// selection, group-by choices, date filters and a preview step on top of it.
/// </summary>
public class PlannerImportViewModel : BaseImportViewModel<IPlannerDataClient, PlannerQuery>
{
    /// <summary>
    /// Starts empty rather than null, so the Plans getter and the Any checks in its setter work
    /// before the first load.
    /// </summary>
    private IEnumerable<PlannerPlanViewModel> m_plans = Enumerable.Empty<PlannerPlanViewModel>();
    private ObservableCollection<GroupByFieldDescription> m_groupBy = new ObservableCollection<GroupByFieldDescription>();

    /// <summary>
    /// Replaced by a new instance on every Plans change, never edited in place.
    /// </summary>
    private CollectionViewSource m_plansView;
    /// <summary>
    /// Set when Client is notified as changed, and consumed once by OnReady.
    /// </summary>
    private bool m_loadPlansPostponed;

    /// <summary>
    /// Set by DoStartPreviewCommand, and consumed once by OnIdle.
    /// </summary>
    private bool m_loadPreviewTasksPostponed;
    private bool m_previewMode;

    /// <summary>
    /// InitializeCommands replaces this with the fixed list from BuildDateCriteriaItems.
    /// </summary>
    private ObservableCollection<DateCriteriaItem> m_dateCriteriaItems = new ObservableCollection<DateCriteriaItem>();

    /// <summary>
    /// One entry in the group-by list; GroupByView groups entries by Category, and
    /// BuildGroupByFields fills IsGroupSuggested and a 1-based GroupSuggestedOrder.
    /// </summary>
    public class GroupByFieldDescription
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Category { get; set; } = string.Empty;
        public bool IsGroupSuggested { get; set; }
        public int GroupSuggestedOrder { get; set; }
    }

    public IEnumerable<PlannerPlanViewModel> Plans
    {
        get => m_plans;
        private set
        {
            // The update runs only when EnumerableEqualityUtilities.Equals reports that the
            // sequences differ; otherwise the view, the selected plan and the group-by choices
            // stay as they are.
            if (!EnumerableEqualityUtilities.Equals(m_plans, value, null, false))
            {
                // Remembers the selected plan id before the swap, so that it survives only if the
                // new list still has it. Example: PlanId "p1" and new ids "a","b" gives PlanId "".
                var currentPlan = CurrentQuery?.Model.PlanId ?? String.Empty;

                m_plans = value;

                if (!m_plans.Any(tl => tl.Id == currentPlan))
                {
                    currentPlan = String.Empty;
                }


                // Through the override, this also raises HasCurrentPlan and its dependent flags.
                NotifyPropertyChanged(nameof(Plans));

                // A fresh source grouped by ViewGroupName splits the list into dynamic and regular
                // plan sections; the new reference makes PlansView notify.
                var cvs = new CollectionViewSource();
                cvs.GroupDescriptions.Add(new PropertyGroupDescription(nameof(PlannerPlanViewModel.ViewGroupName)));

                cvs.Source = m_plans;
                PlansView = cvs;

                // Writes back the kept or cleared id, so a plan missing from the new list is
                // deselected.
                if (CurrentQuery != null)
                {
                    CurrentQuery.Model.PlanId = currentPlan;
                }

                // The group-by choices are rebuilt after every effective plan list change.
                BuildGroupByFields();
            }
        }
    }

    public CollectionViewSource PlansView
    {
        get => m_plansView;
        private set
        {
            if (!ReferenceEquals(m_plansView, value))
            {
                m_plansView = value;
                NotifyPropertyChanged(nameof(PlansView));
            }
        }
    }

    public ObservableCollection<GroupByFieldDescription> GroupBy
    {
        get => m_groupBy;
        private set
        {
            if (!ReferenceEquals(m_groupBy, value))
            {
                // Same keep-or-clear rule as Plans, applied to the selected group-by field id.
                var currentGroupByField = CurrentQuery?.Model.GroupByFieldId ?? String.Empty;

                m_groupBy = value;

                if (!m_groupBy.Any(f => f.Id == currentGroupByField))
                {
                    currentGroupByField = String.Empty;
                }

                NotifyPropertyChanged(nameof(GroupBy));

                // The first assignment creates a view over that collection. Later assignments edit
                // the first collection in place, so the bound view instance is kept and items are
                // moved instead of recreated.
                if (GroupByView == null)
                {
                    var cvs = new CollectionViewSource();
                    cvs.GroupDescriptions.Add(new PropertyGroupDescription(nameof(GroupByFieldDescription.Category)));

                    cvs.Source = m_groupBy;
                    GroupByView = cvs;
                }
                else
                {
                    // The cast holds because GroupByView is only ever set at the branch above,
                    // with an ObservableCollection as its source.
                    var sourceFields = (ObservableCollection<GroupByFieldDescription>)GroupByView.Source;

                    // Remove unecessary fields
                    sourceFields.TakeWhile(sf => !m_groupBy.Any(f => f.Id == sf.Id)).ToList().ForEach(
                        sf => sourceFields.Remove(sf));
                    // For each wanted field at its index, inserts it if absent or moves it there
                    // if misplaced. Example: source [b,a], wanted [a,b]: a is found at 1 and moved
                    // to 0, giving [a,b]; b is then already at 1.
                    m_groupBy.ForEach((f, requiredIndex) =>
                    {
                        var index = sourceFields.FindIndex(sf => sf.Id == f.Id);
                        if (index < 0)
                        {
                            sourceFields.Insert(requiredIndex, f);
                        }
                        else if (index != requiredIndex)
                        {
                            sourceFields.Move(index, requiredIndex);
                        }
                    });
                }

                // The notification is raised explicitly after the id is written back, so bindings
                // re-read the kept or cleared group-by selection.
                if (CurrentQuery != null)
                {
                    CurrentQuery.Model.GroupByFieldId = currentGroupByField;
                    CurrentQuery.Model.NotifyPropertyChanged(nameof(CurrentQuery.Model.GroupByFieldId));
                }
            }
        }
    }

    private CollectionViewSource m_groupByView;
    public CollectionViewSource GroupByView
    {
        get => m_groupByView;
        private set
        {
            if (!ReferenceEquals(m_groupByView, value))
            {
                m_groupByView = value;
                NotifyPropertyChanged(nameof(GroupByView));
            }
        }
    }

    /// <summary>
    /// Hides the base property with a typed view; the cast relies on BuildQueryViewModel always
    /// creating a PlannerQueryViewModel, and the setter stores through base.
    /// </summary>
    public new PlannerQueryViewModel CurrentQuery
    {
        get => (PlannerQueryViewModel)(base.CurrentQuery);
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

    public ObservableCollection<DateCriteriaItem> DateCriteriaItems
    {
        get => m_dateCriteriaItems;
        private set
        {
            if (!ReferenceEquals(m_dateCriteriaItems, value))
            {
                m_dateCriteriaItems = value;
                NotifyPropertyChanged(nameof(DateCriteriaItems));
            }
        }
    }

    /// <summary>
    /// False both when there is no query and when PlanId is null or empty.
    /// </summary>
    public bool HasCurrentPlan
    {
        get => !(String.IsNullOrEmpty(CurrentQuery?.Model.PlanId));
    }

    public bool HasPreviewItems
    {
        // The comparison with true turns a missing query or selection into false.
        get => CurrentQuery?.PrieviewSelection?.Any() == true;
    }

    public bool IsGroupByToggleEnabled
    {
        get => HasCurrentQuery && HasCurrentPlan;
    }

    public bool IsGroupByFieldChoiceEnabled
    {
        get => HasCurrentQuery && (CurrentQuery.Model.GroupByEnabled == true) && HasCurrentPlan;
    }

    public bool IsTitleContainsToggleEnabled
    {
        get => HasCurrentQuery && HasCurrentPlan;
    }

    public bool IsTitleContainsTextBoxEnabled
    {
        get => HasCurrentQuery && HasCurrentPlan && (CurrentQuery.Model.TitleContainsEnabled == true);
    }

    public bool IsStartDateToggleEnabled
    {
        get => HasCurrentQuery && HasCurrentPlan;
    }

    public bool IsStartDatePickersEnabled
    {
        get => HasCurrentQuery && HasCurrentPlan && (CurrentQuery.Model.StartDateEnabled == true);
    }

    public bool IsDueDateToggleEnabled
    {
        get => HasCurrentQuery && HasCurrentPlan;
    }

    public bool IsDueDatePickersEnabled
    {
        get => HasCurrentQuery && HasCurrentPlan && (CurrentQuery.Model.DueDateEnabled == true);
    }
    /// <summary>
    /// False when the query, model, options or start criteria are missing. Otherwise true only if
    /// the start filter is enabled and set to Custom.
    /// </summary>
    public bool IsStartDateCustomRange
    {
        get
        {
            if (!HasCurrentQuery || CurrentQuery.Model?.Options?.StartDateTimeCriteria == null)
            {
                return false;
            }

            return CurrentQuery.Model.StartDateEnabled && CurrentQuery.Model.Options.StartDateTimeCriteria.Criteria == EmjDateTimeCriteria.Custom;
        }
    }
    /// <summary>
    /// Same rule as IsStartDateCustomRange, applied to the due date filter.
    /// </summary>
    public bool IsDueDateCustomRange
    {
        get
        {
            if (!HasCurrentQuery || CurrentQuery.Model?.Options?.DueDateTimeCriteria == null)
            {
                return false;
            }

            return CurrentQuery.Model.DueDateEnabled && CurrentQuery.Model.Options.DueDateTimeCriteria.Criteria == EmjDateTimeCriteria.Custom;
        }
    }

    /// <summary>
    /// Mirrors IsBusy under its own name, so the NotifyPropertyChanged cascade can key view-state
    /// updates on it.
    /// </summary>
    public bool IsBusyViewState
    {
        get => IsBusy;
    }

    /// <summary>
    /// The four view states are mutually exclusive: busy wins, then preview (needs a query), then
    /// edit or no-query depending on HasCurrentQuery.
    /// </summary>
    public bool IsEditQueryViewState
    {
        get => !IsBusyViewState && !IsPreviewViewState && HasCurrentQuery;
    }

    public bool IsNoQueryViewState
    {
        get => !IsBusyViewState && !IsPreviewViewState && !HasCurrentQuery;
    }

    public bool IsPreviewViewState
    {
        get => !IsBusyViewState && HasCurrentQuery && IsPreviewMode;
    }

    public ICommand StartPreviewCommand { get; private set; }
    public ICommand StopPreviewCommand { get; private set; }

    /// <summary>
    /// On top of the base rule, a plan must be chosen, and while previewing at least one preview
    /// item must exist.
    /// </summary>
    private protected override bool CanDoneCommand(object obj)
    {
        return base.CanDoneCommand(obj) &&
               HasCurrentPlan &&
               (!IsPreviewViewState || HasPreviewItems);
    }

    /// <summary>
    /// Preview can start whenever Done could run, but not while already previewing.
    /// </summary>
    private protected virtual bool CanStartPreviewCommand(object obj)
    {
        return (CanDoneCommand(obj) && !IsPreviewViewState);
    }

    private protected virtual void DoStartPreviewCommand(object obj)
    {
        if (!CanStartPreviewCommand(obj))
        {
            return;
        }

        // Empties the preview selection first, so stale tasks are not shown while the load waits
        // for OnIdle.
        CurrentQuery.BuildPrieviewSelection(Enumerable.Empty<PlannerTask>(), true);

        IsPreviewMode = true;

        // Only flags the load; OnIdle picks it up and runs LoadPreviewTasksAsync.
        m_loadPreviewTasksPostponed = true;
    }

    private protected virtual bool CanStopPreviewCommand(object obj)
    {
        return IsPreviewViewState;
    }

    private protected virtual void DoStopPreviewCommand(object obj)
    {
        if (!CanStopPreviewCommand(obj))
        {
            return;
        }

        // Mode is turned off before the selection is emptied, which drops out of the preview view
        // state first.
        IsPreviewMode = false;

        CurrentQuery.BuildPrieviewSelection(Enumerable.Empty<PlannerTask>(), true);
    }

    /// <summary>
    /// Being async void, this handler must catch its own failures: cancellations are ignored, and
    /// other errors go to the dialog service when it implements IBaseDialogService.
    /// </summary>
    private protected override async void OnReady(object sender, EventArgs e)
    {
        base.OnReady(sender, e);

        try
        {
            // Upon new Client connection
            if (m_loadPlansPostponed)
            {
                // The flag is cleared before awaiting, so another OnReady during the load finds it
                // false and does not start a second load.
                m_loadPlansPostponed = false;
                await LoadPlansAsync();
            }
        }
        catch (OperationCanceledException)
        { }
        catch (Exception ex)
        {
            (DialogService as IBaseDialogService)?.ShowErrorMessage(string.Empty, ex);
        }
    }

    private protected override async void OnIdle(object sender, EventArgs e)
    {
        base.OnIdle(sender, e);

        try
        {
            // Needs a connection
            if (m_loadPreviewTasksPostponed)
            {
                // Cleared before awaiting for the same reason as in OnReady.
                m_loadPreviewTasksPostponed = false;
                await LoadPreviewTasksAsync();
            }
        }
        catch (OperationCanceledException)
        { }
        catch (Exception ex)
        {
            (DialogService as IBaseDialogService)?.ShowErrorMessage(string.Empty, ex);
        }
    }

    /// <summary>
    /// Only preview selection changes matter here; they drive HasPreviewItems and, through it,
    /// Done's preview condition.
    /// </summary>
    private void OnCurrentQueryPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
        if (e.PropertyName == nameof(CurrentQuery.PrieviewSelection))
        {
            NotifyPropertyChanged(nameof(HasPreviewItems));
        }
    }

    /// <summary>
    /// Maps model property names to the derived flags that read them.
    /// </summary>
    private void OnCurrentQueryModelPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
        switch (e.PropertyName)
        {
            case nameof(CurrentQuery.Model.PlanId):
                NotifyPropertyChanged(nameof(HasCurrentPlan));
                break;

            case nameof(PlannerQuery.GroupByFieldId):
            case nameof(PlannerQuery.GroupByEnabled):
                NotifyPropertyChanged(nameof(IsGroupByFieldChoiceEnabled));
                break;

            case nameof(PlannerQuery.TitleContainsEnabled):
                NotifyPropertyChanged(nameof(IsTitleContainsTextBoxEnabled));
                break;

            case nameof(PlannerQuery.StartDateEnabled):
                NotifyPropertyChanged(nameof(IsStartDatePickersEnabled));
                NotifyPropertyChanged(nameof(IsStartDateCustomRange));
                break;

            case nameof(PlannerQuery.DueDateEnabled):
                NotifyPropertyChanged(nameof(IsDueDatePickersEnabled));
                NotifyPropertyChanged(nameof(IsDueDateCustomRange));
                break;
        }
    }

    /// <summary>
    /// Attached to the model's PropertyChanged as well, so it only reacts to names that the model
    /// itself raises.
    /// </summary>
    private void OnCurrentQueryOptionsPropetyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
        switch (e.PropertyName)
        {
            case nameof(PlannerQuery.GroupByFieldId):
                NotifyPropertyChanged(nameof(IsGroupByFieldChoiceEnabled));
                break;

            case nameof(PlannerQueryOptions.StartDateTimeCriteria):
                NotifyPropertyChanged(nameof(IsStartDateCustomRange));
                break;

            case nameof(PlannerQueryOptions.DueDateTimeCriteria):
                NotifyPropertyChanged(nameof(IsDueDateCustomRange));
                break;
        }
    }

    /// <summary>
    /// Each case raises the names derived from the incoming one, and single-name calls re-enter
    /// this method. Example: IsBusy raises IsBusyViewState, whose case then raises the three other
    /// view states.
    /// </summary>
    public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
    {
        base.NotifyPropertyChanged(propertyName);

        switch (propertyName)
        {
            case nameof(IsBusy):
                NotifyPropertyChanged(nameof(IsBusyViewState));
                break;

            case nameof(IsBusyViewState):
                NotifyPropertyChanged(new string[]
                {
                    nameof(IsPreviewViewState),
                    nameof(IsEditQueryViewState),
                    nameof(IsNoQueryViewState)
                });
                break;

            case nameof(IsPreviewMode):
                NotifyPropertyChanged(nameof(IsPreviewViewState));
                break;

            case nameof(IsPreviewViewState):
                NotifyPropertyChanged(new string[]
                {
                    nameof(IsEditQueryViewState),
                    nameof(IsNoQueryViewState)
                });
                break;

            case nameof(HasCurrentQuery):
                NotifyPropertyChanged(new string[]
                {
                    nameof(IsPreviewViewState),
                    nameof(IsEditQueryViewState),
                    nameof(IsNoQueryViewState),
                    nameof(HasCurrentPlan),
                    nameof(IsGroupByToggleEnabled),
                    nameof(IsGroupByFieldChoiceEnabled),
                    nameof(IsTitleContainsToggleEnabled),
                    nameof(IsTitleContainsTextBoxEnabled),
                    nameof(IsStartDateToggleEnabled),
                    nameof(IsStartDatePickersEnabled),
                    nameof(IsDueDateToggleEnabled),
                    nameof(IsDueDatePickersEnabled)
                });
                break;

            // Only flags the load; the next OnReady fetches plans, so the page gets its list after
            // the connection is set.
            case nameof(Client):
                // When connection is established from server, ask GUI to fetch plans before showing the page
                m_loadPlansPostponed = true;
                break;

            case nameof(Plans):
                NotifyPropertyChanged(nameof(HasCurrentPlan));
                break;

            case nameof(HasCurrentPlan):
                NotifyPropertyChanged(new string[]
                {
                    nameof(IsTitleContainsToggleEnabled),
                    nameof(IsTitleContainsTextBoxEnabled),
                    nameof(IsStartDateToggleEnabled),
                    nameof(IsStartDatePickersEnabled),
                    nameof(IsStartDateCustomRange),
                    nameof(IsDueDateToggleEnabled),
                    nameof(IsDueDatePickersEnabled),
                    nameof(IsDueDateCustomRange)
                });

                // Done's CanExecute depends on HasCurrentPlan, so the command must be re-queried
                // whenever that value changes.
                RelayCommand.RaiseCanExecuteChanged(DoneCommand);

                NotifyPropertyChanged(nameof(IsGroupByToggleEnabled));
                NotifyPropertyChanged(nameof(IsGroupByFieldChoiceEnabled));
                break;
        }
    }

    private protected override void InitializeCommands()
    {
        base.InitializeCommands();

        // Each command's CanExecute is the same check its Do method repeats before acting.
        StartPreviewCommand = new RelayCommand(DoStartPreviewCommand, CanStartPreviewCommand);
        StopPreviewCommand = new RelayCommand(DoStopPreviewCommand, CanStopPreviewCommand);

        DateCriteriaItems = new ObservableCollection<DateCriteriaItem>(BuildDateCriteriaItems());
    }

    /// <summary>
    /// Returns without attaching anything when there is no query or model. Options-level handlers
    /// are attached only when Options exists.
    /// </summary>
    private protected override void SubscribeCurrentQueryEvents()
    {
        base.SubscribeCurrentQueryEvents();

        if (CurrentQuery?.Model == null)
        {
            return;
        }

        CurrentQuery.PropertyChanged += OnCurrentQueryPropertyChanged;

        CurrentQuery.Model.PropertyChanged += OnCurrentQueryModelPropertyChanged;

        CurrentQuery.Model.PropertyChanged += OnCurrentQueryOptionsPropetyChanged;

        if (CurrentQuery.Model.Options != null)
        {
            // Criteria changes refresh the custom-range flag; From/To changes call the AutoAdjust
            // helpers that keep the due date filter in step with the start date filter.
            CurrentQuery.Model.Options.StartDateTimeCriteria.PropertyChanged += (s, e) =>
            {
                switch (e.PropertyName)
                {
                    case nameof(CurrentQuery.Model.Options.StartDateTimeCriteria.Criteria):
                        NotifyPropertyChanged(nameof(IsStartDateCustomRange));
                        break;

                    case nameof(CurrentQuery.Model.Options.StartDateTimeCriteria.From):
                        AutoAdjustDueDateWhenStartDateFromChanges();
                        break;

                    case nameof(CurrentQuery.Model.Options.StartDateTimeCriteria.To):
                        AutoAdjustDueDateWhenStartDateToChanges();
                        break;
                }
            };

            // Mirror of the start date handler: due date From/To changes call the helpers that
            // adjust the start date filter.
            CurrentQuery.Model.Options.DueDateTimeCriteria.PropertyChanged += (s, e) =>
            {
                switch (e.PropertyName)
                {
                    case nameof(CurrentQuery.Model.Options.DueDateTimeCriteria.Criteria):
                        NotifyPropertyChanged(nameof(IsDueDateCustomRange));
                        break;

                    case nameof(CurrentQuery.Model.Options.DueDateTimeCriteria.From):
                        AutoAdjustStartDateWhenDueDateFromChanges();
                        break;

                    case nameof(CurrentQuery.Model.Options.DueDateTimeCriteria.To):
                        AutoAdjustStartDateWhenDueDateToChanges();
                        break;
                }
            };

            CurrentQuery.Model.Options.PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == nameof(CurrentQuery.Model.Options.MatchCriteria))
                {
                    OnMatchCriteriaChanged();
                }
            };
        }
    }

    /// <summary>
    /// Detaches the three named handlers attached in SubscribeCurrentQueryEvents.
    /// </summary>
    private protected override void UnsubscribeCurrentQueryEvents()
    {
        base.UnsubscribeCurrentQueryEvents();

        if (CurrentQuery?.Model == null)
        {
            return;
        }

        CurrentQuery.PropertyChanged -= OnCurrentQueryPropertyChanged;

        CurrentQuery.Model.PropertyChanged -= OnCurrentQueryModelPropertyChanged;

        CurrentQuery.Model.PropertyChanged -= OnCurrentQueryOptionsPropetyChanged;
    }

    /// <summary>
    /// The factory the CurrentQuery cast depends on: queries are always created as
    /// PlannerQueryViewModel and initialized with this host.
    /// </summary>
    internal override BaseQueryViewModel<IPlannerDataClient, PlannerQuery> BuildQueryViewModel(PlannerQuery query, bool isNew)
    {
        var result = new PlannerQueryViewModel();
        result.Initialize(this, query, isNew);
        return result;
    }

    internal override BaseFieldMappingViewModel<IPlannerDataClient, PlannerQuery> BuildFieldMappingViewModel(IBaseFieldMappingViewModelHost<IPlannerDataClient, PlannerQuery> host, string fieldId)
    {
        var result = new PlannerFieldMappingViewModel();
        result.Initialize(host, fieldId);
        return result;
    }
    internal override BaseTopicFieldViewModel<IPlannerDataClient, PlannerQuery> BuidTopicFieldViewModel(IBaseTopicFieldViewModelHost<IPlannerDataClient, PlannerQuery> host, TopicField topicField)
    {
        var result = new PlannerTopicFieldViewModel();
        result.Initialize(host, topicField);
        return result;
    }

    internal override string GetFieldName(string fieldId)
    {
        return PlannerFieldUtilities.GetFieldName(fieldId);
    }

    internal override string GetTopicFieldName(TopicField topicField)
    {
        return RemoteDataUtilities.GetTopicFieldName(topicField);
    }

    /// <summary>
    /// This hook and the two below return null when there is no query, model or options.
    /// </summary>
    private protected override EmjMatchCriteria? GetMatchCriteria()
    {
        return CurrentQuery?.Model?.Options?.MatchCriteria;
    }

    private protected override BaseDateTimeRangeCriteria GetStartDateTimeCriteria()
    {
        return CurrentQuery?.Model?.Options?.StartDateTimeCriteria;
    }

    private protected override BaseDateTimeRangeCriteria GetDueDateTimeCriteria()
    {
        return CurrentQuery?.Model?.Options?.DueDateTimeCriteria;
    }

    /// <summary>
    /// False unless both date filters are enabled; a missing query counts as disabled.
    /// </summary>
    private protected override bool AreBothDateFiltersEnabled()
    {
        return (CurrentQuery?.Model?.StartDateEnabled ?? false) &&
               (CurrentQuery?.Model?.DueDateEnabled ?? false);
    }

    private async Task LoadPlansAsync()
    {
        // The guard lives for the whole load, and using disposes it on every exit path, including
        // exceptions.
        using var guard = MakeAsyncTaskGuard();

        // The three built-in plans are built from the current user and always appear first, before
        // the user's own plans.
        var dynamicPlans = new List<PlannerPlan>()
        {
            PlannerTaskUtilities.BuildAssignedToMePlan(Client.CurrentUser),
            PlannerTaskUtilities.BuildImportantPlan(Client.CurrentUser),
            PlannerTaskUtilities.BuildPlannedPlan(Client.CurrentUser)
        };

        var userPans = Enumerable.Empty<PlannerPlan>();

        // A failed load leaves userPans empty, so the built-in plans are still assigned.
        try
        {
            userPans = await Client.LoadPlansAsync();
        }
        catch (Exception)
        {
            // Exceptions should be reported by view
            // Let's resume the process and show dynamic plans
        }

        // Cloning each plan into PlannerPlanViewModel gives it ViewGroupName for grouping; ToList
        // keeps the projection from rerunning on each enumeration.
        Plans = dynamicPlans.Concat(userPans).Select(p => p.CloneAsJsonObject<PlannerPlan, PlannerPlanViewModel>()).ToList();
    }

    private void BuildGroupByFields()
    {
        // The order here sets GroupSuggestedOrder: bucketId gets 1 and dueDateTime gets 6.
        var supportedGroupByFieldIds = new[]
        {
            "bucketId",
            "assignments",
            "percentComplete",
            "categories",
            "priority",
            "dueDateTime"
        };

        var groupBy = new List<GroupByFieldDescription>();
        var groupWeight = 0;

        foreach (var id in supportedGroupByFieldIds)
        {
            var name = GetGroupByFieldDisplayName(id);

            groupBy.Add(new GroupByFieldDescription
            {
                Id = id,
                Name = name,
                IsGroupSuggested = true,
                GroupSuggestedOrder = ++groupWeight,
                Category = Resources.JiraSuggestedGroupLabel
            });
        }

        // Assigning through the setter reconciles this list into the existing GroupByView source
        // after the first time.
        GroupBy = new ObservableCollection<GroupByFieldDescription>(groupBy);
    }

    /// <summary>
    /// Three ids get dedicated resource labels; every other id falls back to
    /// PlannerFieldUtilities.GetFieldName.
    /// </summary>
    private string GetGroupByFieldDisplayName(string fileId)
    {
        switch (fileId)
        {
            case "percentComplete":
                return Resources.ProgressLabel;
            case "assignments":
                return Resources.AssignedToLabel;
            case "categories":
                return Resources.LabelIsLabel;
            default:
                return PlannerFieldUtilities.GetFieldName(fileId);
        }
    }

    private async Task LoadPreviewTasksAsync()
    {
        // Holds the guard for the whole load; using disposes it on every exit path. Exceptions
        // from the load are left to OnIdle's handler.
        using var guard = MakeAsyncTaskGuard();

        // Passes the default token (CancellationToken.None), so this load cannot be cancelled from
        // here.
        var previewItems = await Client.LoadTasksAsync(CurrentQuery.Model.PlanId, CurrentQuery.Model.Options, default(System.Threading.CancellationToken));
        CurrentQuery.BuildPrieviewSelection(previewItems, false);
    }

    /// <summary>The date range choices of the start and due date filters; the To Do dialog lists them too.</summary>
    internal static List<DateCriteriaItem> BuildDateCriteriaItems()
    {
        // The list order is the display order; Custom comes last and is the value the custom-range
        // flags test for.
        var items = new List<DateCriteriaItem>
        {
            new DateCriteriaItem
            {
                Value = EmjDateTimeCriteria.Today,
                Display = Resources.TodayLabel
            },
            new DateCriteriaItem
            {
                Value = EmjDateTimeCriteria.ThisWeek,
                Display = Resources.ThisWeekLabel
            },
            new DateCriteriaItem
            {
                Value = EmjDateTimeCriteria.NextWeek,
                Display = Resources.NextWeekLabel
            },
            new DateCriteriaItem
            {
                Value = EmjDateTimeCriteria.Next2Weeks,
                Display = Resources.Next2WeeksLabel
            },
            new DateCriteriaItem
            {
                Value = EmjDateTimeCriteria.LastWeek,
                Display = Resources.LastWeekLabel
            },
            new DateCriteriaItem
            {
                Value = EmjDateTimeCriteria.Last2Weeks,
                Display = Resources.Last2WeeksLabel
            },
            new DateCriteriaItem
            {
                Value = EmjDateTimeCriteria.ThisMonth,
                Display = Resources.ThisMonthLabel
            },
            new DateCriteriaItem
            {
                Value = EmjDateTimeCriteria.LastMonth,
                Display = Resources.LastMonthLabel
            },
            new DateCriteriaItem
            {
                Value = EmjDateTimeCriteria.ThisYear,
                Display = Resources.ThisYearLabel
            },
            new DateCriteriaItem
            {
                Value = EmjDateTimeCriteria.NextYear,
                Display = Resources.NextYearLabel
            },
            new DateCriteriaItem
            {
                Value = EmjDateTimeCriteria.LastYear,
                Display = Resources.LastYearLabel
            },
            new DateCriteriaItem
            {
                Value = EmjDateTimeCriteria.Custom,
                Display = Resources.CustomRangeLabel
            }
        };

        return items;
    }
}
