using Microsoft.Graph.Me.Todo.Lists.Item.Tasks;
using Microsoft.Graph.Models;
using Microsoft.Kiota.Abstractions;

using Elnerex.IO.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    internal static class TodoDataClientFilterExtensions
    {
        /// <summary>
        /// Forwards to the sequence overload; a null array arrives there as a null sequence and
        /// produces no filter.
        /// </summary>
        internal static RequestConfiguration<TasksRequestBuilder.TasksRequestBuilderGetQueryParameters> AddOptionsFilter(
                           this RequestConfiguration<TasksRequestBuilder.TasksRequestBuilderGetQueryParameters> rc,
                                    params TodoQueryOptions[] options) =>
            AddOptionsFilter(rc, options?.AsEnumerable());

        internal static RequestConfiguration<TasksRequestBuilder.TasksRequestBuilderGetQueryParameters> AddOptionsFilter(
                           this RequestConfiguration<TasksRequestBuilder.TasksRequestBuilderGetQueryParameters> rc,
                                    IEnumerable<TodoQueryOptions> options)
        {
            // Null options and options whose BuildFilter yields an empty string are skipped. For
            // example, option filters "a" and "b eq 1" become "(a) and (b eq 1)". An empty or null
            // input aggregates to empty or null, and AddFilter then leaves the request untouched.
            string filter = options?.
                Select(o => o == null ? null : o.BuildFilter())?.
                    Where(f => !string.IsNullOrEmpty(f))?.
                        Select(f => ("(" + f + ")"))?.
                        Aggregate(string.Empty, (prev, cur) => (string.IsNullOrEmpty(prev) ? cur : prev + " and " + cur));

            return AddFilter(rc, filter);
        }

        /// <summary>
        /// Only the tasks and lists GET configurations are recognized; any other T is returned
        /// unchanged. An empty filter never clears a filter already set.
        /// </summary>
        internal static RequestConfiguration<T> AddFilter<T>(this RequestConfiguration<T> rc, string filter)
            where T : class, new()
        {
            if (!string.IsNullOrEmpty(filter))
            {
                if (rc is RequestConfiguration<TasksRequestBuilder.TasksRequestBuilderGetQueryParameters> tasks)
                {
                    tasks.QueryParameters.Filter = filter;
                }
                else
                {
                    if (rc is RequestConfiguration<Microsoft.Graph.Me.Todo.Lists.ListsRequestBuilder.ListsRequestBuilderGetQueryParameters> lists)
                    {
                        lists.QueryParameters.Filter = filter;
                    }
                }
            }
            return rc;
        }

        internal static string BuildFilter(this TodoQueryOptions options)
        {
            var conditions = new List<string>();

            if (options.HasTitle())
            {
                // Single quotes are doubled for the OData string literal, so a title text of Bob's
                // becomes contains(title, 'Bob''s').
                conditions.Add("contains(title, '" + options.TitleContains.Replace("'", "''") + "')");
            }

            if (options.HasStartDate())
            {
                // Date criteria may produce an empty string; such conditions are dropped after all
                // criteria are collected.
                conditions.Add(options.StartDateTimeCriteria.BuildFilter("startDateTime"));
            }

            if (options.HasDueDate())
            {
                conditions.Add(options.DueDateTimeCriteria.BuildFilter("dueDateTime"));
            }

            if (options.HasImportance())
            {
                conditions.Add("importance eq '" + EnumUtilities.GetMemberName(options.Importance.Value) + "'");
            }

            if (options.HasStatus())
            {
                conditions.Add("status eq '" + EnumUtilities.GetMemberName(options.Status.Value) + "'");
            }

            conditions = conditions.Where(c => !string.IsNullOrEmpty(c)).ToList();
            // A single condition is returned without parentheses, because the caller wraps each
            // option's filter again.
            switch (conditions.Count)
            {
                case 0:         return string.Empty;

                case 1:         return conditions.First();
            }

            // With MatchCriteria All, the conditions c1 and c2 give "(c1) and (c2)"; any other
            // value gives "(c1) or (c2)".
            return string.Join(options.MatchCriteria == EmjMatchCriteria.All ? " and " : " or ",
                                   conditions.Select(c => "(" + c + ")"));
        }

        internal static bool Pass(this TodoQueryOptions options, Microsoft.Graph.Models.TodoTask task)
        {
            // Options with no active criterion let every task pass.
            bool pass = !options.HasTitle() && !options.HasStartDate() && !options.HasDueDate() && !options.HasImportance() && !options.HasStatus();
            if (!pass)
            {
                // All requires each active criterion to pass; any other MatchCriteria needs just
                // one active criterion to pass.
                if (options.MatchCriteria == EmjMatchCriteria.All)
                {
                    pass = (!options.HasTitle() || options.PassTitle(task)) &&
                           (!options.HasStartDate() || options.PassStartDate(task)) &&
                           (!options.HasDueDate() || options.PassDueDate(task)) &&
                           (!options.HasImportance() || options.PassImportance(task)) &&
                           (options.HasStatus() ? options.PassStatus(task) : true);
                }
                else
                {
                    pass = (options.HasTitle() && options.PassTitle(task)) ||
                           (options.HasStartDate() && options.PassStartDate(task)) ||
                           (options.HasDueDate() && options.PassDueDate(task)) ||
                           (options.HasImportance() && options.PassImportance(task)) ||
                           ((options.HasStatus() ? options.PassStatus(task) : false));
                }
            }

            return pass;
        }

        private static bool HasTitle(this TodoQueryOptions options) =>
            options.TitleContainsEnabled && !string.IsNullOrEmpty(options.TitleContains);

        /// <summary>
        /// Matches case-insensitively with ordinal comparison; a task with no title never passes.
        /// </summary>
        private static bool PassTitle(this TodoQueryOptions options, Microsoft.Graph.Models.TodoTask task) =>
            (task.Title != null) && (task.Title.IndexOf(options.TitleContains, StringComparison.OrdinalIgnoreCase) >= 0);

        /// <summary>
        /// Active only when enabled and the criteria object exists and is not empty; the due-date
        /// check follows the same rule.
        /// </summary>
        private static bool HasStartDate(this TodoQueryOptions options) =>
            options.StartDateEnabled && !(options.StartDateTimeCriteria?.IsEmpty ?? true);

        /// <summary>
        /// A task without a start date hands null to the criteria's Pass, which decides the
        /// outcome.
        /// </summary>
        private static bool PassStartDate(this TodoQueryOptions options, Microsoft.Graph.Models.TodoTask task) =>
            options.StartDateTimeCriteria.Pass(task.StartDateTime?.ToDateTimeOffset());

        private static bool HasDueDate(this TodoQueryOptions options) =>
            options.DueDateEnabled && !(options.DueDateTimeCriteria?.IsEmpty ?? true);

        private static bool PassDueDate(this TodoQueryOptions options, Microsoft.Graph.Models.TodoTask task) =>
            options.DueDateTimeCriteria.Pass(task.DueDateTime?.ToDateTimeOffset());

        private static bool HasImportance(this TodoQueryOptions options) =>
            options.Importance != null;

        /// <summary>
        /// The option is compared with the task's importance mapped through
        /// EnumUtilities.MapNullable, with null as the fallback.
        /// </summary>
        private static bool PassImportance(this TodoQueryOptions options, Microsoft.Graph.Models.TodoTask task) =>
            options.Importance == EnumUtilities.MapNullable(task.Importance, (EmjTodoImportance?)null);

        private static bool HasStatus(this TodoQueryOptions options) =>
            options.Status != null;

        private static bool PassStatus(this TodoQueryOptions options, Microsoft.Graph.Models.TodoTask task) =>
            options.Status == EnumUtilities.MapNullable(task.Status, (EmjTodoStatus?)null);
    }
}
