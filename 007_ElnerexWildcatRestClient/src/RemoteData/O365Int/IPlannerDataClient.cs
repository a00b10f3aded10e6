/*
 * Client that checks support, loads groups, users, plans and tasks, and uploads a task. It builds
 * on the generic data client and send-to contracts, both typed by PlannerQuery. The load calls
 * take optional options and a cancellation token that defaults to none; task loading takes
 * PlannerQueryOptions, and the other loads take BaseRequestOptions.
 */
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Inherits both the generic client and the send-to contracts for PlannerQuery, so one object
    /// serves queries and send-to calls.
    /// </summary>
    public interface IPlannerDataClient : IBaseDataClient<PlannerQuery>, IBaseDataSendTo<PlannerQuery>
    {
        Task<bool> IsSupported();

        Task<IEnumerable<PlannerGroup>> LoadGroupsMemberOf(
            BaseRequestOptions options = null,
            CancellationToken cancellationToken = default);
        Task<IEnumerable<PlannerUser>> LoadUsersAsync(
            string groupId, 
            BaseRequestOptions options = null,
            CancellationToken cancellationToken = default);
        Task<PlannerUser> LoadUserAsync(
            string uderId,
            BaseRequestOptions options = null,
            CancellationToken cancellationToken = default);
        /// <summary>
        /// groupId defaults to null, so a caller can leave out the group.
        /// </summary>
        Task<IEnumerable<PlannerPlan>> LoadPlansAsync(
            string groupId = null,
            BaseRequestOptions options = null,
            CancellationToken cancellationToken = default);
        Task<PlannerPlan> LoadPlanAsync(
            string planId,
            BaseRequestOptions options = null,
            CancellationToken cancellationToken = default);
        Task<IEnumerable<PlannerTask>> LoadTasksAsync(
            string planId,
            PlannerQueryOptions options = null,
            CancellationToken cancellationToken = default);
        Task<PlannerTask> LoadTaskAsync(
            string taskId,
            BaseRequestOptions options = null,
            CancellationToken cancellationToken = default);
        /// <summary>
        /// Takes the plan id, the task and an original task, along with an optional cancellation
        /// token.
        /// </summary>
        Task<PlannerTask> UploadTaskAsync(
            string planId,
            PlannerTask task,
            PlannerTask originalTask,
            CancellationToken cancellationToken = default);
	}
}
