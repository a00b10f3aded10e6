/*
 * Decides which Planner tasks match a saved PlannerQueryOptions, and copies any server-side filter
 * text into a Graph tasks request. AddOptionsFilter asks BuildFilter for one fragment per options
 * object, joins them, and writes the result to whichever of three known tasks request types the
 * configuration is. BuildFilter returns an empty string, so matching is done in memory by Pass.
 * Pass uses the private Has* helpers to find which criteria are active and the Pass* helpers to
 * test a task against each one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Graph.Models;
using Microsoft.Kiota.Abstractions;
using Request = Microsoft.Graph.Me.Planner.Tasks.TasksRequestBuilder.TasksRequestBuilderGetQueryParameters;
using MyRequest = Microsoft.Graph.Planner.Plans.Item.Tasks.TasksRequestBuilder.TasksRequestBuilderGetQueryParameters;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    internal static class PlannerDataClientFilterExtensions
    {
        /// <summary>
        /// Forwards the params array to the enumerable overload, so both overloads build the filter
        /// the same way.
        /// </summary>
        internal static RequestConfiguration<T> AddOptionsFilter<T>(this RequestConfiguration<T> rc, params PlannerQueryOptions[] options) where T:class, new()
        {
            return AddOptionsFilter(rc, options.AsEnumerable());
        }
        internal static RequestConfiguration<T> AddOptionsFilter<T>(this RequestConfiguration<T> rc, IEnumerable<PlannerQueryOptions> options) where T:class, new()
        {
            // Each non-empty fragment is wrapped in parentheses and joined with " and ", so
            // fragments "a" and "b" give "(a) and (b)". Null options give a null filter, and an
            // empty list gives an empty string; in both cases the request is left unchanged.
            string filter = options?.Select(o => BuildFilter(o))
                .Where(f => !string.IsNullOrEmpty(f))
                .Select(f => $"({f})")
                .Aggregate(string.Empty, (prev, cur) =>
                {
                    return (string.IsNullOrEmpty(prev) ? cur : $"{prev} and {cur}");
                });
            if (!string.IsNullOrEmpty(filter))
            {
                // The configuration's type is tested against each tasks request type, because only
                // those query parameter classes expose Filter. A configuration of any other type
                // is returned untouched.
                if (rc is RequestConfiguration<MyRequest> requestConfiguration)
                {
                    requestConfiguration.QueryParameters.Filter = filter;
                }
                else if (rc is RequestConfiguration<Request> myRequestConfiguration)
                {
                    myRequestConfiguration.QueryParameters.Filter = filter;
                }
                else if (rc is RequestConfiguration<Microsoft.Graph.Planner.Tasks.TasksRequestBuilder.TasksRequestBuilderGetQueryParameters> enterprisetRequestConfiguration)
                {
                    enterprisetRequestConfiguration.QueryParameters.Filter = filter;
                }
            }
            return rc;
        }
        internal static string BuildFilter(this PlannerQueryOptions options)
        {
            // The 'plannerTask' resource type does not support the 'Filter' query option
            return string.Empty;
        }
        /// <summary>
        /// Returns true when no criterion is active. With All, every active criterion must pass;
        /// otherwise at least one must. For example, with a title of "plan" and a priority
        /// criterion both set, a task titled "Project Plan" that fails the priority test passes
        /// under Any but fails under All.
        /// </summary>
        internal static bool Pass(this PlannerQueryOptions options, PlannerTask task)
        {
            bool useFilter =
                   options.HasTitle()
                || options.HasStartDate()
                || options.HasDueDate()
                || options.HasAssignments()
                || options.HasPriority();
            // statements evaluate to true by default
            bool pass = true;
            if (useFilter)
            {
                switch (options.MatchCriteria)
                {
                    case EmjMatchCriteria.All:
                        {
                            pass =
                                (!options.HasTitle() || options.PassTitle(task))
                             && (!options.HasStartDate() || options.PassStartDate(task))
                             && (!options.HasDueDate() || options.PassDueDate(task))
                             && (!options.HasAssignments() || options.PassAssignments(task))
                             && (options.HasPriority() ? options.PassPriority(task) : true);
                        }
                        break;
                    default:
                        {
                            // EmjMatchCriteria.Any 
                            pass =
                                (options.HasTitle() && options.PassTitle(task))
                             || (options.HasStartDate() && options.PassStartDate(task))
                             || (options.HasDueDate() && options.PassDueDate(task))
                             || (options.HasAssignments() && options.PassAssignments(task))
                             || (options.HasPriority() ? options.PassPriority(task) : false);
                        }
                        break;
                }
            }
            return pass;
        }

        #region internal functions
        static bool HasTitle(this PlannerQueryOptions options)
        {
            // A title criterion counts only when it is enabled and its text is non-empty, so
            // PassTitle never searches for null or empty text.
            return options.TitleContainsEnabled && !String.IsNullOrEmpty(options.TitleContains);
        }
        static bool PassTitle(this PlannerQueryOptions options, PlannerTask task)
        {
            // Case-insensitive substring match; a task with a null title never matches.
            return task.Title != null && task.Title.IndexOf(options.TitleContains, StringComparison.OrdinalIgnoreCase) >= 0;
        }
        static bool HasStartDate(this PlannerQueryOptions options)
        {
            // A null criteria object counts as empty, so PassStartDate is only reached with a
            // non-null StartDateTimeCriteria.
            return options.StartDateEnabled && !(options.StartDateTimeCriteria?.IsEmpty??true);
        }
        static bool PassStartDate(this PlannerQueryOptions options, PlannerTask task)
        {
            return options.StartDateTimeCriteria.Pass(task.StartDateTime);
        }
        static bool HasDueDate(this PlannerQueryOptions options)
        {
            return options.DueDateEnabled && !(options.DueDateTimeCriteria?.IsEmpty ?? true);
        }
        static bool PassDueDate(this PlannerQueryOptions options, PlannerTask task)
        {
            return options.DueDateTimeCriteria.Pass(task.DueDateTime);
        }
        static bool HasAssignments(this PlannerQueryOptions options)
        {
            // Null or empty Assignments both mean no assignment criterion.
            return options.Assignments?.Any() is true;
        }
        static bool PassAssignments(this PlannerQueryOptions options, PlannerTask task)
        {
            // Every requested id must appear among the task's assignments. A task with null
            // assignments fails as soon as any id is requested.
            return options.Assignments.All(aId => task.Assignments?.Any(ta => ta == aId) is true);
        }
        static bool HasPriority(this PlannerQueryOptions options)
        {
            return !(options.Priority?.IsEmpty ?? true);
        }
        static bool PassPriority (this PlannerQueryOptions options, PlannerTask task)
        {
            // The task's priority is turned into a number by GetPriorityNumber before it is
            // compared with the criterion.
            return options.Priority.Pass(PlannerTaskUtilities.GetPriorityNumber(task.Priority));
        }
        #endregion internal functions
    }
}
