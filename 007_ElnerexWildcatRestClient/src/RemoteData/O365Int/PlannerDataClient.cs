/*
 * Connects the add-in to Planner through the Graph client. It signs in, lets the user build item
 * and send-to queries in dialogs, and turns a query's tasks into topic JSON through
 * PlannerTaskMapping. Every remote call first awaits InitAsync; the async members log and rethrow
 * errors but let cancellations pass unlogged, while the dialog members log failures and answer
 * null or false. Writes go through UploadTaskAsync, which sends only changed fields under the
 * version tags of the loaded task and then reloads it. Plans whose ids are dynamic are built
 * locally and filled from the user's own tasks.
 */
using Elnerex.AddInLibrary;
using Elnerex.IO;
using Elnerex.IO.Utilities;
using Elnerex.UI.WPF.Controls;
using Elnerex.Wildcat.RestClient.Properties;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ControlAppearance = Wpf.Ui.Controls.ControlAppearance;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    ///     Defines the MM add-in Planner client: plans, buckets and tasks with their details over
    ///     Graph, in the shape of the To Do client.
    /// </summary>
    internal class PlannerDataClient : BaseDataClient<PlannerQuery>, IPlannerDataClient
    {
        #region Private fields

        private string m_name;
        /// <summary>
        /// The 64x64 PNG made from the SVG resource is produced on the first read of ImageStream
        /// and then shared; Dispose releases it only if it was created.
        /// </summary>
        private readonly Lazy<Stream> m_bigImageStream = new Lazy<Stream>(
            () => ImageUtilities.SvgToPng(Resources.SvgPlanner, new Size(64, 64)));

        /// <summary>
        /// Graph permission scopes requested at sign-in: reading users, reading and writing tasks,
        /// and reading groups.
        /// </summary>
        static readonly string[] c_scopes = new[] { "User.ReadBasic.All", "User.Read", "Tasks.ReadWrite", "Group.Read.All" };

        #endregion

        #region Construction

        /// <summary>
        /// The public constructors chain here, so the scopes are set before any sign-in.
        /// </summary>
        private PlannerDataClient()
            : base()
        {
            Scopes = c_scopes;
        }

        /// <summary>
        /// Restores a saved client: its token stream, name and queries come from the settings JSON.
        /// </summary>
        public PlannerDataClient(JObject settings)
            : this()
        {
            SetClientSettings(settings);
        }

        public PlannerDataClient(RemoteDataSiteInformation siteInformation)
            : this()
        {
        }

        #endregion

        #region IRemoteDataClient Members

        /// <summary>
        /// Identifies the connection by the Graph base URL and by a site id made of "Planner" and
        /// the account id; ShowLoginUi compares these site ids to refuse a second connection of the
        /// same account.
        /// </summary>
        public override RemoteDataSiteInformation SiteInformation => new RemoteDataSiteInformation
        {
            ConnectionType = EmjRemoteConnectionType.Cloud,
            SiteUri = new Uri(GraphClient.RequestAdapter.BaseUrl),
            SiteId = UriPath.Combine("Planner", Tokens.AccountId)
        };

        public override string Name
        {
            // An explicit name comes first, then the signed-in user's login, then the default
            // Planner name.
            get => m_name ?? CurrentUser?.Login ?? Resources.PlannerName;
            set => m_name = value;
        }

        /// <summary>
        /// The saved state is the token stream, the name as Name answers it (so a fallback name is
        /// saved as an explicit one), and the queries; SetClientSettings reads the same shape back.
        /// </summary>
        public override JObject Settings => BaseDataClientSettings.Serialize(new PlannerDataClientSettings
        {
            TokenStream = Tokens.TokenStream,
            Name = Name,
            Queries = Queries,
        });

        public override Stream ImageStream => m_bigImageStream.Value;

        /// <summary>
        /// Signs in (in a transparent progress window); Planner needs a work or school account, and
        /// one account is connected once.
        /// </summary>
        public override bool ShowLoginUi()
        {
            // Stays false unless the progress window finishes and the client then reports being
            // logged in; cancelled and refused logins also answer false.
            var result = false;
            try
            {
                // Sets the client's synchronization context on this thread before any dialog or
                // async work starts.
                RestSyncronizationContext.SetSynchronizationContext();

                // Runs as the progress window's job. It signs in, then refuses personal accounts,
                // accounts without Planner, and an account that another Planner client already
                // connects; each refusal is an exception.
                async Task Login()
                {
                    await InitAsync().ConfigureAwait(false);

                    if (CredentialType == EmjCredentialType.Personal)
                    {
                        throw new NotSupportedException(Resources.PlannerPersonalAccountError);
                    }
                    if (await IsSupported() == false)
                    {
                        throw new NotSupportedException(Resources.PlannerNotSupportError);
                    }
                    // Site ids carry the account id, so equal ids mean the same account; this
                    // client itself is left out of the check.
                    if (Host.Clients
                            .Where(c => c is IPlannerDataClient && c != this)
                            .Any(c => c.SiteInformation.SiteId == SiteInformation.SiteId))
                    {
                        throw new InvalidOperationException(Resources.ErrorPlannerSiteAlreadyConnected);
                    }
                }

                // Opacity 0 keeps the progress window invisible while it runs the login job
                // modally.
                var progressWindow = new ProgressWindow(Host.HostHWND)
                {
                    ProgressMessage = Resources.WaitLabel,
                    Opacity = 0,
                    Job = Login
                };
                _ = progressWindow.ShowDialog();

                // IsLoggedIn, not the dialog result, decides the answer.
                result = IsLoggedIn;
            }
            catch (OperationCanceledException)
            {
                result = false;
            }
            catch (NotSupportedException nse)
            {
                // Personal accounts and accounts without Planner get an information message with
                // only an OK button, and nothing is logged.
                _ = new PlannerConfirmationWindow(Host.HostHWND)
                {
                    Title = Resources.PlannerName,
                    Message = Resources.PlannerNotSupportedTitle,
                    Details = nse.Message,
                    CancelText = null,
                    ConfirmText = Resources.OkCommand,
                    ConfirmAppearence = ControlAppearance.Info
                }.ShowDialog();
            }
            catch (Exception e)
            {
                // Any other failure is logged and shown as a cancelled authentication.
                LogError(e, nameof(ShowLoginUi));
                ShowErrorWindow(e, Resources.ErrorAuthenticationCancelled);
            }

            return result;
        }

        public override JObject AddQuery()
        {
            // Only a confirmed import dialog yields its query model as JSON; a cancelled dialog, a
            // cancellation or an error answers null.
            JObject json = null;
            try
            {
                RestSyncronizationContext.SetSynchronizationContext();

                var window = new PlannerImportWindow(this);
                if (window.ShowDialog().GetValueOrDefault())
                {
                    json = JObject.FromObject(window.ViewModel.CurrentQuery.Model);
                }
            }
            catch (OperationCanceledException)
            {
            }
            catch (Exception e)
            {
                LogError(e, nameof(AddQuery));
            }

            return json;
        }

        public override JObject EditQuery(JObject queryObject)
        {
            // A null query comes back unchanged.
            if (queryObject == null)
                return queryObject;

            try
            {
                RestSyncronizationContext.SetSynchronizationContext();

                var query = queryObject.ToObject<PlannerQuery>();
                // Cleared before the dialog, so a cancelled dialog, a query type with no case or
                // an error answers null rather than the old query.
                queryObject = null;
                // Items queries reopen the import window and send-to queries the send-to window,
                // each preset with the stored query.
                switch (query.QueryType)
                {
                    case EmjBaseQueryType.Items:
                        var itemsWindow = new PlannerImportWindow(this, query);
                        if (itemsWindow.ShowDialog().GetValueOrDefault())
                        {
                            queryObject = JObject.FromObject(itemsWindow.ViewModel.CurrentQuery.Model);
                        }
                        break;

                    case EmjBaseQueryType.SendTo:
                        var sendToWindow = new PlannerSendToWindow(this, query);
                        if (sendToWindow.ShowDialog().GetValueOrDefault())
                        {
                            queryObject = JObject.FromObject(sendToWindow.ViewModel.CurrentQuery.Model);
                        }
                        break;
                }
            }
            catch (OperationCanceledException)
            {
            }
            catch (Exception e)
            {
                LogError(e, nameof(EditQuery));
            }

            return queryObject;
        }

        /// <summary>
        /// Writes a task topic's editable fields back (bucket, checklist); the topic comes back
        /// translated anew, or true/false without a query.
        /// </summary>
        public override async Task<JToken> EditItemAsync(JObject itemData, JObject queryObject, CancellationToken cancellationToken)
        {
            // When the client can't initialize, null is answered and nothing is written.
            if (!await TryInitAsync(cancellationToken).ConfigureAwait(false))
            {
                return null;
            }

            try
            {
                var itemId = itemData["id"]?.Value<string>() ?? string.Empty;
                // The topic id carries the task id; an id that doesn't parse answers null.
                if (!PlannerTopicUtilities.TryParseTaskTopicId(itemId, out var planId, out var taskId))
                {
                    return null;
                }

                // A missing or non-object query leaves the mapping without field mappings, and the
                // answer is then a plain true or false instead of a topic.
                var query = queryObject?.Type == JTokenType.Object ? queryObject.ToObject<PlannerQuery>() : null;
                // The task is reloaded from Planner, so its current fields and version tags are
                // the base for the change; its plan is the only plan the mapping is given.
                var originalTask = await LoadTaskAsync(taskId, null, cancellationToken).ConfigureAwait(false);
                var plan = await LoadPlanAsync(originalTask.PlanId, null, cancellationToken).ConfigureAwait(false);
                var mapping = new PlannerTaskMapping
                {
                    Client = this,
                    Mappings = query?.Mappings,
                    Plans = EnumerableUtilities.Create(plan),
                };

                // A null translation means nothing can be written, which is answered as false.
                var task = mapping.TranslateToTask(itemData, taskId);
                if (task == null)
                {
                    return new JValue(false);
                }

                // Only fields that differ from originalTask are sent, under its version tags.
                var updatedTask = await UploadTaskAsync(originalTask.PlanId, task, originalTask, cancellationToken).ConfigureAwait(false);
                if (query != null)
                {
                    // Assignees are loaded after the upload because the topic is rebuilt from the
                    // updated task.
                    mapping.Users = await LoadAssigneesAsync(EnumerableUtilities.Create(updatedTask), cancellationToken).ConfigureAwait(false);
                    return mapping.TranslateTask(updatedTask);
                }

                return new JValue(true);
            }
            catch (OperationCanceledException)
            {
                // Cancellation passes through unlogged; every other error is logged and rethrown
                // to the caller.
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(EditItemAsync));
                throw;
            }
        }

        /// <summary>
        /// The query's tasks as a topic tree, grouped (e.g. by bucket) when the query says so.
        /// </summary>
        public override async Task<JToken> RefreshQueryAsync(JObject queryObject, CancellationToken cancellationToken)
        {
            if (!await TryInitAsync(cancellationToken).ConfigureAwait(false))
            {
                return null;
            }
            JObject result = null;

            try
            {
                // Only Items queries have tasks to show; any other query type answers null.
                var query = queryObject.ToObject<PlannerQuery>();
                if (query.QueryType != EmjBaseQueryType.Items)
                {
                    return result;
                }

                List<PlannerTask> tasks;
                // Preview items name specific tasks, each loaded by its id; without them, the
                // plan's tasks are read and checked against the query's options.
                if (query.Options.PreviewItems.Any())
                {
                    tasks = (await ExtremeParallel.Parallel.ConcurrencySelectAsync(
                        query.Options.PreviewItems,
                        item => LoadTaskAsync(item.Id, null, cancellationToken),
                        5,
                        cancellationToken).ConfigureAwait(false)).ToList();
                }
                else
                {
                    tasks = (await LoadTasksAsync(query.PlanId, query.Options, cancellationToken).ConfigureAwait(false)).ToList();
                }

                // Plans cover the query's plan and every task's plan, each loaded once because
                // LoadPlansOfAsync drops empty and repeated ids; users cover every assignee of the
                // tasks.
                var mapping = new PlannerTaskMapping
                {
                    Client = this,
                    Mappings = query.Mappings,
                    Plans = await LoadPlansOfAsync(EnumerableUtilities.Create(query.PlanId).Concat(tasks.Select(t => t.PlanId)), cancellationToken).ConfigureAwait(false),
                    Users = await LoadAssigneesAsync(tasks, cancellationToken).ConfigureAwait(false),
                };
                result = mapping.TranslateQuerty(query);
                // Grouping needs both the flag and a field id; otherwise the tasks become a flat
                // list of subtopics.
                result[RemoteDataConstants.Subtopics] = query.GroupByEnabled && !string.IsNullOrEmpty(query.GroupByFieldId)
                    ? mapping.TranslateTasksGrouped(tasks, query.GroupByFieldId)
                    : mapping.TranslateTasks(tasks);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(RefreshQueryAsync));
                throw;
            }

            return result;
        }

        public override async Task<JToken> RefreshItemAsync(string itemId, JObject queryObject, CancellationToken cancellationToken)
        {
            if (!await TryInitAsync(cancellationToken).ConfigureAwait(false))
            {
                return null;
            }

            try
            {
                if (!PlannerTopicUtilities.TryParseTaskTopicId(itemId, out var planId, out var taskId))
                {
                    return null;
                }

                var query = queryObject.ToObject<PlannerQuery>();
                var task = await LoadTaskAsync(taskId, null, cancellationToken).ConfigureAwait(false);
                // The plan from the topic id and the task's own plan are both given to the
                // mapping; when they are the same, LoadPlansOfAsync loads it only once.
                var mapping = new PlannerTaskMapping
                {
                    Client = this,
                    Mappings = query.Mappings,
                    Plans = await LoadPlansOfAsync(new[] { planId, task.PlanId }, cancellationToken).ConfigureAwait(false),
                    Users = await LoadAssigneesAsync(EnumerableUtilities.Create(task), cancellationToken).ConfigureAwait(false),
                };
                return mapping.TranslateTask(task);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(RefreshItemAsync));
                throw;
            }
        }

        #endregion

        #region SendTo Operations (IRemoteDataSendTo)

        public JObject AddSendToQuery(ITopicReader mainSelectionTopic)
        {
            JObject json = null;
            // Without a selected topic there is nothing to send, so no dialog opens and null is
            // answered.
            if (mainSelectionTopic == null)
            {
                return json;
            }

            try
            {
                RestSyncronizationContext.SetSynchronizationContext();

                var window = new PlannerSendToWindow(this);
                if (window.ShowDialog().GetValueOrDefault())
                {
                    json = JObject.FromObject(window.ViewModel.CurrentQuery.Model);
                }
            }
            catch (OperationCanceledException)
            {
            }
            catch (Exception e)
            {
                LogError(e, nameof(AddSendToQuery));
            }

            return json;
        }

        /// <summary>
        /// Creates a task in the query's plan from the topic, and answers the topic that links to
        /// it.
        /// </summary>
        public async Task<JToken> RefreshSendToQueryAsync(ITopicReader topic, JObject queryObject, CancellationToken cancellationToken)
        {
            if (!await TryInitAsync(cancellationToken).ConfigureAwait(false))
            {
                return null;
            }

            try
            {
                var query = queryObject.ToObject<PlannerQuery>();
                // The query's plan is loaded so that the mapping knows the plan the new task goes
                // into.
                var plan = await LoadPlanAsync(query.PlanId, null, cancellationToken).ConfigureAwait(false);
                var mapping = new PlannerTaskMapping
                {
                    Client = this,
                    Mappings = query.Mappings,
                    Plans = EnumerableUtilities.Create(plan),
                };

                // The empty id makes the task new, so the upload posts it.
                var task = mapping.TranslateToSendTask(topic, string.Empty) ?? new PlannerTask { Id = string.Empty, Title = topic.Text };
                // The query's plan wins over any plan the translation set, and UploadTaskAsync
                // posts the task into this plan.
                task.PlanId = query.PlanId;
                // With no original task, every set field is sent; the new task is loaded back with
                // its tags before its details are patched.
                var createdTask = await UploadTaskAsync(query.PlanId, task, null, cancellationToken).ConfigureAwait(false);

                // Assignees are read from the created task, so assignments the translation added
                // are resolved to users.
                mapping.Users = await LoadAssigneesAsync(EnumerableUtilities.Create(createdTask), cancellationToken).ConfigureAwait(false);
                return mapping.TranslateTask(createdTask);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(RefreshSendToQueryAsync));
                throw;
            }
        }

        #endregion

        #region Support Operations

        /// <summary>
        /// Planner answers for work and school accounts only; 404, 400 and 403 mean it is not there.
        /// </summary>
        public async Task<bool> IsSupported()
        {
            // Only 404, 400 and 403 answer false; other API errors still count as supported, and
            // exceptions of any other type leave the method.
            var res = true;
            try
            {
                await InitAsync().ConfigureAwait(false);
                // Asking for a single plan is enough to see whether the service answers for this
                // account.
                _ = await GraphClient.Me.Planner.Plans.GetAsync(rc => rc.QueryParameters.Top = 1).ConfigureAwait(false);
            }
            catch (Microsoft.Kiota.Abstractions.ApiException ex)
            {
                res = ex.ResponseStatusCode is not 404 and not 400 and not 403;
            }

            return res;
        }

        public async Task<IEnumerable<PlannerGroup>> LoadGroupsMemberOf(BaseRequestOptions options, CancellationToken cancellationToken)
        {
            try
            {
                // With no options, the defaults decide MaxItemCount.
                options ??= new BaseRequestOptions();
                await InitAsync().ConfigureAwait(false);

                var res = new List<PlannerGroup>();
                // The request returns the first page; PageIterator fetches the following pages and
                // stops as soon as the callback returns false.
                var graphResult = await GraphClient.Me.MemberOf.GraphGroup.GetAsync(null, cancellationToken).ConfigureAwait(false);
                await Microsoft.Graph.PageIterator<Microsoft.Graph.Models.Group, Microsoft.Graph.Models.GroupCollectionResponse>
                    .CreatePageIterator(GraphClient, graphResult, g =>
                    {
                        res.Add(new PlannerGroup { Id = g.Id, DisplayName = g.DisplayName, Mail = g.Mail });
                        // The group is added before the check. With MaxItemCount 2, the second
                        // group makes the callback return false, so at most 2 groups come back
                        // whatever the page size; a MaxItemCount of 0 or less still keeps the
                        // first group.
                        return res.Count < options.MaxItemCount;
                    })
                    .IterateAsync(cancellationToken).ConfigureAwait(false);
                return res;
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadGroupsMemberOf));
                throw;
            }
        }

        public async Task<IEnumerable<PlannerUser>> LoadUsersAsync(string groupId, BaseRequestOptions options, CancellationToken cancellationToken)
        {
            try
            {
                options ??= new BaseRequestOptions();
                await InitAsync().ConfigureAwait(false);

                var res = new List<PlannerUser>();
                // Only members that are users come back, through the user-typed members path, and
                // they are capped at MaxItemCount by the same stop rule.
                var graphResult = await GraphClient.Groups[groupId].Members.GraphUser.GetAsync(null, cancellationToken).ConfigureAwait(false);
                await Microsoft.Graph.PageIterator<Microsoft.Graph.Models.User, Microsoft.Graph.Models.UserCollectionResponse>
                    .CreatePageIterator(GraphClient, graphResult, u =>
                    {
                        res.Add(PlannerTaskUtilities.BuildUserFromGraphUser(u));
                        return res.Count < options.MaxItemCount;
                    })
                    .IterateAsync(cancellationToken).ConfigureAwait(false);
                return res;
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadUsersAsync));
                throw;
            }
        }

        public async Task<PlannerUser> LoadUserAsync(string userId, BaseRequestOptions options, CancellationToken cancellationToken)
        {
            try
            {
                await InitAsync().ConfigureAwait(false);
                // One Graph call per user id; the shared builder turns the Graph user into the
                // client's user type.
                var user = await GraphClient.Users[userId].GetAsync(null, cancellationToken).ConfigureAwait(false);
                return PlannerTaskUtilities.BuildUserFromGraphUser(user);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadUserAsync));
                throw;
            }
        }

        /// <summary>
        /// The user's plans, or a group's, each with its details and buckets.
        /// </summary>
        public async Task<IEnumerable<PlannerPlan>> LoadPlansAsync(string groupId, BaseRequestOptions options, CancellationToken cancellationToken)
        {
            try
            {
                options ??= new BaseRequestOptions();
                await InitAsync().ConfigureAwait(false);

                var graphPlans = new List<Microsoft.Graph.Models.PlannerPlan>();
                // An empty group id reads the signed-in user's plans; otherwise the group's plans
                // are read.
                var graphResult = string.IsNullOrEmpty(groupId)
                    ? await GraphClient.Me.Planner.Plans.GetAsync(null, cancellationToken).ConfigureAwait(false)
                    : await GraphClient.Groups[groupId].Planner.Plans.GetAsync(null, cancellationToken).ConfigureAwait(false);
                await Microsoft.Graph.PageIterator<Microsoft.Graph.Models.PlannerPlan, Microsoft.Graph.Models.PlannerPlanCollectionResponse>
                    .CreatePageIterator(GraphClient, graphResult, p =>
                    {
                        graphPlans.Add(p);
                        return graphPlans.Count < options.MaxItemCount;
                    })
                    .IterateAsync(cancellationToken).ConfigureAwait(false);

                var res = new List<PlannerPlan>();
                // Details and buckets cost two more calls per plan, made one plan after another.
                foreach (var plan in graphPlans)
                {
                    res.Add(await BuildPlanAsync(plan, cancellationToken).ConfigureAwait(false));
                }
                return res;
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadPlansAsync));
                throw;
            }
        }

        /// <summary>
        /// A plan with its details and buckets; the dynamic plans are built here.
        /// </summary>
        public async Task<PlannerPlan> LoadPlanAsync(string planId, BaseRequestOptions options, CancellationToken cancellationToken)
        {
            try
            {
                await InitAsync().ConfigureAwait(false);

                // Dynamic plan ids never reach Graph: these plans are built locally for the
                // current user.
                if (PlannerPlanUtilities.IsMyTasksPlan(planId))
                    return PlannerTaskUtilities.BuildMyTasksPlan(CurrentUser);
                if (PlannerPlanUtilities.IsAssignedToMePlan(planId))
                    return PlannerTaskUtilities.BuildAssignedToMePlan(CurrentUser);
                if (PlannerPlanUtilities.IsImportantPlan(planId))
                    return PlannerTaskUtilities.BuildImportantPlan(CurrentUser);
                if (PlannerPlanUtilities.IsPlannedPlan(planId))
                    return PlannerTaskUtilities.BuildPlannedPlan(CurrentUser);

                var plan = await GraphClient.Planner.Plans[planId].GetAsync(null, cancellationToken).ConfigureAwait(false);
                return await BuildPlanAsync(plan, cancellationToken).ConfigureAwait(false);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadPlanAsync));
                throw;
            }
        }

        /// <summary>
        /// The tasks of a plan (of the user's, for the dynamic plans) that pass the query's
        /// options, with their details; Planner has no $filter, so the options are checked here.
        /// </summary>
        public async Task<IEnumerable<PlannerTask>> LoadTasksAsync(string planId, PlannerQueryOptions options, CancellationToken cancellationToken)
        {
            try
            {
                options ??= new PlannerQueryOptions();
                await InitAsync().ConfigureAwait(false);

                // Dynamic plans and an empty plan id read the user's own tasks, which
                // PassDynamicPlan then narrows; any other id reads that plan's tasks.
                var graphResult = string.IsNullOrEmpty(planId) || PlannerPlanUtilities.IsDynamicPlan(planId)
                    ? await GraphClient.Me.Planner.Tasks.GetAsync(null, cancellationToken).ConfigureAwait(false)
                    : await GraphClient.Planner.Plans[planId].Tasks.GetAsync(null, cancellationToken).ConfigureAwait(false);

                var tasks = new List<PlannerTask>();
                await Microsoft.Graph.PageIterator<Microsoft.Graph.Models.PlannerTask, Microsoft.Graph.Models.PlannerTaskCollectionResponse>
                    .CreatePageIterator(GraphClient, graphResult, t =>
                    {
                        // The task is built without details here; LoadTaskDetailsBatchAsync fills
                        // in details only for the kept tasks.
                        var task = PlannerTaskUtilities.BuildTaskFromGraphTask(t, null);
                        if (options.Pass(task) && PassDynamicPlan(planId, task))
                        {
                            tasks.Add(task);
                        }
                        // MaxItemCount counts kept tasks, not read ones, so tasks that are
                        // filtered out don't use up the limit; paging goes on until enough tasks
                        // pass or the pages run out.
                        return tasks.Count < options.MaxItemCount;
                    })
                    .IterateAsync(cancellationToken).ConfigureAwait(false);

                var res = await LoadTaskDetailsBatchAsync(tasks, cancellationToken).ConfigureAwait(false);
                // Tasks of the Planned plan are put in the order SortPlannedTasks gives; the ??
                // keeps a null plan id out of the check.
                if (PlannerPlanUtilities.IsPlannedPlan(planId ?? string.Empty))
                {
                    res = PlannerTaskUtilities.SortPlannedTasks(res).ToList();
                }
                return res;
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadTasksAsync));
                throw;
            }
        }

        public async Task<PlannerTask> LoadTaskAsync(string taskId, BaseRequestOptions options, CancellationToken cancellationToken)
        {
            try
            {
                await InitAsync().ConfigureAwait(false);

                // Two calls: one for the task itself and one for its details, which hold the
                // description and the checklist.
                var task = await GraphClient.Planner.Tasks[taskId].GetAsync(null, cancellationToken).ConfigureAwait(false);
                var details = await GraphClient.Planner.Tasks[taskId].Details.GetAsync(null, cancellationToken).ConfigureAwait(false);
                return PlannerTaskUtilities.BuildTaskFromGraphTask(task, details);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadTaskAsync));
                throw;
            }
        }

        /// <summary>
        /// Creates the task (no id) or writes its changed fields over the original, each part with
        /// its version tag; the details (description, checklist) go separately. Answers the task
        /// as it is then.
        /// </summary>
        public async Task<PlannerTask> UploadTaskAsync(string planId, PlannerTask task, PlannerTask originalTask, CancellationToken cancellationToken)
        {
            try
            {
                await InitAsync().ConfigureAwait(false);

                // Built before the id check; for a new task the original is null, so
                // BuildGraphTask answers every set field and never null.
                var graphTask = BuildGraphTask(task, originalTask);
                var taskId = task.Id;
                if (string.IsNullOrEmpty(taskId))
                {
                    // Creating posts into planId and then reloads the task, so the details patch
                    // below has a version tag to match.
                    graphTask.PlanId = planId;
                    var created = await GraphClient.Planner.Tasks.PostAsync(graphTask, null, cancellationToken).ConfigureAwait(false);
                    taskId = created.Id;
                    originalTask = await LoadTaskAsync(taskId, null, cancellationToken).ConfigureAwait(false);
                }
                else if (graphTask != null)
                {
                    // If-Match carries the loaded tag, so the server refuses the write when the
                    // task has changed since it was loaded; a null graphTask means no change and
                    // sends no request.
                    await GraphClient.Planner.Tasks[taskId].PatchAsync(graphTask,
                        rc => rc.Headers.Add("If-Match", originalTask.TaskETag), cancellationToken).ConfigureAwait(false);
                }

                // Details are compared to the original (the reloaded one for a new task) and
                // patched under their own tag.
                var graphDetails = BuildGraphTaskDetails(task, originalTask);
                if (graphDetails != null)
                {
                    await GraphClient.Planner.Tasks[taskId].Details.PatchAsync(graphDetails,
                        rc => rc.Headers.Add("If-Match", originalTask.DetailsETag), cancellationToken).ConfigureAwait(false);
                }

                // A final reload answers the task with the fields and tags it has after the
                // writes.
                return await LoadTaskAsync(taskId, null, cancellationToken).ConfigureAwait(false);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(UploadTaskAsync));
                throw;
            }
        }

        #endregion

        #region Private methods

        private protected override void Dispose(bool disposing)
        {
            // Only a stream that was created is disposed; reading Value otherwise would create it
            // just to dispose it.
            if (disposing && m_bigImageStream.IsValueCreated)
            {
                m_bigImageStream.Value.Dispose();
            }

            base.Dispose(disposing);
        }

        private void SetClientSettings(JObject jsonSettings)
        {
            try
            {
                // A failure is logged and the constructor still completes; settings assigned
                // before the failure stay in place.
                var value = BaseDataClientSettings.Deserialize<PlannerDataClientSettings>(jsonSettings);
                Tokens.TokenStream = value.TokenStream;
                Name = value.Name;
                Queries = value.Queries;
            }
            catch (Exception e)
            {
                LogError(e, nameof(SetClientSettings));
            }
        }

        private async Task<PlannerPlan> BuildPlanAsync(Microsoft.Graph.Models.PlannerPlan plan, CancellationToken cancellationToken)
        {
            // Two more reads per plan, for details and buckets; a missing bucket list passes null
            // to the builder.
            var details = await GraphClient.Planner.Plans[plan.Id].Details.GetAsync(null, cancellationToken).ConfigureAwait(false);
            var buckets = await GraphClient.Planner.Plans[plan.Id].Buckets.GetAsync(null, cancellationToken).ConfigureAwait(false);
            return PlannerTaskUtilities.BuildPlanFromGraphPlan(plan, details, buckets?.Value, CurrentUser);
        }

        private async Task<IEnumerable<PlannerPlan>> LoadPlansOfAsync(IEnumerable<string> planIds, CancellationToken cancellationToken)
        {
            var plans = new List<PlannerPlan>();
            // Empty and repeated ids are dropped, so each plan is loaded only once.
            foreach (var planId in planIds.Where(id => !string.IsNullOrEmpty(id)).Distinct())
            {
                plans.Add(await LoadPlanAsync(planId, null, cancellationToken).ConfigureAwait(false));
            }
            return plans;
        }

        private async Task<IEnumerable<PlannerUser>> LoadAssigneesAsync(IEnumerable<PlannerTask> tasks, CancellationToken cancellationToken)
        {
            var users = new List<PlannerUser>();
            // Each distinct assignee is read with its own call, one after another; tasks without
            // assignments add no users.
            foreach (var userId in tasks.SelectMany(t => t.Assignments ?? Enumerable.Empty<string>()).Distinct())
            {
                users.Add(await LoadUserAsync(userId, null, cancellationToken).ConfigureAwait(false));
            }
            return users;
        }

        /// <summary>
        /// The details of the tasks in $batch requests of 20; a task whose details can't be read
        /// keeps none.
        /// </summary>
        private async Task<List<PlannerTask>> LoadTaskDetailsBatchAsync(List<PlannerTask> tasks, CancellationToken cancellationToken)
        {
            var res = new List<PlannerTask>(tasks.Count);
            // Chunks of 20 match the size given to the batch collection; for example, 45 tasks
            // make batches of 20, 20 and 5.
            for (var start = 0; start < tasks.Count; start += 20)
            {
                var batch = tasks.Skip(start).Take(20).ToList();
                var batchRequestContent = new Microsoft.Graph.BatchRequestContentCollection(GraphClient, 20);
                // Step ids are kept in task order, so the i-th id belongs to the i-th task of the
                // chunk.
                var requestIds = new List<string>();
                foreach (var task in batch)
                {
                    requestIds.Add(await batchRequestContent.AddBatchRequestStepAsync(
                        GraphClient.Planner.Tasks[task.Id].Details.ToGetRequestInformation()).ConfigureAwait(false));
                }

                // One POST per chunk; a failure of the whole batch is not caught here and leaves
                // the method.
                var batchResponse = await GraphClient.Batch.PostAsync(batchRequestContent, cancellationToken).ConfigureAwait(false);
                for (var i = 0; i < batch.Count; i++)
                {
                    var task = batch[i];
                    try
                    {
                        var details = await batchResponse.GetResponseByIdAsync<Microsoft.Graph.Models.PlannerTaskDetails>(requestIds[i]).ConfigureAwait(false);
                        // A blank Graph task paired with the details lets the shared builder parse
                        // them; only the detail fields are copied, so the task keeps its own
                        // fields.
                        var withDetails = PlannerTaskUtilities.BuildTaskFromGraphTask(
                            new Microsoft.Graph.Models.PlannerTask(), details);
                        task.Description = withDetails.Description;
                        task.CheckItems = withDetails.CheckItems;
                        task.DetailsETag = withDetails.DetailsETag;
                    }
                    catch (Exception)
                    {
                        // The task is kept without its details.
                    }
                    // Every task is kept, with or without details, so the result has the input's
                    // count and order.
                    res.Add(task);
                }
            }
            return res;
        }

        /// <summary>
        /// The dynamic plans' rules: Assigned to me holds the user's assignments, Important the
        /// urgent and important tasks, Planned the tasks with a date.
        /// </summary>
        private bool PassDynamicPlan(string planId, PlannerTask task)
        {
            // An empty id or My tasks passes every task, and so does an id that is none of the
            // dynamic plans.
            if (string.IsNullOrEmpty(planId) || PlannerPlanUtilities.IsMyTasksPlan(planId))
                return true;
            // Reads CurrentUser.Id, so a signed-in user is needed.
            if (PlannerPlanUtilities.IsAssignedToMePlan(planId))
                return task.Assignments?.Contains(CurrentUser.Id) == true;
            if (PlannerPlanUtilities.IsImportantPlan(planId))
                return task.Priority == EmjPlannerPriority.Urgent || task.Priority == EmjPlannerPriority.Important;
            if (PlannerPlanUtilities.IsPlannedPlan(planId))
                return task.StartDateTime.HasValue || task.DueDateTime.HasValue;
            return true;
        }

        /// <summary>
        /// The task's own fields that are set (and differ from the original); null when none.
        /// </summary>
        private static Microsoft.Graph.Models.PlannerTask BuildGraphTask(PlannerTask task, PlannerTask original)
        {
            var any = false;
            var graphTask = new Microsoft.Graph.Models.PlannerTask();

            // Each field is sent only when it is set and differs from the original; with no
            // original, every set field counts. A null field means no change.
            if (task.Title != null && task.Title != original?.Title)
            {
                any = true;
                graphTask.Title = task.Title;
            }
            if (task.BucketId != null && task.BucketId != original?.BucketId)
            {
                any = true;
                graphTask.BucketId = task.BucketId;
            }
            // GetPriorityNumber turns the priority enum into the number that Planner stores.
            if (task.Priority.HasValue && task.Priority != original?.Priority)
            {
                any = true;
                graphTask.Priority = PlannerTaskUtilities.GetPriorityNumber(task.Priority);
            }
            if (task.PercentComplete.HasValue && task.PercentComplete != original?.PercentComplete)
            {
                any = true;
                graphTask.PercentComplete = task.PercentComplete;
            }
            if (task.StartDateTime.HasValue && task.StartDateTime != original?.StartDateTime)
            {
                any = true;
                // A default date means the date was cleared: null is sent.
                if (task.StartDateTime.Value != default)
                    graphTask.StartDateTime = task.StartDateTime;
                else
                    graphTask.AdditionalData["startDateTime"] = null;
            }
            // Same rule as the start date: a default value clears the due date by sending null.
            if (task.DueDateTime.HasValue && task.DueDateTime != original?.DueDateTime)
            {
                any = true;
                if (task.DueDateTime.Value != default)
                    graphTask.DueDateTime = task.DueDateTime;
                else
                    graphTask.AdditionalData["dueDateTime"] = null;
            }
            // Assignments are sent as a diff: new user ids get an entry with a fixed order hint,
            // and removed ones a null entry. For example, original {a, b} and task {b, c} send c
            // as added and a as null.
            if (task.Assignments != null)
            {
                var assignments = new Microsoft.Graph.Models.PlannerAssignments();
                foreach (var userId in task.Assignments.Except(original?.Assignments ?? Enumerable.Empty<string>()))
                    assignments.AdditionalData[userId] = new Microsoft.Graph.Models.PlannerAssignment { OrderHint = " !" };
                foreach (var userId in (original?.Assignments ?? Enumerable.Empty<string>()).Except(task.Assignments))
                    assignments.AdditionalData[userId] = null;
                if (assignments.AdditionalData.Any())
                {
                    any = true;
                    graphTask.Assignments = assignments;
                }
            }
            // Categories are diffed the same way, keyed by the enum member name; for example,
            // previous {1, 2} and task {2, 3} send 3 as true and 1 as false.
            if (task.AppliedCategories != null)
            {
                var categories = new Microsoft.Graph.Models.PlannerAppliedCategories();
                var previous = original?.AppliedCategories ?? Enumerable.Empty<EmjPlannerCategory>();
                foreach (var category in task.AppliedCategories.Except(previous))
                    categories.AdditionalData[EnumUtilities.GetMemberName(category)] = true;
                foreach (var category in previous.Except(task.AppliedCategories))
                    categories.AdditionalData[EnumUtilities.GetMemberName(category)] = false;
                if (categories.AdditionalData.Any())
                {
                    any = true;
                    graphTask.AppliedCategories = categories;
                }
            }

            // An existing task with no change gives null, so no PATCH is sent; a new task always
            // gets the object.
            return any || original == null ? graphTask : null;
        }

        /// <summary>
        /// The description and checklist changes of the task; null when none.
        /// </summary>
        private static Microsoft.Graph.Models.PlannerTaskDetails BuildGraphTaskDetails(PlannerTask task, PlannerTask original)
        {
            var any = false;
            var details = new Microsoft.Graph.Models.PlannerTaskDetails();

            if (task.Description != null && task.Description != original?.Description)
            {
                any = true;
                details.Description = task.Description;
            }
            // Check items that already match the original by id, title and state are skipped; a
            // null title or state in the topic means "as before". Items without an id get a new
            // GUID key, so they are added.
            if (task.CheckItems != null)
            {
                var checklist = new Microsoft.Graph.Models.PlannerChecklistItems();
                foreach (var checkItem in task.CheckItems)
                {
                    var previous = original?.CheckItems?.FirstOrDefault(c => c.Id == checkItem.Id);
                    // For example, a previous item "Call", unchecked, and an incoming item with
                    // the same id, a null title and IsChecked true: the title falls back, the
                    // state differs, so the item is sent with the title "Call" and checked.
                    if (previous != null && previous.Title == (checkItem.Title ?? previous.Title) && previous.IsChecked == (checkItem.IsChecked ?? previous.IsChecked))
                        continue;
                    checklist.AdditionalData[string.IsNullOrEmpty(checkItem.Id) ? Guid.NewGuid().ToString() : checkItem.Id] =
                        new Microsoft.Graph.Models.PlannerChecklistItem
                        {
                            Title = checkItem.Title ?? previous?.Title,
                            IsChecked = checkItem.IsChecked,
                        };
                }
                if (checklist.AdditionalData.Any())
                {
                    any = true;
                    details.Checklist = checklist;
                }
            }

            // With no description or checklist change, null is answered and UploadTaskAsync skips
            // the details request.
            return any ? details : null;
        }

        private void ShowErrorWindow(Exception e, string message)
        {
            // Shows the error's message as the details under the given message, with only an OK
            // button.
            _ = new PlannerConfirmationWindow(Host.HostHWND)
            {
                Message = message,
                Title = Resources.PlannerName,
                Details = e.Message,
                CancelText = null,
                ConfirmText = Resources.OkCommand,
                ConfirmAppearence = ControlAppearance.Primary
            }.ShowDialog();
        }

        #endregion
    }
}
