/*
 * Reads SharePoint site and list information through connection and list objects, running
 * independent requests at the same time. Authentication and site reading go through the site
 * connection. List reading fetches each list's schema and views together, and the multi-list
 * method limits how many lists it starts between waits. Failures of single lists are dropped from
 * the result, while cancellation ends the whole call with an exception.
 */
using MMSharePointConnector.SiteConnections;
using O365Comm.Connectors;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using IWin32Window = System.Windows.Forms.IWin32Window;
using List = O365Comm.Connectors.List;
namespace MMSharePointConnector.SPConnector
{
    internal class SPConnector : ISPConnector
    {
        /// <summary>
        /// Passes the call to the site connection, with the arguments in its parameter order.
        /// </summary>
        public async Task<bool> AuthenticateAsync(
            SPSiteConnection siteConnection,
            bool assignName,
            IEnumerable<string> existingNames,
            IWin32Window parentWindow,
            CancellationToken cancellationToken)
        {
            return await siteConnection
                .AuthenticateAsync(assignName, existingNames, cancellationToken, parentWindow)
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Returns false right away when the site connector is missing or not authorized. Resource
        /// filling is started but not awaited, so it does not affect the result. Lists and,
        /// optionally, sub-sites are read in parallel, and the result is true only when every read
        /// returned true.
        /// </summary>
        public async Task<bool> ReadSiteInfoAsync(
            SPSiteConnection siteConnection,
            bool readSubSites,
            CancellationToken cancellationToken)
        {
            var connector = siteConnection.GetSite();
            if (connector?.IsAuthorized != true)
            {
                return false;
            }

            _ = siteConnection.FillResourcesAsync(cancellationToken);
            var tasks = new List<Task<bool>>()
            {
                connector.GetListsAsync(cancellationToken)
            };

            if (readSubSites)
            {
                tasks.Add(connector.GetSubSitesAsync(cancellationToken));
            }

            var results = await Task
                .WhenAll(tasks);
            return results.All(t => t is true);
        }
        /// <summary>
        /// Reads the schema and the views at the same time. A faulted read makes the await throw,
        /// so a failure reaches the caller as an exception. When the return line is reached, both
        /// reads have completed.
        /// </summary>
        public async Task<bool> GetListInfoAsync(List spList, CancellationToken cancellationToken)
        {
            if (spList == null)
            {
                throw new ArgumentNullException(nameof(spList));
            }
            var t1 = spList.ReadSchemaAsync(cancellationToken);
            var t2 = spList.ReadViewsAsync(cancellationToken);
            await Task.WhenAll(new[] { t1, t2 })
                .ConfigureAwait(continueOnCapturedContext: false);
            cancellationToken.ThrowIfCancellationRequested();
            return (t1.IsCompleted && !t1.IsFaulted) && (t2.IsCompleted && !t2.IsFaulted);
        }

        /// <summary>
        /// Starts at most five list reads between waits. For 12 lists it waits after the 5th and
        /// the 10th, then once more for the last two. Each wait covers all tasks so far, and the
        /// earlier ones have already finished.
        /// </summary>
        public async Task<List<List>> GetListsInfoAsync(
            IEnumerable<List> spLists,
            CancellationToken cancellationToken)
        {
            if (spLists == null)
            {
                throw new ArgumentNullException(nameof(spLists));
            }
            var maxParallelRequests = 5;
            var crtRequests = 0;
            var tasks = new List<Task<bool>>();
            // A list whose read fails only drops out of the result; cancellation still ends the wait.
            async Task waitForTasksSoFar()
            {
                try
                {
                    _ = await Task
                        .WhenAll(tasks)
                        .ConfigureAwait(false);
                }
                catch (Exception) when (!cancellationToken.IsCancellationRequested)
                {
                }
            }
            foreach (List list in spLists)
            {
                tasks.Add(GetListInfoAsync(list, cancellationToken));
                if (++crtRequests == maxParallelRequests)
                {
                    await waitForTasksSoFar().ConfigureAwait(false);
                    crtRequests = 0;
                }
            }
            await waitForTasksSoFar().ConfigureAwait(false);

            cancellationToken.ThrowIfCancellationRequested();
            // Task index i matches the i-th list, because tasks were added in enumeration order.
            // Only lists whose read ran to completion and returned true are kept, in input order;
            // nulls from the projection are removed.
            return tasks
                .Select((task, index) => (task.Status == TaskStatus.RanToCompletion && task.Result) ? spLists.ElementAt(index) : default)
                .Where(l => l != default(List))
                .ToList();
        }
    }
}
