/*
 * Converts Microsoft Graph Planner models into the client's own Planner types and maps a few
 * values both ways. It builds per-user synthetic plans and maps a plan together with its details
 * and buckets. It maps a task with its details, reading categories, assignments and checklist
 * entries from untyped additional data. It also translates priorities to and from four bands,
 * resolves category names with a custom-then-default fallback, and builds a default send-to query
 * and a task web address. BuildPlanFromGraphPlan uses the container, category and bucket mappers,
 * while BuildTaskFromGraphTask uses GetPriority and the untyped checklist mapper.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Microsoft.Graph.Models;
using Microsoft.Kiota.Abstractions.Serialization;

using Elnerex.IO.Utilities;
using Elnerex.UI.WPF.ViewModels;
using Elnerex.RemoteData;
using Elnerex.Wildcat.RestClient.RemoteFiles;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int {
    internal static class PlannerTaskUtilities {
        /// <summary>
        /// Copies id, display name and mail one to one; user must be non-null because its
        /// properties are read directly.
        /// </summary>
        internal static PlannerUser BuildUserFromGraphUser(User user) =>
            new PlannerUser {
                Id = user.Id,
                DisplayName = user.DisplayName,
                Mail = user.Mail
            };

        /// <summary>
        /// Builds a synthetic private plan that has no Graph counterpart. Its id is a fixed
        /// constant from PlannerPlanUtilities and its container id is the current user's id, which
        /// ties the plan to that user. The next three builders follow the same shape and differ
        /// only in their id constant and resource label.
        /// </summary>
        internal static PlannerPlan BuildMyTasksPlan(RemoteUser currentUser) =>
            new PlannerPlan {
                Id = PlannerPlanUtilities.c_dynamicPlanMyTasksId,
                IsPrivate = true,
                Title = Properties.Resources.MyTasksLabel,
                Container = new PlannerContainer {
                    Id = currentUser.Id
                }
            };

        /// <summary>
        /// Same shape as BuildMyTasksPlan, using the assigned-to-me id and label.
        /// </summary>
        internal static PlannerPlan BuildAssignedToMePlan(RemoteUser currentUser) =>
            new PlannerPlan {
                Id = PlannerPlanUtilities.c_dynamicPlanAssignedToMeId,
                IsPrivate = true,
                Title = Properties.Resources.AssignedToMeLabel,
                Container = new PlannerContainer {
                    Id = currentUser.Id
                }
            };

        /// <summary>
        /// Same shape as BuildMyTasksPlan, using the important id and label.
        /// </summary>
        internal static PlannerPlan BuildImportantPlan(RemoteUser currentUser) =>
            new PlannerPlan {
                Id = PlannerPlanUtilities.c_dynamicPlanImportantId,
                IsPrivate = true,
                Title = Properties.Resources.ImportantLabel,
                Container = new PlannerContainer {
                    Id = currentUser.Id
                }
            };

        /// <summary>
        /// Same shape as BuildMyTasksPlan, using the planned id and label.
        /// </summary>
        internal static PlannerPlan BuildPlannedPlan(RemoteUser currentUser) =>
            new PlannerPlan {
                Id = PlannerPlanUtilities.c_dynamicPlanPlannedId,
                IsPrivate = true,
                Title = Properties.Resources.PlannedLabel,
                Container = new PlannerContainer {
                    Id = currentUser.Id
                }
            };

        /// <summary>
        /// Sorts by due date, then start date, then title, with plan id as the final tie-breaker so
        /// equal tasks still get a repeatable order. The query is deferred and runs only when the
        /// result is enumerated.
        /// </summary>
        internal static IEnumerable<PlannerTask> SortPlannedTasks(IEnumerable<PlannerTask> tasks) =>
            tasks
                .OrderBy(t => t.DueDateTime)
                .ThenBy(t => t.StartDateTime)
                .ThenBy(t => t.Title).ThenBy(t => t.PlanId);

        /// <summary>
        /// plan must be non-null, while details and buckets may be null. A null details leaves
        /// CategoryNames and SharedWith null, and null buckets leave Buckets null.
        /// </summary>
        internal static PlannerPlan BuildPlanFromGraphPlan(
            Microsoft.Graph.Models.PlannerPlan plan,
            Microsoft.Graph.Models.PlannerPlanDetails details,
            IEnumerable<Microsoft.Graph.Models.PlannerBucket> buckets,
            RemoteUser currentUser)
        {
            PlannerPlan result = new PlannerPlan {
                Id = plan.Id,
                Container = BuildContainerFromGraphContainer(plan.Container),
                Title = plan.Title,
                CreatedDateTime = plan.CreatedDateTime
            };
            result.CategoryNames = details != null ? BuildCategoryNames(details.CategoryDescriptions) : null;
            // Keeps only the user ids whose entry is a boolean true, so a SharedWith of {u1: true,
            // u2: false} yields [u1]. When details is present, its SharedWith is dereferenced
            // without a null check.
            result.SharedWith = details != null
                ? details.SharedWith.AdditionalData
                    .Where(kvp => kvp.Value != null && kvp.Value is bool && (bool)kvp.Value)
                    .Select(kvp => kvp.Key)
                    .ToList()
                : null;
            result.Buckets = buckets != null
                ? buckets.Select(b => BuildBacketFromGraphBucket(b)).ToList()
                : null;
            // Computed after every other property is filled in, so the ownership check runs
            // against the finished plan.
            result.IsPrivate = result.IsOwnedBy(currentUser);

            return result;
        }

        internal static PlannerTask BuildTaskFromGraphTask(
            Microsoft.Graph.Models.PlannerTask task,
            Microsoft.Graph.Models.PlannerTaskDetails details)
        {
            // Optional parts stay null when their source is null: Description and CheckItems when
            // details is null, and AppliedCategories and Assignments through the null-conditional
            // access.
            PlannerTask result = new PlannerTask {
                Id = task.Id,
                Title = task.Title,
                Description = details?.Description,
                AppliedCategories = task.AppliedCategories
                    ?.AdditionalData
                    .Where(kvp => kvp.Value != null && kvp.Value is bool && (bool)kvp.Value)
                    .Select(kvp => kvp.Key)
                    .Select(c => c.ParseNullable<EmjPlannerCategory>())
                    .Where(c => c.HasValue)
                    .Select(c => c.Value)
                    .ToList(),
                Assignments = task.Assignments
                    ?.AdditionalData
                    .Where(kvp => kvp.Value != null && kvp.Value is UntypedObject)
                    .Select(kvp => kvp.Key)
                    .ToList(),
                PlanId = task.PlanId,
                BucketId = task.BucketId,
                Priority = GetPriority(task.Priority),
                PercentComplete = task.PercentComplete,
                CreatedDateTime = task.CreatedDateTime,
                CompletedDateTime = task.CompletedDateTime,
                StartDateTime = task.StartDateTime,
                DueDateTime = task.DueDateTime,
                CheckItems = details != null
                    ? details.Checklist
                        .AdditionalData
                        .Where(kvp => kvp.Value != null && kvp.Value is UntypedObject)
                        .Select(kvp => BuildCheckItemFromGraphCheckItem(
                            (UntypedObject)kvp.Value,
                            kvp.Key))
                        .ToList()
                    : null,
                TaskETag = task.GetETag()!,
                DetailsETag = details != null ? details.GetETag()! : null,
            };

            return result;
        }

        /// <summary>
        /// A null description gives an empty dictionary. Otherwise the result always has exactly 25
        /// entries, one per CategoryN slot, and a slot with no description maps to null rather than
        /// being omitted.
        /// </summary>
        internal static IReadOnlyDictionary<EmjPlannerCategory, string> BuildCategoryNames(
            PlannerCategoryDescriptions description)
        {
            if (description == null) {
                return ReadOnlyDictionary<EmjPlannerCategory, string>.Empty();
            }

            var mapping = new List<Tuple<EmjPlannerCategory, string>> {
                { Tuple.Create(EmjPlannerCategory.Category1, description.Category1) },
                { Tuple.Create(EmjPlannerCategory.Category2, description.Category2) },
                { Tuple.Create(EmjPlannerCategory.Category3, description.Category3) },
                { Tuple.Create(EmjPlannerCategory.Category4, description.Category4) },
                { Tuple.Create(EmjPlannerCategory.Category5, description.Category5) },
                { Tuple.Create(EmjPlannerCategory.Category6, description.Category6) },
                { Tuple.Create(EmjPlannerCategory.Category7, description.Category7) },
                { Tuple.Create(EmjPlannerCategory.Category8, description.Category8) },
                { Tuple.Create(EmjPlannerCategory.Category9, description.Category9) },
                { Tuple.Create(EmjPlannerCategory.Category10, description.Category10) },
                { Tuple.Create(EmjPlannerCategory.Category11, description.Category11) },
                { Tuple.Create(EmjPlannerCategory.Category12, description.Category12) },
                { Tuple.Create(EmjPlannerCategory.Category13, description.Category13) },
                { Tuple.Create(EmjPlannerCategory.Category14, description.Category14) },
                { Tuple.Create(EmjPlannerCategory.Category15, description.Category15) },
                { Tuple.Create(EmjPlannerCategory.Category16, description.Category16) },
                { Tuple.Create(EmjPlannerCategory.Category17, description.Category17) },
                { Tuple.Create(EmjPlannerCategory.Category18, description.Category18) },
                { Tuple.Create(EmjPlannerCategory.Category19, description.Category19) },
                { Tuple.Create(EmjPlannerCategory.Category20, description.Category20) },
                { Tuple.Create(EmjPlannerCategory.Category21, description.Category21) },
                { Tuple.Create(EmjPlannerCategory.Category22, description.Category22) },
                { Tuple.Create(EmjPlannerCategory.Category23, description.Category23) },
                { Tuple.Create(EmjPlannerCategory.Category24, description.Category24) },
                { Tuple.Create(EmjPlannerCategory.Category25, description.Category25) }
            };

            return mapping.ToDictionary(kvp => kvp.Item1, kvp => kvp.Item2);
        }

        /// <summary>
        /// The container's Url serves as the Id, and a null Url becomes an empty string so Id is
        /// never null. Type is converted to the client enum with MapNullable.
        /// </summary>
        internal static PlannerContainer BuildContainerFromGraphContainer(Microsoft.Graph.Models.PlannerPlanContainer container) =>
            new PlannerContainer {
                Id = container.Url ?? string.Empty,
                Url = container.Url,
                ContainerId = container.ContainerId,
                Type = container.Type.MapNullable<EmjContainerType, Microsoft.Graph.Models.PlannerContainerType>()
            };

        /// <summary>
        /// Copies bucket fields one to one; bucket must be non-null.
        /// </summary>
        internal static PlannerBucket BuildBacketFromGraphBucket(Microsoft.Graph.Models.PlannerBucket bucket) =>
            new PlannerBucket {
                Id = bucket.Id,
                Name = bucket.Name,
                OrderHint = bucket.OrderHint,
                PlanId = bucket.PlanId
            };

        /// <summary>
        /// Reads the four checklist fields out of the raw property map by name. A value of an
        /// unexpected node type becomes null through the as casts. The modified time arrives as a
        /// string and is turned into a date by ParseISO8601String.
        /// </summary>
        internal static PlannerCheckItem BuildCheckItemFromGraphCheckItem(
            UntypedObject checkItem,
            string id)
        {
            var values = checkItem.GetValue();
            return new PlannerCheckItem {
                Id = id,
                Title = (values["title"] as UntypedString)?.GetValue(),
                OrderHint = (values["orderHint"] as UntypedString)?.GetValue(),
                IsChecked = (values["isChecked"] as UntypedBoolean)?.GetValue(),
                LastModifiedDateTime = ((values["lastModifiedDateTime"] as UntypedString)?.GetValue()).ParseISO8601String(),
            };
        }

        /// <summary>
        /// Typed counterpart of the overload above: it copies the Graph checklist item's properties
        /// directly, with no string parsing.
        /// </summary>
        internal static PlannerCheckItem BuildCheckItemFromGraphCheckItem(
            Microsoft.Graph.Models.PlannerChecklistItem checkItem,
            string id)
        {
            return new PlannerCheckItem {
                Id = id,
                Title = checkItem.Title,
                OrderHint = checkItem.OrderHint,
                IsChecked = checkItem.IsChecked,
                LastModifiedDateTime = checkItem.LastModifiedDateTime,
            };
        }

        /// <summary>
        /// Adds one mapping for each send-to variant flagged IsMappedDefault, pairing its field
        /// with the variant's first topic field. First throws if such a variant has no topic field
        /// variants.
        /// </summary>
        internal static PlannerQuery BuildDefaultSendToQuery(string planId) =>
            new PlannerQuery {
                Name = Properties.Resources.SendToCommand,
                PlanId = planId,
                Mappings = new ObservableCollectionImpl<BaseFieldMapping>(
                    PlannerTaskMapping.c_sendToVariants
                        .Value
                        .Where(v => v.IsMappedDefault)
                        .Select(v => new BaseFieldMapping {
                            FieldId = v.FieldId,
                            TopicField = v.TopicFieldVariants.First()
                        })
                        .ToList()),
                QueryType = EmjBaseQueryType.SendTo
            };

        /// <summary>
        /// Numeric priority bands: 0–1 Urgent, 2–4 Important, 5–7 Medium, and 8 upward Low. The
        /// bands do not overlap, so at most one can match a given number.
        /// </summary>
        internal static readonly IReadOnlyDictionary<EmjPlannerPriority, BaseValueRangeCriteria<int>> c_priorityRanges =
            new Dictionary<EmjPlannerPriority, BaseValueRangeCriteria<int>> {
                { EmjPlannerPriority.Urgent,     new BaseValueRangeCriteria<int> { From = 0, To = 1 } },
                { EmjPlannerPriority.Important,  new BaseValueRangeCriteria<int> { From = 2, To = 4 } },
                { EmjPlannerPriority.Medium,     new BaseValueRangeCriteria<int> { From = 5, To = 7 } },
                { EmjPlannerPriority.Low,        new BaseValueRangeCriteria<int> { From = 8, To = int.MaxValue } }
            };

        /// <summary>
        /// Returns the first band whose criteria pass, so a value of 6 lands in the 5-to-7 band and
        /// yields Medium. When no band passes, FirstOrDefault yields a default pair; the comparison
        /// with default detects that case and returns null instead of the enum's default key.
        /// </summary>
        internal static EmjPlannerPriority? GetPriority(int? priority)
        {
            if (priority == null) {
                return null;
            }
            var item = c_priorityRanges.FirstOrDefault(pr => pr.Value.Pass(priority.Value));
            return !item.Equals(default(KeyValuePair<EmjPlannerPriority, BaseValueRangeCriteria<int>>))
                ? item.Key
                : null;
        }

        /// <summary>
        /// Picks one number per band: 0, 3, 5 and 9, each lying numerically inside the From–To
        /// range that c_priorityRanges gives that priority. Enum values outside the four bands map
        /// to null.
        /// </summary>
        internal static int? GetPriorityNumber(EmjPlannerPriority? priority)
        {
            if (priority == null) {
                return null;
            }
            switch (priority.Value) {
                case EmjPlannerPriority.Urgent: return 0;
                case EmjPlannerPriority.Important: return 3;
                case EmjPlannerPriority.Medium: return 5;
                case EmjPlannerPriority.Low: return 9;
                default: return null;
            }
        }

        /// <summary>
        /// A custom name wins only when it exists and is non-empty. For example, a customNames
        /// entry mapping Category2 to an empty string still falls back to the default color name. A
        /// null category returns null before any lookup happens.
        /// </summary>
        internal static string GetCategoryName(
            EmjPlannerCategory? category,
            IReadOnlyDictionary<EmjPlannerCategory, string> customNames = null)
        {
            string result = null;
            if (category == null) {
                return result;
            }
            if (customNames == null
                || !customNames.TryGetValue(category.Value, out result)
                || string.IsNullOrEmpty(result))
            {
                PlannerConstants.CategoryDefaultColorNames.TryGetValue(category.Value, out result);
            }
            return result;
        }

        /// <summary>
        /// Builds an https address and appends, in this order, the plan segment, the plan id, the
        /// board-view task segment and the task id.
        /// </summary>
        internal static Uri BuildTaskWebUrl(string planId, string taskId) =>
            new UriBuilder(Uri.UriSchemeHttps, "planner.cloud.microsoft/webui/v1")
                .AddPath("plan")
                .AddPath(planId)
                .AddPath("view/board/task")
                .AddPath(taskId)
                .Uri;
    }
}
