using Elnerex.AddInLibrary;
using Elnerex.IO;
using Elnerex.IO.Utilities;
using Elnerex.RemoteData;
using Elnerex.UI.WPF.Controls;
using Elnerex.Wildcat.RestClient.Properties;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Wpf.Ui.Controls;
using ControlAppearance = Wpf.Ui.Controls.ControlAppearance;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    ///     Defines the MM add-in Todo client.
    /// </summary>
    internal class TodoDataClient : BaseDataClient<TodoQuery>, ITodoDataClient
    {
        #region Private fields

        private string m_name;
        private readonly Lazy<Stream> m_bigImageStream = new Lazy<Stream>(
            () => ImageUtilities.SvgToPng(Resources.SvgTodo, new Size(64, 64)));

        #endregion

        #region Construction

        static readonly string[] c_scopes = new[] { "User.ReadBasic.All", "User.Read", "Tasks.ReadWrite" };

        private TodoDataClient()
            : base()
        {
            Scopes = c_scopes;
        }

        public TodoDataClient(JObject settings)
            : this()
        {
            SetClientSettings(settings);
        }

        public TodoDataClient(RemoteDataSiteInformation siteInformation)
            : this()
        {
        }

        #endregion

        #region IRemoteDataClient Members

        /// <summary>
        ///     Indicates whether the client is live (remote connected, logged in) .
        /// </summary>
        public override RemoteDataSiteInformation SiteInformation => GetSiteInformation();

        /// <summary>
        ///     Gets or sets the client name.
        /// </summary>
        /// <value>This is used to distinguish the client in the UI when multiple clients are configured for the same remote connection.</value>
        public override string Name
        {
            // Without a set name the signed-in login is shown, then the resource name when nobody
            // is signed in.
            get => m_name ?? CurrentUser?.Login ?? Resources.TodoName;
            set => m_name = value;
        }

        /// <summary>
        ///     Gets the client settings.
        /// </summary>
        public override JObject Settings => GetClientSettings();

        public override Stream ImageStream => m_bigImageStream.Value;

        // Start of the login process.
        public override bool ShowLoginUi()
        {
            var result = false;
            try
            {
                RestSyncronizationContext.SetSynchronizationContext();

                async Task Login()
                {
                    await InitAsync().ConfigureAwait(false);

                    if (await IsSupported() == false)
                    {
                        throw new NotSupportedException(Resources.TodoNotSupportError);
                    }

                    // Block attempt to log into the same site twice
                    if (Host.Clients
                            .Where(c => c is ITodoDataClient && c != this)
                            .Cast<ITodoDataClient>()
                            .Any(c => c.SiteInformation.SiteId == SiteInformation.SiteId))
                    {
                        throw new InvalidOperationException(Resources.ErrorTodoSiteAlreadyConnected);
                    }
                }

                // The window is fully transparent and runs the login job modally, so only the
                // sign-in prompt is seen.
                var progressWindow = new ProgressWindow(Host.HostHWND)
                {
                    ProgressMessage = Resources.WaitLabel,
                    Opacity = 0,
                    Job = Login
                };
                _ = progressWindow.ShowDialog();

                // Success is read from IsLoggedIn after the dialog, not from the job, so a closed
                // dialog yields false.
                result = IsLoggedIn;
            }
            catch (OperationCanceledException)
            {
                result = false;
            }
            catch (NotSupportedException nse)
            {
                // The unsupported message has only a confirm button, because CancelText is null.
                _ = new TodoConfirmationWindow(default)
                {
                    Title = Resources.TodoName,
                    Message = Resources.TodoNotSupportedTitle,
                    Details = nse.Message,
                    CancelText = null,
                    ConfirmText = Resources.OkCommand,
                    ConfirmAppearence = ControlAppearance.Info
                }.ShowDialog();
            }
            catch (Exception e)
            {
                LogError(e, nameof(ShowLoginUi));
                ShowErrorWindow(e, Resources.ErrorAuthenticationCancelled);
            }

            return result;
        }

        // Used to create a query based on user selections in a join window
        public override JObject AddQuery()
        {
            JObject json = null;
            try
            {
                RestSyncronizationContext.SetSynchronizationContext();

                var window = new TodoImportWindow(this);
                if (window.ShowDialog().GetValueOrDefault())
                {
                    json = JObject.FromObject(window.ViewModel.CurrentQuery.Model);
                }
            }
            catch (OperationCanceledException)
            {
                // Silently ignore cancelation.
            }
            catch (Exception e)
            {
                LogError(e, nameof(AddQuery));
            }

            return json;
        }

        // Re-configures query based on user selections in a join window
        public override JObject EditQuery(JObject queryObject)
        {
            if (queryObject == null)
                return queryObject;

            try
            {
                RestSyncronizationContext.SetSynchronizationContext();

                // queryObject is cleared so a cancelled or failed dialog returns null, not the old
                // query.
                var query = queryObject.ToObject<TodoQuery>();
                queryObject = null;
                // Query types other than Items and SendTo open no dialog and return null.
                switch (query.QueryType)
                {
                    case EmjBaseQueryType.Items:
                        var itemsWindow = new TodoImportWindow(this, query);
                        if (itemsWindow.ShowDialog().GetValueOrDefault())
                        {
                            query = itemsWindow.ViewModel.CurrentQuery.Model;
                            queryObject = JObject.FromObject(query);
                        }
                        break;

                    case EmjBaseQueryType.SendTo:
                        var sendToWindow = new TodoSendToWindow(this, query);
                        if (sendToWindow.ShowDialog().GetValueOrDefault())
                        {
                            query = sendToWindow.ViewModel.CurrentQuery.Model;
                            queryObject = JObject.FromObject(query);
                        }
                        break;
                }
            }
            catch (OperationCanceledException)
            {
                // Silently ignore cancelation.
            }
            catch (Exception e)
            {
                LogError(e, nameof(EditQuery));
            }

            return queryObject;
        }

        // Used to push topic changes back to remote data source.
        public override async Task<JToken> EditItemAsync(JObject itemData, JObject queryObject, CancellationToken cancellationToken)
        {
            // A failed start returns null instead of throwing, so the caller sees the item as
            // untouched.
            if (!await TryInitAsync(cancellationToken).ConfigureAwait(false))
            {
                return null;
            }

            try
            {
                // Parse item type from topic ID prefix
                var itemId = itemData["id"]?.Value<string>() ?? string.Empty;

                // Try to parse as a task topic
                if (TodoTopicUtilities.TryParseTaskTopicId(itemId, out var taskListId, out var taskId))
                {
                    return await EditTaskItemAsync(itemData, queryObject, taskListId, taskId, cancellationToken);
                }

                // Try to parse as a checkItem subtopic
                if (TodoTopicUtilities.TryParseCheckItemTopicId(itemId, out taskListId, out taskId, out var checkItemId))
                {
                    return await EditCheckItemSubtopicAsync(itemData, queryObject, taskListId, taskId, checkItemId, cancellationToken);
                }


                return null;
            }
            catch (OperationCanceledException)
            {
                // Re-throw cancellation so it is handled appropriately by base handler
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(EditItemAsync));
                throw;
            }
        }

        private async Task<JToken> EditTaskItemAsync(JObject itemData, JObject queryObject, string taskListId, string taskId, CancellationToken cancellationToken)
        {
            // Build sendTo mapping from query options
            var query = queryObject?.Type == JTokenType.Object
                ? queryObject.ToObject<TodoQuery>()
                : null;

            // Refresh the task and check items before upload modified
            var taskList = await LoadTaskListAsync(taskListId, null, cancellationToken);

            var mapping = new TodoTaskMapping
            {
                Client = this,
                Mappings = query?.Mappings,
                TaskLists = EnumerableUtilities.Create(taskList)
            };

            var taskData = mapping.TranslateToTask(itemData, taskId);

            // Check if item should be deleted
            if (taskData == null)
            {
                return new JValue(false);
            }

            // Ensure CheckItems is initialized
            if (taskData.CheckItems == null)
            {
                // An empty sequence lets the sequential upload below run with no items instead of
                // failing on null.
                taskData.CheckItems = Enumerable.Empty<TodoCheckItem>();
            }

            // Upload task and check items
            var updatedTask = (await UploadTaskAsync(taskListId, taskData.Task, cancellationToken).ConfigureAwait(false));
            // Upload check items sequentially to prevent Graph.Batch not supporting directory scope
            var updatedCheckItems = (await ExtremeParallel.Parallel.SequenceSelectAsync(
                    taskData.CheckItems,
                    checkItem => UploadCheckItemAsync(taskListId, taskId, checkItem, cancellationToken),
                    cancellationToken)
                .ConfigureAwait(false));
            taskData.Task = updatedTask;
            taskData.CheckItems = updatedCheckItems;

            // Return updated topic
            if (query != null)
            {
                return mapping.TranslateTask(taskData);
            }

            return new JValue(true);
        }

        private async Task<JToken> EditCheckItemSubtopicAsync(JObject itemData, JObject queryObject, string taskListId, string taskId, string checkItemId, CancellationToken cancellationToken)
        {
            // Build mapping from query options
            var query = queryObject?.Type == JTokenType.Object
                ? queryObject.ToObject<TodoQuery>()
                : null;

            var displayName = ExtractDisplayNameFromItemData(itemData);
            // A topic with no text gives no name to write, so nothing is uploaded and false is
            // returned.
            if (string.IsNullOrEmpty(displayName))
            {
                return new JValue(false);
            }

            // Get current check item state and do opposite

            var checkItem = await LoadCheckItemAsync(taskListId, taskId, checkItemId, null, cancellationToken);
            if (checkItem == null)
            {
                return new JValue(false);
            }

            var updatedCheckItem = new TodoCheckItem
            {
                Id = checkItemId,
                DisplayName = displayName,
                IsChecked = !checkItem.IsChecked.GetValueOrDefault()
            };

            var uploadedCheckItem = await UploadCheckItemAsync(taskListId, taskId, updatedCheckItem, cancellationToken).ConfigureAwait(false);
            if (uploadedCheckItem == null)
            {
                return new JValue(false);
            }

            // Refresh the task and checkitem before returning translated result
            var task = await LoadTaskAsync(taskListId, taskId, null, cancellationToken);
            if (task == null)
            {
                return new JValue(false);
            }
            var taskList = await LoadTaskListAsync(taskListId, null, cancellationToken);

            var mapping = new TodoTaskMapping
            {
                Client = this,
                Mappings = query?.Mappings,
                TaskLists = EnumerableUtilities.Create(taskList)
            };
            // Only the parent topic id is given, built from the list and task ids, so the subtopic
            // can link to its parent task topic.
            var taskTopicReader = new JObject
            {
                ["id"] = TodoTopicUtilities.BuildTaskTopicId(taskListId, taskId)
            };
            return mapping.TranslateCheckItemAsSubtopic(task, uploadedCheckItem, taskTopicReader);
        }

        // Have to jump through hoops to extract displayName from item data.
        private static string ExtractDisplayNameFromItemData(JObject itemData)
        {
            // The name is the first value of the first text entry; any missing or empty level
            // gives an empty string, never null.
            var textArray = itemData["text"] as JArray;
            if (textArray == null || !textArray.Any())
            {
                return string.Empty;
            }
            var labelObject = textArray[0] as JObject;
            var valuesArray = labelObject?["values"] as JArray;
            if (valuesArray == null || !valuesArray.Any())
            {
                return string.Empty;
            }

            // Extract display name from first value in the array
            return valuesArray[0]?.Value<string>() ?? string.Empty;
        }

        // Methods to complete search query and get results

        private async Task<List<IEnumerable<TodoCheckItem>>> LoadCheckItemsBatchAsync(List<TodoTaskData> todoData, CancellationToken cancellationToken)
        {
            var result = new List<IEnumerable<TodoCheckItem>>(todoData.Count);
            // Returning before InitAsync avoids an empty batch post when there are no tasks.
            if (todoData.Count == 0)
                return result;

            await InitAsync().ConfigureAwait(false);

            // All check-item requests go into one collection; with more tasks than one batch
            // allows, the collection is expected to split them into several batch posts.
            var batchRequestContent = new Microsoft.Graph.BatchRequestContentCollection(this.GraphClient, 20);
            var requestIds = new List<string>();

            foreach (var task in todoData)
            {
                var checkItemsRequestInfo = GraphClient.Me.Todo.Lists[task.Task.TaskListId].Tasks[task.Task.Id].ChecklistItems.ToGetRequestInformation();
                var requestId = await batchRequestContent.AddBatchRequestStepAsync(checkItemsRequestInfo);
                requestIds.Add(requestId);
            }

            var batchResponse = await GraphClient.Batch.PostAsync(batchRequestContent, cancellationToken).ConfigureAwait(false);
            foreach (var requestId in requestIds)
            {
                try
                {
                    var checkItemsResponse = await batchResponse.GetResponseByIdAsync<Microsoft.Graph.Models.ChecklistItemCollectionResponse>(
                        requestId).ConfigureAwait(false);

                    var checkItems = checkItemsResponse?.Value?
                        .Select(TodoTaskUtilities.BuildCheckItemFromGraphCheckItem)
                        .ToList() ?? new List<TodoCheckItem>();

                    result.Add(checkItems);
                }
                catch (Exception)
                {
                    result.Add(new List<TodoCheckItem>());
                }
            }

            return result;
        }

        public override async Task<JToken> RefreshQueryAsync(JObject queryObject, CancellationToken cancellationToken)
        {
            if (!await TryInitAsync(cancellationToken).ConfigureAwait(false))
            {
                return null;
            }
            JToken result = null;

            try
            {
                var query = queryObject.ToObject<TodoQuery>();
                if (query.QueryType != EmjBaseQueryType.Items)
                {
                    return result;
                }

                var taskLists = Enumerable.Empty<TodoTaskList>();
                var todoData = Enumerable.Empty<TodoTaskData>();

                // Check for preview items - if present, use them directly instead of searching
                if (query.Options.PreviewItems.Any())
                {
                    // Convert preview items directly to TodoTaskData with lazy loading
                    async Task<TodoTaskData> ProcessPreviewItem(TodoPreviewTask previewItem)
                    {
                        var task = await LoadTaskAsync(previewItem.TaskListId, previewItem.Id, null, cancellationToken);
                        return new TodoTaskData
                        {
                            Task = task
                        };
                    }

                    // Concurrency at 5 for to-do
                    // System limits are more important than optimizing performance.
                    var previewTodoData = await ExtremeParallel.Parallel.ConcurrencySelectAsync(
                        query.Options.PreviewItems,
                        ProcessPreviewItem,
                        5,
                        cancellationToken).ConfigureAwait(false);
                    todoData = previewTodoData.ToList();

                    // Note: We don't add all task lists for preview items as it's more efficient to load
                    // only the specific task lists referenced by the preview items on-demand

                }
                else
                {
                    var tasks = new List<TodoTask>(await LoadTasksAsync(query.TaskListId, query.Options, cancellationToken));

                    todoData = tasks.Select(task => new TodoTaskData { Task = task }).ToList();
                }

                // Optimize task list loading: batch for real lists, direct builders for dynamic ones
                var taskListIds = EnumerableUtilities.Create(query.TaskListId).Concat(todoData.Select(t => t.Task.TaskListId)).Distinct().ToList();

                var result1 = await LoadTaskListsOptimizedAsync(taskListIds, cancellationToken).ConfigureAwait(false);
                taskLists = result1.ToList();

                // Check if checkListItems mapping exists and load check items accordingly
                if (query.Mappings.Any(m => m.FieldId == "checkListItems"))
                {
                    var todoDataList = todoData.ToList();
                    var checkItemsCollection = await LoadCheckItemsBatchAsync(todoDataList, cancellationToken).ConfigureAwait(false);

                    // Update each TodoTaskData with its corresponding check items
                    for (int i = 0; i < todoDataList.Count; i++)
                    {
                        // checkItemsCollection has exactly one entry per task in the same order,
                        // so the index pairs each task with its own check items.
                        todoDataList[i].CheckItems = checkItemsCollection[i];
                    }

                    todoData = todoDataList;
                }

                var mapping = new TodoTaskMapping
                {
                    Client = this,
                    Mappings = query.Mappings,
                    TaskLists = taskLists
                };
                result = mapping.TranslateQuery(query);
                result["subtopics"] = mapping.TranslateTasks(todoData);
            }
            catch (OperationCanceledException)
            {
                // Re-throw cancellation so it is handled appropriately by base handler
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
            JToken topicItemObject = null;

            try
            {
                var query = queryObject.ToObject<TodoQuery>();

                var taskListId = string.Empty;
                var taskId = string.Empty;
                var checkItemId = string.Empty;

                if (TodoTopicUtilities.TryParseTaskTopicId(itemId, out taskListId, out taskId))
                {
                    // Create a "batch" of multiple info requests to significantly speed up item refresh time.
                    var todoData = new TodoTaskData();
                    // Optimized task list loading: dynamic lists use direct builders, real lists use batch API
                    var todoTaskListTask = LoadTaskListsOptimizedAsync(new[] { taskListId }, cancellationToken);
                    var todoTaskTask = LoadTaskAsync(taskListId, taskId, null, cancellationToken);
                    var taskLists = await todoTaskListTask.ConfigureAwait(false);
                    var todoTask = await todoTaskTask.ConfigureAwait(false);
                    // Optimized: Extract TodoTaskList from the optimized results
                    var taskList = taskLists.FirstOrDefault();
                    todoData.Task = todoTask;
                    // add check items only if subtopics are mapped
                    if (query.Mappings.Any(m => m.FieldId == "checkListItems"))
                    {
                        var checkItemsTask = LoadCheckItemsAsync(taskListId, taskId, null, cancellationToken).ConfigureAwait(false);
                        var checkItems = await checkItemsTask;
                        todoData.CheckItems = checkItems;
                    }

                    var mapping = new TodoTaskMapping
                    {
                        Client = this,
                        Mappings = query.Mappings,
                        TaskLists = EnumerableUtilities.Create(taskList)
                    };
                    topicItemObject = mapping.TranslateTask(todoData);

                    // Check if subtopics are mapped returned topic - if so add translated check items
                    var subtopicMapping = query.Mappings?.FirstOrDefault(m => m.FieldId == "checkListItems");
                    // Check items become subtopics only when their mapping targets subtopics and
                    // they were loaded above.
                    if (subtopicMapping?.TopicField == TopicField.Subtopics && todoData.CheckItems != null)
                    {
                        var subtopicArray = new JArray();

                        foreach (var checkItem in todoData.CheckItems)
                        {
                            var subtopic = mapping.TranslateCheckItemAsSubtopic(todoData.Task, checkItem, (JObject)topicItemObject);
                            if (subtopic != null)
                            {
                                subtopicArray.Add(subtopic);
                            }
                        }

                        // The subtopics key is set only when at least one check item translated,
                        // so a task with none keeps its topic without an empty array.
                        if (subtopicArray.Count > 0)
                        {
                            ((JObject)topicItemObject)["subtopics"] = subtopicArray;
                        }
                    }
                }
                else if (TodoTopicUtilities.TryParseCheckItemTopicId(itemId, out taskListId, out taskId, out checkItemId))
                {
                    // Handle checkItem subtopic refresh - need parent task query options and mappings
                    var checkItemQuery = queryObject?.Type == JTokenType.Object
                        ? queryObject.ToObject<TodoQuery>()
                        : null;
                    // Without a query object no mapping exists, so a check-item refresh returns
                    // null.
                    if (checkItemQuery != null)
                    {
                        var taskListCheckItem = await LoadTaskListAsync(taskListId, null, cancellationToken);
                        var taskCheckItem = await LoadTaskAsync(taskListId, taskId, null, cancellationToken);
                        var checkItemResult = await LoadCheckItemAsync(taskListId, taskId, checkItemId, null, cancellationToken);
                        if (checkItemResult != null && taskCheckItem != null)
                        {
                            var mappingCheckItem = new TodoTaskMapping
                            {
                                Client = this,
                                Mappings = checkItemQuery.Mappings,
                                TaskLists = EnumerableUtilities.Create(taskListCheckItem)
                            };
                            // The parent task topic is built from the task itself, since the
                            // caller only passes the check-item id.
                            var taskTopicReaderCheckItem = mappingCheckItem.TranslateTask(taskCheckItem);
                            topicItemObject = mappingCheckItem.TranslateCheckItemAsSubtopic(taskCheckItem, checkItemResult, taskTopicReaderCheckItem);
                        }
                    }
                }
            }
            catch (OperationCanceledException)
            {
                // Re-throw cancellation so it is handled appropriately by base handler
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(RefreshItemAsync));
                throw;
            }

            return topicItemObject;
        }

        #endregion

        #region SendTo Operations (IRemoteDataSendTo)

        public JObject AddSendToQuery(ITopicReader mainSelectionTopic)
        {
            JObject json = null;
            // The token is never cancelled; this path is run only by the dialog.
            var cancellationToken = CancellationToken.None;

            if (mainSelectionTopic == null)
            {
                return json;
            }

            try
            {
                RestSyncronizationContext.SetSynchronizationContext();

                var window = new TodoSendToWindow(this);
                if (window.ShowDialog().GetValueOrDefault())
                {
                    json = JObject.FromObject(window.ViewModel.CurrentQuery.Model);
                }
            }
            catch (OperationCanceledException)
            {
                // Silently ignore cancelation.
            }
            catch (Exception e)
            {
                LogError(e, nameof(AddSendToQuery));
            }

            return json;
        }

        public async Task<JToken> RefreshSendToQueryAsync(ITopicReader topic, JObject queryObject, CancellationToken cancellationToken)
        {
            if (!await TryInitAsync(cancellationToken).ConfigureAwait(false))
            {
                return null;
            }
            JToken resultObject = null;

            try
            {
                var sendToQuery = queryObject.ToObject<TodoQuery>();

                // Use optimized method to load task list - dynamic lists use direct builders, real lists use batch API
                var taskListBatch = await LoadTaskListsOptimizedAsync(new[] { sendToQuery.TaskListId }, cancellationToken).ConfigureAwait(false);
                var targetTaskList = taskListBatch.FirstOrDefault();
                var sendToMapping = new TodoTaskMapping
                {
                    Client = this,
                    Mappings = sendToQuery.Mappings,
                    TaskLists = EnumerableUtilities.Create(targetTaskList)
                };
                // The empty string passed as the task id makes the translated task new, so
                // UploadTaskAsync posts it instead of patching.
                var newTaskData = sendToMapping.TranslateToSendTask(topic, sendToQuery.TaskListId, string.Empty);

                // Create the task using the mapped data
                var createdTask = await UploadTaskAsync(newTaskData.Task.TaskListId, newTaskData.Task, cancellationToken);

                // Upload check items sequentially if any were created
                if (newTaskData.CheckItems != null && newTaskData.CheckItems.Any())
                {
                    var uploadedCheckItems = new List<TodoCheckItem>();
                    // Check items are created one by one after the task, since each needs the new
                    // task's id.
                    foreach (var checkItem in newTaskData.CheckItems)
                    {
                        var uploadedCheckItem = await UploadCheckItemAsync(createdTask.TaskListId, createdTask.Id, checkItem, cancellationToken);
                        uploadedCheckItems.Add(uploadedCheckItem);
                    }
                    newTaskData.CheckItems = uploadedCheckItems;
                }

                // Update the task object with results
                newTaskData.Task = createdTask;

                // Return translated result
                resultObject = sendToMapping.TranslateTask(newTaskData);
            }
            catch (OperationCanceledException)
            {
                // Re-throw cancellation so it is handled appropriately by base handler
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(RefreshSendToQueryAsync));
                throw;
            }

            return resultObject;
        }

        #endregion

        #region Support Operations

        public async Task<bool> IsSupported()
        {
            var res = true;
            try
            {
                await InitAsync().ConfigureAwait(false);

                // For validation we only need the list IDs, so we select only id for minimal response
                _ = await GetTodoBuilder().Lists.GetAsync(
                        rc =>
                        {
                            rc.QueryParameters.Select = ["id"];
                            // Top 1 with only the id selected keeps the probe small; a successful
                            // call of any size proves access.
                            rc.QueryParameters.Top = 1; // Just test if we can access the endpoint
                        })
                    .ConfigureAwait(false);
            }
            catch (Microsoft.Kiota.Abstractions.ApiException ex)
            {
                // Only 404 and 400 mean the account has no To Do endpoint; any other API error,
                // such as a throttle or server error, still counts as supported, so sign-in
                // continues.
                res = ex.ResponseStatusCode is not 404 and not 400;
            }

            return res;
        }

        /// <summary>
        /// Loads multiple task lists using Microsoft Graph Batch API for improved performance.
        /// </summary>
        private async Task<List<TodoTaskList>> LoadTaskListsBatchAsync(
            List<string> taskListIds,
            CancellationToken cancellationToken)
        {
            var results = new List<TodoTaskList>();

            // Process in batches of 20 (Microsoft Graph batch limit)
            int batchStart = 0;
            while (batchStart < taskListIds.Count)
            {
                // Each batch holds at most 20 requests. For example, 45 ids give batches of 0 to
                // 19, 20 to 39 and 40 to 44.
                var batchEnd = Math.Min(batchStart + 20, taskListIds.Count);

                // Use native Microsoft Graph batching
                var batchRequestContent = new Microsoft.Graph.BatchRequestContentCollection(this.GraphClient, 20);
                var requestIds = new List<string>();

                // Add batch requests
                for (int i = batchStart; i < batchEnd; i++)
                {
                    var requestInfo = this.GraphClient.Me.Todo.Lists[taskListIds[i]].ToGetRequestInformation();
                    var requestId = await batchRequestContent.AddBatchRequestStepAsync(requestInfo);
                    requestIds.Add(requestId);
                }

                // Execute batch request
                var batchResponse = await this.GraphClient.Batch.PostAsync(batchRequestContent, cancellationToken).ConfigureAwait(false);

                // Process responses
                foreach (var requestId in requestIds)
                {
                    try
                    {
                        var taskListResponse = await batchResponse.GetResponseByIdAsync<Microsoft.Graph.Models.TodoTaskList>(requestId).ConfigureAwait(false);
                        var todoTaskList = TodoTaskUtilities.BuildTaskListFromGraphTaskList(taskListResponse);
                        // A list whose response fails to read is skipped, so the result can hold
                        // fewer lists than ids and is not index-aligned with taskListIds.
                        results.Add(todoTaskList);
                    }
                    catch (Exception)
                    {
                        // Continue processing other items in batch
                    }
                }

                // The step must match the 20 used for batchEnd and the batch collection, or ids
                // would be skipped or sent twice.
                batchStart += 20;
            }

            return results;
        }

        /// <summary>
        /// Loads task lists using batch API for real lists and direct builders for dynamic lists.
        /// </summary>
        private async Task<IEnumerable<TodoTaskList>> LoadTaskListsOptimizedAsync(
            IEnumerable<string> taskListIds,
            CancellationToken cancellationToken)
        {
            var taskListIdsList = taskListIds.ToList();
            var results = new List<TodoTaskList>();
            var realTaskListIds = new List<string>();

            // Separate dynamic virtual lists from real task lists
            foreach (var taskListId in taskListIdsList)
            {
                // Virtual lists are built locally with no request; a dynamic id not matched by the
                // named checks is dropped and adds nothing.
                if (TodoTaskListUtilities.IsMyTasksList(taskListId))
                {
                    results.Add(TodoTaskUtilities.BuildMyTasksList(this.CurrentUser));
                }
                else if (TodoTaskListUtilities.IsSharedWithMeList(taskListId))
                {
                    results.Add(TodoTaskUtilities.BuildSharedWithMeList(this.CurrentUser));
                }
                else if (TodoTaskListUtilities.IsImportantList(taskListId))
                {
                    results.Add(TodoTaskUtilities.BuildImportantList(this.CurrentUser));
                }
                else if (TodoTaskListUtilities.IsPlannedList(taskListId))
                {
                    results.Add(TodoTaskUtilities.BuildPlannedList(this.CurrentUser));
                }
                else if (!TodoTaskListUtilities.IsDynamicList(taskListId))
                {
                    realTaskListIds.Add(taskListId);
                }
            }

            // Use batch API for real task lists
            if (realTaskListIds.Any())
            {
                // Batched lists are appended after the virtual ones, so results are not in the
                // order of the ids given.
                var batchResults = await LoadTaskListsBatchAsync(realTaskListIds, cancellationToken).ConfigureAwait(false);
                results.AddRange(batchResults);
            }

            return results;
        }

        /// <summary>
        /// Loads task lists using default options.
        /// </summary>
        public async Task<IEnumerable<TodoTaskList>> LoadTaskListsAsync(BaseRequestOptions options, CancellationToken cancellationToken)
        {
            var res = new List<TodoTaskList>();

            try
            {
                // Ensure options object is default if not provided
                options ??= new BaseRequestOptions();

                await InitAsync().ConfigureAwait(false);

                var graphResult = await GetTodoBuilder().Lists.GetAsync(null, cancellationToken).ConfigureAwait(false);
                await Microsoft.Graph.PageIterator<
                    Microsoft.Graph.Models.TodoTaskList,
                    Microsoft.Graph.Models.TodoTaskListCollectionResponse>
                    .CreatePageIterator(
                        this.GraphClient,
                        graphResult,
                        tl =>
                        {
                            // Extract into to-do object
                            var todoTaskList = TodoTaskUtilities.BuildTaskListFromGraphTaskList(tl);

                            // Append to result
                            res.Add(todoTaskList);

                            // Use max request count to limit responses
                            return res.Count < options.MaxItemCount;
                        })
                    .IterateAsync(cancellationToken).ConfigureAwait(false);
            }
            catch (OperationCanceledException)
            {
                // Re-throw cancellation so it is handled appropriately by base handler
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadTaskListsAsync));
                throw;
            }

            return res;
        }

        /// <summary>
        /// Load specific task list by id
        /// </summary>
        public async Task<TodoTaskList> LoadTaskListAsync(string taskListId, BaseRequestOptions options, CancellationToken cancellationToken)
        {
            TodoTaskList res = null;

            try
            {
                // options is not expected here; queries use it, and requests use the taskListId for that purpose

                await InitAsync().ConfigureAwait(false);

                // Check for dynamic "virtual" Microsoft To-Do lists that should not be queried specifically.
                if (TodoTaskListUtilities.IsMyTasksList(taskListId))
                {
                    res = TodoTaskUtilities.BuildMyTasksList(this.CurrentUser);
                }
                else if (TodoTaskListUtilities.IsSharedWithMeList(taskListId))
                {
                    res = TodoTaskUtilities.BuildSharedWithMeList(this.CurrentUser);
                }
                else if (TodoTaskListUtilities.IsImportantList(taskListId))
                {
                    res = TodoTaskUtilities.BuildImportantList(this.CurrentUser);
                }
                else if (TodoTaskListUtilities.IsPlannedList(taskListId))
                {
                    res = TodoTaskUtilities.BuildPlannedList(this.CurrentUser);
                }
                // Handle any other dynamic lists not specifically handled above
                else if (!TodoTaskListUtilities.IsDynamicList(taskListId))
                {
                    var taskListResult = await GetTodoBuilder().Lists[taskListId].GetAsync(null, cancellationToken).ConfigureAwait(false);
                    res = TodoTaskUtilities.BuildTaskListFromGraphTaskList(taskListResult);
                }
            }
            catch (OperationCanceledException)
            {
                // Re-throw cancellation so it is handled appropriately by base handler
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadTaskListAsync));
                throw;
            }

            return res;
        }

        /// <summary>
        /// Load tasks from a tasklist, checkitem load is separate.
        /// </summary>
        /// <param name="taskListId">Id of a task list, or lists if "all" is specified.</param>
        /// <param name="options">Query options, used to limit queries to a maximum number of results.</param>
        public async Task<IEnumerable<TodoTask>> LoadTasksAsync(string taskListId, TodoQueryOptions options, CancellationToken cancellationToken)
        {
            var res = new List<TodoTask>();

            try
            {
                TodoQueryOptions dynamicOptions = null;
                // Ensure options object is default if not provided
                options ??= new TodoQueryOptions();

                await InitAsync().ConfigureAwait(false);

                // Build list of task lists to query.
                var taskListIds = new List<string>();
                // All - Add all valid (source not default) lists to the queue.
                if (TodoTaskListUtilities.IsMyTasksList(taskListId) ||
                    TodoTaskListUtilities.IsSharedWithMeList(taskListId) ||
                    TodoTaskListUtilities.IsImportantList(taskListId) ||
                    TodoTaskListUtilities.IsPlannedList(taskListId))
                {
                    bool? filterIsOwner = null;

                    // Filter by ownership status if using dynamic "My tasks" or "Shared with me" virtual lists
                    if (TodoTaskListUtilities.IsMyTasksList(taskListId))
                    {
                        filterIsOwner = true;
                    }
                    else if (TodoTaskListUtilities.IsSharedWithMeList(taskListId))
                    {
                        filterIsOwner = false;
                    }

                    // Naively query all tasks based on the query options provided.
                    else if (TodoTaskListUtilities.IsImportantList(taskListId))
                    {
                        dynamicOptions = new TodoQueryOptions
                        {
                            // Priority is a proprietary mix of importance flag and date, but can show up in my tasks.
                            Importance = EmjTodoImportance.High,
                        };
                    }
                    else if (TodoTaskListUtilities.IsPlannedList(taskListId))
                    {
                        // Planned matches a task with any start date or any due date;
                        // MatchCriteria Any makes either date enough, where both enabled criteria
                        // would otherwise have to hold.
                        dynamicOptions = new TodoQueryOptions
                        {
                            MatchCriteria = EmjMatchCriteria.Any,
                            StartDateEnabled = true,
                            StartDateTimeCriteria = new BaseDateTimeRangeCriteria()
                            {
                                AnyDate = true,
                            },
                            DueDateEnabled = true,
                            DueDateTimeCriteria = new BaseDateTimeRangeCriteria()
                            {
                                AnyDate = true,
                            }
                        };
                    }

                    // Get metadata for lists - this populates taskListIds which is why post-processing filtering is required.
                    var udpatedTaskListResult = await GetTodoBuilder().Lists.GetAsync(null, cancellationToken).ConfigureAwait(false);
                    await Microsoft.Graph.PageIterator<
                        Microsoft.Graph.Models.TodoTaskList,
                        Microsoft.Graph.Models.TodoTaskListCollectionResponse>
                        .CreatePageIterator(
                            this.GraphClient,
                            udpatedTaskListResult,
                            tl =>
                            {
                                // Keep only default and regular lists.
                                if (tl.WellknownListName == Microsoft.Graph.Models.WellknownListName.DefaultList ||
                                    tl.WellknownListName == Microsoft.Graph.Models.WellknownListName.None)
                                {
                                    // Filter by ownership if explicitly requested.
                                    if (filterIsOwner == null || tl.IsOwner == filterIsOwner)
                                    {
                                        taskListIds.Add(tl.Id);
                                    }
                                }

                                // We must read all lists to have visibility into all ids; filter further at query time.
                                return true;
                            })
                        .IterateAsync(cancellationToken).ConfigureAwait(false);
                }

                // Real tasklist specified (not special unique dynamic ids or special lists), use as is.
                // If a dynamic virtual list is *not* targeted (below), only my own tasks are returned!
                else if (!TodoTaskListUtilities.IsDynamicList(taskListId))
                {
                    // A real list id is queried on its own. A dynamic id not named above adds no
                    // list, so the method returns an empty result for it.
                    taskListIds.Add(taskListId);
                }

                // Load the tasks of each task list.
                foreach (var listId in taskListIds)
                {
                    //  We are able to collect the list ID at the same time.
                    var taskResults = await GetTodoBuilder().Lists[listId].Tasks.GetAsync(null, cancellationToken).ConfigureAwait(false);
                    await Microsoft.Graph.PageIterator<
                        Microsoft.Graph.Models.TodoTask,
                        Microsoft.Graph.Models.TodoTaskCollectionResponse>
                        .CreatePageIterator(
                            this.GraphClient,
                            taskResults,
                            t =>
                            {
                                // A task is kept only if it passes the caller's options and, for
                                // the Important and Planned lists, the extra dynamic options as
                                // well; the caller's options always apply first.
                                if (TodoDataClientFilterExtensions.Pass(options, t))
                                {
                                    // Sometimes the filter matches one TodoQueryOptions property depending on the date type (i.e planned)
                                    var isCurrent = dynamicOptions == null || TodoDataClientFilterExtensions.Pass(dynamicOptions, t);
                                    if (isCurrent)
                                    {
                                        // Extract into to-do object
                                        var todoTask = TodoTaskUtilities.BuildTaskFromGraphTask(t, listId);

                                        // Append to result
                                        res.Add(todoTask);
                                    }
                                }
                                // Returning false stops the page iterator, so MaxItemCount caps
                                // the total across all lists, not per list; lists later in
                                // taskListIds may contribute nothing once the cap is reached.
                                return res.Count < options.MaxItemCount;
                            })
                        .IterateAsync(cancellationToken).ConfigureAwait(false);
                }

                // If the planned list is targeted, the planned list (reflects the day it is done so each task can appear mulltiple times).
                if (TodoTaskListUtilities.IsPlannedList(taskListId))
                {
                    // Sort defined by https://support.microsoft.com/en-us/office/manage-your-tasks-in-planner-1687f666-c8ef-497c-bf3f-459a74fbc8b8
                    // Blend flags and due dates to select one physical task item representing each virtual planner row.
                    res = TodoTaskUtilities.SortPlannedTasks(res).ToList();
                }
            }
            catch (OperationCanceledException)
            {
                // Re-throw cancellation so it is handled appropriately by base handler
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadTasksAsync));
                throw;
            }

            return res;
        }

        /// <summary>
        /// Load specific task by ids.
        /// </summary>
        public async Task<TodoTask> LoadTaskAsync(string taskListId, string taskId, BaseRequestOptions options, CancellationToken cancellationToken)
        {
            TodoTask res = null;

            try
            {
                // options is not expected here; queries use it, and requests use the taskListId for that purpose

                await InitAsync().ConfigureAwait(false);

                // Refresh is one-at-a-time so must be specific.
                var graphResult = await GetTodoBuilder().Lists[taskListId].Tasks[taskId].GetAsync(null, cancellationToken).ConfigureAwait(false);
                res = TodoTaskUtilities.BuildTaskFromGraphTask(graphResult, taskListId);
            }
            catch (OperationCanceledException)
            {
                // Re-throw cancellation so it is handled appropriately by base handler
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadTaskAsync));
                throw;
            }

            return res;
        }

        /// <summary>
        /// Load check items specific to a task.
        /// note that options is not really doing anything as right now we just select all of the checkitems
        /// I'm not sure this can be bounded straight away.
        /// </summary>
        public async Task<IEnumerable<TodoCheckItem>> LoadCheckItemsAsync(string taskListId, string taskId, BaseRequestOptions options, CancellationToken cancellationToken)
        {
            var res = new List<TodoCheckItem>();

            try
            {
                // Ensure options object is default if not provided
                options ??= new BaseRequestOptions();

                await InitAsync().ConfigureAwait(false);

                var graphResult = await GetTodoBuilder()
                                      .Lists[taskListId].Tasks[taskId]
                                      .ChecklistItems.GetAsync(null, cancellationToken)
                                      .ConfigureAwait(false);
                await Microsoft.Graph.PageIterator<
                    Microsoft.Graph.Models.ChecklistItem,
                    Microsoft.Graph.Models.ChecklistItemCollectionResponse>
                    .CreatePageIterator(
                        this.GraphClient,
                        graphResult,
                        ci =>
                        {
                            // Extract into to-do object
                            var todoCheckItem = TodoTaskUtilities.BuildCheckItemFromGraphCheckItem(ci);

                            // Append to result
                            res.Add(todoCheckItem);

                            // Use max request count to limit responses
                            return res.Count < options.MaxItemCount;
                        })
                    .IterateAsync(cancellationToken).ConfigureAwait(false);
            }
            catch (OperationCanceledException)
            {
                // Re-throw cancellation so it is handled appropriately by base handler
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadCheckItemsAsync));
                throw;
            }

            return res;
        }

        /// <summary>
        /// Load specific check item by ids.
        /// </summary>
        public async Task<TodoCheckItem> LoadCheckItemAsync(string taskListId, string taskId, string checkItemId, BaseRequestOptions options, CancellationToken cancellationToken)
        {
            TodoCheckItem res = null;

            try
            {
                // Ensure options object is default if not provided
                options ??= new BaseRequestOptions();

                await InitAsync().ConfigureAwait(false);

                // Refresh is one-at-a-time so must be specific.
                var graphResult = await GetTodoBuilder().Lists[taskListId].Tasks[taskId].ChecklistItems[checkItemId].GetAsync(null, cancellationToken).ConfigureAwait(false);
                res = TodoTaskUtilities.BuildCheckItemFromGraphCheckItem(graphResult);
            }
            catch (OperationCanceledException)
            {
                // Re-throw cancellation so it is handled appropriately by base handler
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(LoadCheckItemAsync));
                throw;
            }

            return res;
        }

        /// <summary>
        /// Creates or edits a task in Microsoft To-Do.
        /// </summary>
        public async Task<TodoTask> UploadTaskAsync(string taskListId, TodoTask todoTask, CancellationToken cancellationToken)
        {
            // Starting from the input means a call with no fields returns it as given, without
            // server values.
            TodoTask res = todoTask;

            try
            {
                await InitAsync().ConfigureAwait(false);

                var any = false;
                var graphTask = new Microsoft.Graph.Models.TodoTask();

                if (todoTask.Title != null)
                {
                    any = true;
                    graphTask.Title = todoTask.Title;
                }

                if (todoTask.Body != null)
                {
                    any = true;
                    graphTask.Body = new Microsoft.Graph.Models.ItemBody
                    {
                        Content = todoTask.Body.Content,
                        ContentType = EnumUtilities.MapNullable<Microsoft.Graph.Models.BodyType, EmjContentType>(todoTask.Body?.ContentType),
                    };
                }

                if (todoTask.Categories != null)
                {
                    any = true;
                    // Upload categories using proper multi-select format
                    graphTask.Categories = todoTask.Categories.ToList();
                }

                if (todoTask.Status.HasValue)
                {
                    any = true;
                    graphTask.Status = EnumUtilities.MapNullable<Microsoft.Graph.Models.TaskStatus, EmjTodoStatus>(todoTask.Status);
                }

                if (todoTask.Importance.HasValue)
                {
                    any = true;
                    graphTask.Importance = EnumUtilities.MapNullable<Microsoft.Graph.Models.Importance, EmjTodoImportance>(todoTask.Importance);
                }

                if (todoTask.StartDateTime.HasValue)
                {
                    any = true;
                    // A default date means the date was cleared; null is sent so the server
                    // removes it, since leaving the property out would keep the old date.
                    if (todoTask.StartDateTime.Value != default)
                    {
                        graphTask.StartDateTime = TodoTaskUtilities.BuildStartDate(todoTask.StartDateTime.Value);
                    }
                    else
                    {
                        // Send null for start-date
                        graphTask.AdditionalData["startDateTime"] = null;
                    }
                }

                if (todoTask.DueDateTime.HasValue)
                {
                    any = true;
                    // As with the start date, a default due date clears the server value by
                    // sending null.
                    if (todoTask.DueDateTime.Value != default)
                    {
                        graphTask.DueDateTime = TodoTaskUtilities.BuildDueDate(todoTask.DueDateTime.Value);
                    }
                    else
                    {
                        // Send null for due-date
                        graphTask.AdditionalData["dueDateTime"] = null;
                    }
                }

                // Only post if there are changes
                if (any)
                {
                    // SPECAIL CASE
                    // Microsoft To-Do API calls which include empty start or due date set the year to 1 (i.e 0001-01-01T00:00:00.0000000-08:00)
                    // It appears this must be used to reset the values. If programatically deleting text

                    Microsoft.Graph.Models.TodoTask resultTask = null;
                    // An empty id creates a task with POST; any other id patches the existing one.
                    if (string.IsNullOrEmpty(todoTask.Id))
                    {
                        // New task
                        resultTask = await GetTodoBuilder().Lists[taskListId].Tasks.PostAsync(graphTask, null, cancellationToken).ConfigureAwait(false);
                    }
                    else
                    {
                        // Updated task
                        resultTask = await GetTodoBuilder().Lists[taskListId].Tasks[todoTask.Id].PatchAsync(graphTask, null, cancellationToken).ConfigureAwait(false);
                    }
                    res = TodoTaskUtilities.BuildTaskFromGraphTask(resultTask, taskListId);
                }
            }
            catch (OperationCanceledException)
            {
                // Re-throw cancellation so it is handled appropriately by base handler
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(UploadTaskAsync));
                throw;
            }

            return res;
        }

        /// <summary>
        /// Creates or edits a checkItem within a task in Microsoft To-Do.
        /// </summary>
        public async Task<TodoCheckItem> UploadCheckItemAsync(string taskListId, string taskId, TodoCheckItem todoCheckItem, CancellationToken cancellationToken)
        {
            TodoCheckItem res = todoCheckItem;

            try
            {
                await InitAsync().ConfigureAwait(false);

                var any = false;
                var graphCheckItem = new Microsoft.Graph.Models.ChecklistItem();

                // Only non-null fields are sent, so a patch leaves the other field as it is on the
                // server.
                if (todoCheckItem.DisplayName != null)
                {
                    any = true;
                    // Set the checkitem display name.
                    graphCheckItem.DisplayName = todoCheckItem.DisplayName;
                }

                if (todoCheckItem.IsChecked != null)
                {
                    any = true;
                    // Set the checkitem status.
                    graphCheckItem.IsChecked = todoCheckItem.IsChecked;
                }

                // Only post if there are changes
                if (any)
                {
                    Microsoft.Graph.Models.ChecklistItem resultCheckItem = null;
                    // An empty id creates a check item; otherwise the item is patched.
                    if (string.IsNullOrEmpty(todoCheckItem.Id))
                    {
                        resultCheckItem = await GetTodoBuilder()
                            .Lists[taskListId].Tasks[taskId]
                            .ChecklistItems.PostAsync(graphCheckItem, null, cancellationToken).ConfigureAwait(false);
                    }
                    else
                    {
                        resultCheckItem = await GetTodoBuilder()
                            .Lists[taskListId].Tasks[taskId]
                            .ChecklistItems[todoCheckItem.Id].PatchAsync(graphCheckItem, null, cancellationToken).ConfigureAwait(false);
                    }
                    res = TodoTaskUtilities.BuildCheckItemFromGraphCheckItem(resultCheckItem);
                }
            }
            catch (OperationCanceledException)
            {
                // Re-throw cancellation so it is handled appropriately by base handler
                throw;
            }
            catch (Exception e)
            {
                LogError(e, nameof(UploadCheckItemAsync));
                throw;
            }

            return res;
        }

        #endregion

        #region Private methods

        private protected override void Dispose(bool disposing)
        {
            // The image stream is disposed only if it was created, so disposal never renders the
            // image.
            if (disposing && m_bigImageStream.IsValueCreated)
            {
                m_bigImageStream.Value.Dispose();
            }

            base.Dispose(disposing);
        }

        // Provide properties for new To-do client RemoteDataSiteInformation represents the same Microsoft 365 Account.
        // Note: Each UserId/AccountId has one collection in https://graph.microsoft.com/v1.0/me/todo/lists.
        private RemoteDataSiteInformation GetSiteInformation() => new ()
        {
            ConnectionType = EmjRemoteConnectionType.Cloud,
            SiteUri = new Uri(GraphClient.RequestAdapter.BaseUrl),
            SiteId = UriPath.Combine("To-do", Tokens.AccountId) // IAccountIdentity
        };

        private JObject GetClientSettings()
        {
            // The token stream is saved with the queries, so a restored client can reuse its
            // sign-in.
            return BaseDataClientSettings.Serialize(new TodoDataClientSettings
            {
                TokenStream = Tokens.TokenStream,
                Name = Name,
                Queries = Queries,
            });
        }

        private void SetClientSettings(JObject jsonSettings)
        {
            try
            {
                var value = BaseDataClientSettings.Deserialize<TodoDataClientSettings>(jsonSettings);
                Tokens.TokenStream = value.TokenStream;
                Name = value.Name;
                Queries = value.Queries;
            }
            catch (Exception e)
            {
                // Bad settings are logged and skipped; the client keeps its defaults and the user
                // must sign in again.
                LogError(e, nameof(SetClientSettings));
            }
        }

        /// <summary>
        /// Generic To-Do method to access Microsoft Graph service client.
        /// </summary>
        /// <returns>Microsoft Graph service client.</returns>
        private Microsoft.Graph.Me.Todo.TodoRequestBuilder GetTodoBuilder()
        {
            return GraphClient.Me.Todo;
        }

        private void ShowErrorWindow(Exception e, string message)
        {
            _ = new TodoConfirmationWindow(Host.HostHWND)
            {
                Message = message,
                Title = Resources.TodoName,
                Details = e.Message,
                CancelText = null,
                ConfirmText = Resources.OkCommand,
                ConfirmAppearence = ControlAppearance.Primary
            }.ShowDialog();
        }

        #endregion
    }
}
