using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    public interface ITodoDataClient : IBaseDataClient<TodoQuery>, IBaseDataSendTo<TodoQuery>
    {
        Task<bool> IsSupported();

        Task<IEnumerable<TodoTaskList>> LoadTaskListsAsync(
            BaseRequestOptions options = null,
            CancellationToken cancellationToken = default);
        Task<TodoTaskList> LoadTaskListAsync(
            string taskListId,
            BaseRequestOptions options = null,
            CancellationToken cancellationToken = default);
        Task<IEnumerable<TodoTask>> LoadTasksAsync(
            string taskListId, 
            TodoQueryOptions options = null,
            CancellationToken cancellationToken = default);
        Task<TodoTask> LoadTaskAsync(
            string taskListId,
            string taskId,
            BaseRequestOptions options = null,
            CancellationToken cancellationToken = default);
        Task<IEnumerable<TodoCheckItem>> LoadCheckItemsAsync(
            string taskListId,
            string taskId,
            BaseRequestOptions options = null,
            CancellationToken cancellationToken = default);
        /// <summary>
        /// Finds one check item by task list, task and check item ids. Options and cancellation are
        /// optional.
        /// </summary>
        Task <TodoCheckItem> LoadCheckItemAsync(
            string taskListId, 
            string taskId, 
            string checkItemId, 
            BaseRequestOptions options = null, 
            CancellationToken cancellationToken = default);
        /// <summary>
        /// Uploads a task into the given task list.
        /// </summary>
        Task<TodoTask> UploadTaskAsync(
            string taskListId,
            TodoTask todoTask,
            CancellationToken cancellationToken = default);
        /// <summary>
        /// Uploads a check item under the given task list and task.
        /// </summary>
        Task<TodoCheckItem> UploadCheckItemAsync(
            string taskListId,
            string taskId,
            TodoCheckItem todoCheckItem,
            CancellationToken cancellationToken = default);
    }
}
