/*
 * Converts Planner queries and tasks into JSON topic objects for the client, and turns edited
 * topic data back into sparse PlannerTask updates. Callers set Mappings, Plans and Users before
 * translating. TranslateTask runs each mapping through MapTaskToTopicField, or through
 * MapCheckItemToTopicField once per check item, and files each result into a per-section array.
 * TranslateTasksGrouped first buckets tasks with GroupTasksByField, then nests them under group
 * parent topics that carry a count. In the reverse direction, TranslateToTask reads only the
 * sections listed in c_topicEditableSections, and TranslateToSendTask reads an ITopicReader
 * through Mappings; both return null when no field changed. The static tables c_priority,
 * c_variants and c_sendToVariants tie each Planner field to its numeric ranks and to the topic
 * fields that may hold it.
 */
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using static Elnerex.AddInLibrary.Data.TopicData;
using Elnerex.IO.Utilities;
using Elnerex.RemoteData;
using Elnerex.Wildcat.RestClient.Properties;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using BaseConstants = Elnerex.Wildcat.RestClient.RemoteData.RemoteDataConstants;
using PlannerKeys = Elnerex.Wildcat.RestClient.RemoteData.O365Int.PlannerConstants;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Utility class to translate Planner task objects to JSON format expected and handled by Mind Manager clients.
    /// </summary>
    internal class PlannerTaskMapping : BaseMapping
    {
        #region Internal properties

        internal IPlannerDataClient Client { get; set; }
        /// <summary>
        /// Both TranslateTask and TranslateToSendTask enumerate this without a null check, so it
        /// must be set before either is called. Each entry pairs a Planner field ID with the topic
        /// field that should carry it.
        /// </summary>
        internal IEnumerable<BaseFieldMapping> Mappings { get; set; }
        /// <summary>
        /// Looked up by plan ID to resolve plan titles, bucket names and custom category names.
        /// Every lookup uses a null-conditional, so a null value means no plan is ever found.
        /// </summary>
        internal IEnumerable<PlannerPlan> Plans { get; set; }
        /// <summary>
        /// Used to resolve assignee IDs to display names, and names back to IDs. Task-to-topic
        /// paths accept null here, but the assignment branches of both MapTopicFieldToTask
        /// overloads call Users.FirstOrDefault directly, so this must be set before topic data with
        /// assignees is read back.
        /// </summary>
        internal IEnumerable<PlannerUser> Users { get; set; }

        #endregion

        #region Internal methods

        /// <summary>
        /// Builds the topic for a saved query. Its ID comes from query.Id, and its text section is
        /// an editable single text value holding the query name. A read-only plan-title property is
        /// added only when Plans contains query.PlanId.
        /// </summary>
        internal JObject TranslateQuerty(PlannerQuery query)
        {
            var jQuery = new JObject
            {
                { BaseConstants.ObjectKeys.ID, PlannerTopicUtilities.BuildQueryTopicId(query.Id) },
                { BaseConstants.ObjectKeys.Name, query.Name },
                { BaseConstants.ObjectKeys.Text, new JArray(new JObject {
                    { BaseConstants.ObjectKeys.ReadOnly, false },
                    { BaseConstants.ObjectKeys.ValueType, BaseConstants.ValueTypes.TextType },
                    { BaseConstants.ObjectKeys.MultipleValues, false },
                    { BaseConstants.ObjectKeys.Values, new JArray(MapToText(query.Name)) } }) }
            };

            // When Plans is null or holds no match, the Properties key is left out entirely rather
            // than written as an empty array.
            var plan = Plans?.FirstOrDefault(p => p.Id == query.PlanId);
            if (plan != null)
            {
                jQuery[BaseConstants.ObjectKeys.Properties] = new JArray(new JObject
                {
                    { BaseConstants.ObjectKeys.ReadOnly, true },
                    { BaseConstants.ObjectKeys.ID, PlannerTopicUtilities.BuildFieldId(PlannerKeys.PlanTitle) },
                    { BaseConstants.ObjectKeys.Name, PlannerFieldUtilities.GetFieldName(PlannerKeys.PlanTitle) },
                    { BaseConstants.ObjectKeys.ValueType, BaseConstants.ValueTypes.TextType },
                    { BaseConstants.ObjectKeys.MultipleValues, false },
                    { BaseConstants.ObjectKeys.Values, new JArray(MapToText(plan.Title)) }
                });
            }

            return jQuery;
        }

        internal JArray TranslateTasks(IEnumerable<PlannerTask> tasks)
        {
            // Produces one topic per task, in input order. The filter keeps null results out of
            // the array.
            var jTasks = tasks.Select(t => TranslateTask(t)).Where(j => j != null).ToArray();
            return new JArray(jTasks);
        }

        /// <summary>
        /// Groups tasks by a field, creates group parent topics with translated tasks as subtopics.
        /// </summary>
        internal JArray TranslateTasksGrouped(IEnumerable<PlannerTask> tasks, string groupByFieldId)
        {
            var topics = new JArray();
            // The dictionary returned here is already ordered: ranked groups such as priority or
            // progress come first, then keys in alphabetical order. The loop below emits parent
            // topics in that enumeration order.
            var groupedTasks = GroupTasksByField(tasks, groupByFieldId);

            foreach (var group in groupedTasks)
            {
                var groupParentTopic = CreateGroupParentTopic(group.Key, groupByFieldId);
                // Each group translates its own tasks. A task that sits in several category or
                // assignee groups is therefore translated again for each group, and a separate
                // JObject is produced each time.
                var subtopics = group.Value.Select(t => TranslateTask(t)).Where(j => j != null).ToArray();
                var subtopicsArray = new JArray(subtopics);

                // A group whose tasks all translate to null is dropped, so no parent topic is left
                // without children.
                if (subtopicsArray.Any())
                {
                    groupParentTopic[BaseConstants.ObjectKeys.Subtopics] = subtopicsArray;
                    // The count is the number of tasks in the group before translation, not the
                    // number of subtopics that survived the null filter.
                    AddTaskCount(groupParentTopic, showCount: true, count: group.Value.Count);
                    topics.Add(groupParentTopic);
                }
            }

            return topics;
        }

        /// <summary>
        /// Groups tasks by the specified field ID.
        /// </summary>
        private Dictionary<string, List<PlannerTask>> GroupTasksByField(IEnumerable<PlannerTask> tasks, string groupByFieldId)
        {
            // Maps each group key to the tasks in that group. Categories and assignments can give
            // one task several keys. Every other field gives exactly one key, through GetGroupKey.
            var grouped = new Dictionary<string, List<PlannerTask>>();

            foreach (var task in tasks)
            {
                // Grouping resolves bucket, category and plan names against the task's own plan.
                var plan = Plans?.FirstOrDefault(p => p.Id == task.PlanId);
                // Example: a task with two applied categories receives two keys and is added to
                // both lists. A task with no categories goes into the no-category group only.
                if (groupByFieldId == PlannerKeys.Categories)
                {
                    var groupKeys = GetGroupKeysForCategories(task, plan);
                    foreach (var groupKey in groupKeys)
                    {
                        // The first task seen for a key creates that key's list, so groups appear
                        // only for values that actually occur.
                        if (!grouped.ContainsKey(groupKey))
                            grouped[groupKey] = new List<PlannerTask>();
                        grouped[groupKey].Add(task);
                    }
                }
                else if (groupByFieldId == PlannerKeys.Assignments)
                {
                    var groupKeys = GetGroupKeysForAssignments(task, plan);
                    foreach (var groupKey in groupKeys)
                    {
                        // Each assignee ID yields one key. Two unknown IDs both fall back to the
                        // unassigned label, which adds the task to that group once per unknown ID.
                        if (!grouped.ContainsKey(groupKey))
                            grouped[groupKey] = new List<PlannerTask>();
                        grouped[groupKey].Add(task);
                    }
                }
                else
                {
                    // Any field ID that is not in GetGroupKey's switch falls to its default case,
                    // which puts every task in the single ungrouped group.
                    var groupKey = GetGroupKey(task, groupByFieldId, plan);
                    if (!grouped.ContainsKey(groupKey))
                        grouped[groupKey] = new List<PlannerTask>();
                    grouped[groupKey].Add(task);
                }
            }

            // Order groups by special order or alphabetically
            return grouped.OrderBy(kvp => GetGroupSortOrder(kvp.Key, groupByFieldId))
                          .ThenBy(kvp => kvp.Key)
                          .ToDictionary(kvp => kvp.Key, kvp => kvp.Value);
        }

        /// <summary>
        /// Gets all group keys for a task's assigned users.
        /// A task with multiple assignees should appear in each user's group.
        /// </summary>
        private List<string> GetGroupKeysForAssignments(PlannerTask task, PlannerPlan plan)
        {
            // Returns one key per entry in task.Assignments, so the list's length always matches
            // the assignee count, or is 1 for an unassigned task.
            var groupKeys = new List<string>();

            if (task.Assignments?.Any() == true)
            {
                // Add task to each assigned user's group
                foreach (var userId in task.Assignments)
                {
                    // An ID that is missing from Users, or a null Users, falls back to the
                    // unassigned label instead of leaving the task out of every group.
                    var user = Users?.FirstOrDefault(u => u.Id == userId);
                    var groupKey = user?.DisplayName ?? Resources.UnassignedLabel;
                    groupKeys.Add(groupKey);
                }
            }
            else
            {
                // Task is unassigned, add to Unassigned group
                groupKeys.Add(Resources.UnassignedLabel);
            }

            return groupKeys;
        }

        /// <summary>
        /// Gets all group keys for a task's assigned categories.
        /// A task with multiple categories should appear in each category's group.
        /// </summary>
        private List<string> GetGroupKeysForCategories(PlannerTask task, PlannerPlan plan)
        {
            var groupKeys = new List<string>();
            // If the plan is unknown, an empty name dictionary is passed, and GetCategoryName
            // works without any custom names.
            var customNames = plan?.CategoryNames ?? ReadOnlyDictionary<EmjPlannerCategory, string>.Empty();

            // A null or empty AppliedCategories puts the task under the no-category label, so
            // every task lands in at least one group.
            if (task.AppliedCategories?.Any() == true)
            {
                // Add task to each category's group
                foreach (var category in task.AppliedCategories)
                {
                    var groupKey = PlannerTaskUtilities.GetCategoryName(category, customNames);
                    groupKeys.Add(groupKey);
                }
            }
            else
            {
                // Task has no categories, add to No Category group
                groupKeys.Add(Resources.NoCategoryLabel);
            }

            return groupKeys;
        }

        /// <summary>
        /// Gets the group key for a task based on the grouping field.
        /// </summary>
        private string GetGroupKey(PlannerTask task, string groupByFieldId, PlannerPlan plan)
        {
            // Returns a single display string per task, and GroupTasksByField uses it directly as
            // the dictionary key. Tasks whose values render to the same string therefore share a
            // group.
            switch (groupByFieldId)
            {
                case PlannerKeys.Priority:
                    // MapToText returns null when the task has no priority or the priority has no
                    // default name. Either case falls back to the ungrouped label.
                    return MapToText(task.Priority) ?? Resources.UngroupedLabel;

                case PlannerKeys.BucketId:
                    // The bucket is looked up only inside the task's own plan. An unknown plan or
                    // an unmatched BucketId gives the no-bucket label.
                    return (plan?.Buckets ?? Enumerable.Empty<PlannerBucket>()).FirstOrDefault(b => b.Id == task.BucketId)?.Name ?? Resources.NoBucketLabel;

                case PlannerKeys.Assignments:
                    if (task.Assignments?.Any() == true)
                    {
                        // In this single-key path, only the first assignee decides the group, and
                        // any others are ignored.
                        var firstUserId = task.Assignments.FirstOrDefault();
                        var user = Users?.FirstOrDefault(u => u.Id == firstUserId);
                        return user?.DisplayName ?? Resources.UnassignedLabel;
                    }
                    return Resources.UnassignedLabel;

                case PlannerKeys.Categories:
                    // Categories are handled separately in GroupTasksByField to support multiple group membership
                    var customNames = plan?.CategoryNames ?? ReadOnlyDictionary<EmjPlannerCategory, string>.Empty();
                    // This single-key path keeps only the first applied category. A null or empty
                    // list leaves category null and gives the no-category label.
                    var category = task.AppliedCategories?.FirstOrDefault();
                    if (category.HasValue)
                    {
                        return PlannerTaskUtilities.GetCategoryName(category.Value, customNames);
                    }
                    return Resources.NoCategoryLabel;

                case PlannerKeys.PercentComplete:
                    // Group by completion status
                    if (!task.PercentComplete.HasValue || task.PercentComplete.Value == 0)
                        return Resources.NotStartedLabel;
                    else if (task.PercentComplete.Value < 100)
                        return Resources.InProgressLabel;
                    else
                        return Resources.CompletedLabel;

                case PlannerKeys.StartDateTime:
                    // A value equal to default(DateTimeOffset) is treated as having no date. Any
                    // other value is formatted from its own date part, with no time-zone
                    // conversion, so tasks due on the same day share a group.
                    if (task.StartDateTime.HasValue && task.StartDateTime.Value != default(DateTimeOffset))
                        return task.StartDateTime.Value.ToString("yyyy-MM-dd");
                    // Tasks with no start date, or with a default one, all gather under one label.
                    return Resources.NoStartDateLabel;

                case PlannerKeys.DueDateTime:
                    if (task.DueDateTime.HasValue && task.DueDateTime.Value != default(DateTimeOffset))
                        return task.DueDateTime.Value.ToString("yyyy-MM-dd");
                    return Resources.NoDueDateLabel;

                case PlannerKeys.PlanId:
                    // The plan title is resolved from Plans. A task whose plan is not loaded goes
                    // under the no-plan label.
                    return plan?.Title ?? Resources.NoPlanLabel;

                default:
                    return Resources.UngroupedLabel;
            }
        }

        /// <summary>
        /// Gets sort order for special group names (to put them near top or bottom).
        /// </summary>
        private int GetGroupSortOrder(string groupKey, string groupByFieldId)
        {
            // Priority: Urgent > Important > Medium > Low
            if (groupByFieldId == PlannerKeys.Priority)
            {
                // Ranks follow c_priority. A task with no priority gets the ungrouped key, which
                // matches none of these ranks and sorts with rank 0.
                if (groupKey == MapToText(EmjPlannerPriority.Urgent)) return 1;
                // Each rank is compared with the text that MapToText produces for that priority.
                // Grouping keys and sort keys therefore match only while both go through the same
                // PriorityDefaultNames lookup.
                if (groupKey == MapToText(EmjPlannerPriority.Important)) return 2;
                if (groupKey == MapToText(EmjPlannerPriority.Medium)) return 3;
                if (groupKey == MapToText(EmjPlannerPriority.Low)) return 4;
            }

            // Progress: Not Started > In Progress > Completed
            if (groupByFieldId == PlannerKeys.PercentComplete)
            {
                // These three labels are exactly the ones GetGroupKey returns for PercentComplete,
                // so every progress group receives a rank from 1 to 3.
                if (groupKey == Resources.NotStartedLabel) return 1;
                if (groupKey == Resources.InProgressLabel) return 2;
                if (groupKey == Resources.CompletedLabel) return 3;
            }

            // Any key not ranked above returns 0, which places it ahead of ranked keys. Among
            // rank-0 keys, the ThenBy in GroupTasksByField decides the order.
            return 0; // Other sorting handled by ThenBy(kvp => kvp.Key)
        }

        /// <summary>
        /// Creates a group parent topic that will contain subtopics.
        /// </summary>
        private JObject CreateGroupParentTopic(string groupName, string groupByFieldId)
        {
            // The display name is used both as the topic Name and as the prefix of its visible
            // text.
            var fieldDisplayName = GetGroupParentFieldDisplayName(groupByFieldId);

            // The ID is built from both the field and the group name, so each group under one
            // field gets its own ID. The text value reads as the field name, a colon, then the
            // group name. It is marked read-only, so TranslateToTask ignores it.
            return new JObject
            {
                { BaseConstants.ObjectKeys.ID, PlannerTopicUtilities.BuildGroupTopicId(groupByFieldId, groupName) },
                { BaseConstants.ObjectKeys.Name, fieldDisplayName },
                { BaseConstants.ObjectKeys.Group, groupName },
                { BaseConstants.ObjectKeys.Text, new JArray(new JObject {
                    { BaseConstants.ObjectKeys.ReadOnly, true },
                    { BaseConstants.ObjectKeys.ValueType, BaseConstants.ValueTypes.TextType },
                    { BaseConstants.ObjectKeys.MultipleValues, false },
                    { BaseConstants.ObjectKeys.Values, new JArray(fieldDisplayName + ": " + groupName) } }) }
            };
        }

        /// <summary>
        /// Gets display name for group parent topic field.
        /// </summary>
        private string GetGroupParentFieldDisplayName(string fieldId)
        {
            // For percentComplete, use the progress label
            if (fieldId == PlannerKeys.PercentComplete)
            {
                // Progress groups are keyed by status labels rather than by percentages, so they
                // get a progress label instead of the field's own name.
                return Resources.ProgressLabel;
            }

            // For assignments, use the assigned-to label
            if (fieldId == PlannerKeys.Assignments)
            {
                return Resources.AssignedToLabel;
            }

            // For categories, use the label-is label
            if (fieldId == PlannerKeys.Categories)
            {
                return Resources.LabelIsLabel;
            }

            // Any other field uses its standard Planner field name.
            return PlannerFieldUtilities.GetFieldName(fieldId);
        }

        /// <summary>
        /// Adds task count to a topic object if showCount is true.
        /// </summary>
        internal static void AddTaskCount(JToken topicObject, bool showCount, int count)
        {
            // A false showCount or a null token leaves the topic unchanged, and so does any token
            // that is not a JObject.
            if (!showCount || topicObject == null)
                return;

            if (topicObject is JObject jObject)
            {
                // Any existing Properties array is extended, so earlier properties are kept. Group
                // parent topics have none, so a new array is created for them.
                var properties = jObject[BaseConstants.ObjectKeys.Properties] as JArray ?? new JArray();
                properties.Add(new JObject
                {
                    { BaseConstants.ObjectKeys.ID, "resultCount" },
                    { BaseConstants.ObjectKeys.Name, Resources.CountPropertyName },
                    { BaseConstants.ObjectKeys.ReadOnly, true },
                    { BaseConstants.ObjectKeys.ValueType, BaseConstants.ValueTypes.NumberType },
                    { BaseConstants.ObjectKeys.Values, new JArray { count } }
                });
                // The assignment is what attaches a newly created array. For an existing array it
                // reassigns the same property.
                jObject[BaseConstants.ObjectKeys.Properties] = properties;
            }
        }

        /// <summary>
        /// Builds one topic object per task. It runs every mapping, sends each resulting field to
        /// the section its topic field belongs to, and then attaches only the sections that
        /// received data.
        /// </summary>
        internal JObject TranslateTask(PlannerTask task)
        {
            // Each section stays null until a field arrives for it, and null sections are left out
            // of the topic at the end.
            JArray resources = null;
            JArray properties = null;
            JArray tags = null;
            JArray icons = null;
            JArray hyperlinks = null;
            JArray relationships = null;
            JArray comments = null;
            JArray startDate = null;
            JArray dueDate = null;
            JArray text = null;
            JArray notes = null;
            JArray priority = null;
            JArray progress = null;
            // Appends a field to its section, creating the array on first use. Null field data is
            // ignored, so unsupported field pairings leave no trace. A topic field that is not in
            // the switch is dropped.
            var appendField = new Action<TopicField, JObject>((topicField, jData) =>
            {
                if (jData == null)
                    return;

                switch (topicField)
                {
                    case TopicField.Text:
                        text = text ?? new JArray();
                        text.Add(jData);
                        break;

                    case TopicField.Tags:
                        tags = tags ?? new JArray();
                        tags.Add(jData);
                        break;

                    case TopicField.Icons:
                        icons = icons ?? new JArray();
                        icons.Add(jData);
                        break;

                    case TopicField.Hyperlinks:
                        hyperlinks = hyperlinks ?? new JArray();
                        hyperlinks.Add(jData);
                        break;

                    // Every attribute-style topic field shares the single Properties section.
                    // Field IDs inside each entry tell them apart.
                    case TopicField.AttributeText1:
                    case TopicField.AttributeText2:
                    case TopicField.AttributeDate:
                    case TopicField.AttributeDateTime:
                    case TopicField.AttributeInt1:
                    case TopicField.AttributeInt2:
                    case TopicField.AttributeFloat1:
                    case TopicField.AttributeFloat2:
                    case TopicField.AttributeTextList:
                    case TopicField.AttributeBoolean1:
                        properties = properties ?? new JArray();
                        properties.Add(jData);
                        break;

                    case TopicField.Priority:
                        priority = priority ?? new JArray();
                        priority.Add(jData);
                        break;

                    case TopicField.Progress:
                        progress = progress ?? new JArray();
                        progress.Add(jData);
                        break;

                    case TopicField.StartDate:
                        startDate = startDate ?? new JArray();
                        startDate.Add(jData);
                        break;

                    case TopicField.DueDate:
                        dueDate = dueDate ?? new JArray();
                        dueDate.Add(jData);
                        break;

                    case TopicField.Resource:
                        resources = resources ?? new JArray();
                        resources.Add(jData);
                        break;

                    case TopicField.Notes:
                        notes = notes ?? new JArray();
                        notes.Add(jData);
                        break;

                    case TopicField.Comment:
                        comments = comments ?? new JArray();
                        comments.Add(jData);
                        break;
                }
            });

            foreach (var mapping in Mappings)
            {
                // A checklist mapping produces one field per check item. A task with null or empty
                // CheckItems contributes nothing for this mapping.
                if (mapping.FieldId == PlannerKeys.CheckListItems)
                {
                    var checkItems = task.CheckItems ?? Enumerable.Empty<PlannerCheckItem>();
                    foreach (var checkItem in checkItems)
                    {
                        var jFieldData = MapCheckItemToTopicField(mapping, task, checkItem);
                        appendField(mapping.TopicField, jFieldData);
                    }
                }
                else
                {
                    var jFieldData = MapTaskToTopicField(mapping, task);
                    appendField(mapping.TopicField, jFieldData);
                }
            }

            // The topic ID combines the plan ID and the task ID.
            var topicObject = new JObject()
            {
                { BaseConstants.ObjectKeys.ID, PlannerTopicUtilities.BuildTaskTopicId(task.PlanId, task.Id) }
            };

            // Sections are added in the order listed, skipping nulls. The Notes section is stored
            // under the NotesHtml key, and hyperlinks under Links.
            new Dictionary<string, JArray>()
            {
                { BaseConstants.ObjectKeys.Text, text },
                { BaseConstants.ObjectKeys.Tags, tags },
                { BaseConstants.ObjectKeys.Icons, icons },
                { BaseConstants.ObjectKeys.Links, hyperlinks },
                { BaseConstants.ObjectKeys.Relationships, relationships },
                { BaseConstants.ObjectKeys.Properties, properties },
                { BaseConstants.ObjectKeys.Priority, priority },
                { BaseConstants.ObjectKeys.Progress, progress },
                { BaseConstants.ObjectKeys.StartDate, startDate },
                { BaseConstants.ObjectKeys.DueDate, dueDate },
                { BaseConstants.ObjectKeys.Resources, resources },
                { BaseConstants.ObjectKeys.NotesHtml, notes },
                { BaseConstants.ObjectKeys.Comments, comments }
            }.Where(kvp => kvp.Value != null).ForEach(kvp => topicObject.Add(kvp.Key, kvp.Value));

            return topicObject;
        }

        /// <summary>
        /// Builds a sparse PlannerTask whose only set fields are the ones found in editable topic
        /// data, with Id always set. Returns null when nothing changed, so callers can skip the
        /// update.
        /// </summary>
        internal PlannerTask TranslateToTask(JObject jTopicData, string taskId)
        {
            var task = new PlannerTask
            {
                Id = taskId
            };
            var checkItems = new List<PlannerCheckItem>();
            var hasBaseFieldChange = false;
            var hasCheckItemChange = false;
            // Only non-empty arrays are inspected. Scalar topic properties and empty sections are
            // skipped.
            foreach (var jTopicSection in jTopicData.Properties().Where(j => j.Value.Type == JTokenType.Array && j.Value.HasValues))
            {
                // The section name must be one that c_topicEditableSections derives from a variant
                // that is not read-only.
                if (c_topicEditableSections.Value.Any(v => v == jTopicSection.Name))
                {
                    foreach (var jFieldData in ((JArray)jTopicSection.Value).Where(j => j.Type == JTokenType.Object).Cast<JObject>())
                    {
                        // Fields flagged read-only are skipped. A field with no ReadOnly key
                        // counts as editable.
                        if (!(jFieldData[BaseConstants.ObjectKeys.ReadOnly]?.Value<bool>() ?? false))
                        {
                            var fieldId = jFieldData[BaseConstants.ObjectKeys.ID]?.Value<string>();
                            var taskFieldId = string.Empty;
                            var checkItemId = string.Empty;
                            // The field ID is tried first as a plain task field, then as a check
                            // item field. An ID that matches neither is ignored.
                            if (PlannerTopicUtilities.TryParseFieldId(fieldId, out taskFieldId))
                            {
                                var changed = MapTopicFieldToTask(jFieldData, taskFieldId, task);
                                hasBaseFieldChange |= changed;
                            }
                            else if (PlannerTopicUtilities.TryParseCheckItemFieldId(fieldId, out taskFieldId, out checkItemId))
                            {
                                // Check item edits collect in the shared checkItems list. Several
                                // fields for the same check item update one entry.
                                var changed = MapTopicFieldToCheckItem(jFieldData, taskFieldId, checkItemId, checkItems);
                                hasCheckItemChange |= changed;
                            }
                        }
                    }
                }
            }

            // CheckItems is assigned only when some check item changed, so a task without check
            // item edits leaves it unset.
            if (hasCheckItemChange)
                task.CheckItems = checkItems;

            var hasTaskChange = hasBaseFieldChange || hasCheckItemChange;
            if (!hasTaskChange)
                return null;

            return task;
        }

        /// <summary>
        /// Reads each mapped field from a live topic rather than from JSON. As in TranslateToTask,
        /// it returns null when no mapping set a value.
        /// </summary>
        internal PlannerTask TranslateToSendTask(ITopicReader topic, string taskId)
        {
            var task = new PlannerTask
            {
                Id = taskId
            };

            var hasBaseFieldChange = false;
            foreach (var mapping in Mappings)
            {
                // Mappings are applied in order. A later mapping for the same Planner field
                // overwrites the value an earlier one set.
                var changed = MapTopicFieldToTask(topic, mapping, task);
                hasBaseFieldChange |= changed;
            }

            var hasTaskChange = hasBaseFieldChange;
            if (!hasTaskChange)
                return null;

            return task;
        }

        #endregion

        #region Private properties

        /// <summary>
        /// Numeric ranks from 1 (Urgent) to 4 (Low). They are used to write the topic priority and
        /// read it back, and they match the order GetGroupSortOrder uses. No rank is 0, which the
        /// MapToPriority(int) lookup relies on.
        /// </summary>
        internal static IReadOnlyDictionary<EmjPlannerPriority, int> c_priority = new Dictionary<EmjPlannerPriority, int>
            {
                { EmjPlannerPriority.Urgent, 1 },
                { EmjPlannerPriority.Important, 2 },
                { EmjPlannerPriority.Medium, 3 },
                { EmjPlannerPriority.Low, 4 }
            };
        /// <summary>
        /// Extends a field's allowed topic fields with flags. IsReadOnly defaults to true.
        /// IsMappedDefault is set only by c_sendToVariants.
        /// </summary>
        internal class MappingVariant : BaseFieldMappingVariant
        {
            public bool IsMappedDefault { get; set; }
            /// <summary>
            /// This value is copied into each emitted field's ReadOnly flag, and it also decides
            /// which sections TranslateToTask will read.
            /// </summary>
            public bool IsReadOnly { get; set; } = true;
        }

        /// <summary>
        /// Lists, for each Planner field, the topic fields that may carry it. Only PlanId, BucketId
        /// and CheckListItems are marked editable, so only their topic fields produce editable
        /// sections. MapTaskToTopicField needs an entry here for every field it receives.
        /// </summary>
        internal static readonly Lazy<IEnumerable<MappingVariant>> c_variants = new Lazy<IEnumerable<MappingVariant>>(() => new List<MappingVariant>
            {
                new MappingVariant { FieldId = PlannerKeys.Title, TopicFieldVariants = EnumerableUtilities.Create(TopicField.Text, TopicField.AttributeText1) },
                new MappingVariant { FieldId = PlannerKeys.Description,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Notes, TopicField.AttributeText1) },
                new MappingVariant { FieldId = PlannerKeys.Categories,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Tags, TopicField.AttributeText1) },
                new MappingVariant { FieldId = PlannerKeys.PlanId, IsReadOnly = false,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.AttributeText1) },
                new MappingVariant { FieldId = PlannerKeys.BucketId, IsReadOnly = false,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Tags, TopicField.AttributeTextList) },
                new MappingVariant { FieldId = PlannerKeys.DueDateTime,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.DueDate, TopicField.AttributeDate, TopicField.AttributeText1) },
                new MappingVariant { FieldId = PlannerKeys.StartDateTime,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.StartDate, TopicField.AttributeDate, TopicField.AttributeText1) },
                new MappingVariant { FieldId = PlannerKeys.Assignments,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Resource, TopicField.AttributeText1) },
                new MappingVariant { FieldId = PlannerKeys.Priority,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Priority, TopicField.Tags, TopicField.AttributeInt1) },
                new MappingVariant { FieldId = PlannerKeys.PercentComplete,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Progress, TopicField.AttributeFloat1, TopicField.AttributeInt1) },
                new MappingVariant { FieldId = PlannerKeys.TaskWebUrl,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Hyperlinks) },
                new MappingVariant { FieldId = PlannerKeys.CheckListItems, IsReadOnly = false,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.AttributeTextList, TopicField.AttributeBoolean1) }
            });
        internal static readonly Lazy<IEnumerable<MappingVariant>> c_sendToVariants = new Lazy<IEnumerable<MappingVariant>>(() =>
        {
            // Built from c_variants. It marks title, description, priority, progress, web URL and
            // both dates as mapped by default. It also narrows the start and due dates to
            // date-typed topic fields, dropping their text variant.
            var variants = c_variants.Value.ToList();
            variants.First(v => v.FieldId == PlannerKeys.Title).IsMappedDefault = true;
            variants.First(v => v.FieldId == PlannerKeys.Description).IsMappedDefault = true;
            variants.First(v => v.FieldId == PlannerKeys.Priority).IsMappedDefault = true;
            variants.First(v => v.FieldId == PlannerKeys.PercentComplete).IsMappedDefault = true;
            variants.First(v => v.FieldId == PlannerKeys.TaskWebUrl).IsMappedDefault = true;
            var startDate = variants.First(v => v.FieldId == PlannerKeys.StartDateTime);
            startDate.IsMappedDefault = true;
            startDate.TopicFieldVariants = EnumerableUtilities.Create(TopicField.StartDate, TopicField.AttributeDate);
            var dueDate = variants.First(v => v.FieldId == PlannerKeys.DueDateTime);
            dueDate.IsMappedDefault = true;
            dueDate.TopicFieldVariants = EnumerableUtilities.Create(TopicField.DueDate, TopicField.AttributeDate);
            return variants;
        });

        /// <summary>
        /// Maps the topic fields of every editable variant to JSON section names through
        /// c_topicFieldToObjectFieldName, then removes duplicates.
        /// </summary>
        internal static readonly Lazy<IEnumerable<string>> c_topicEditableSections = new Lazy<IEnumerable<string>>(() =>
            c_variants.Value.Where(v => !v.IsReadOnly)
                    .SelectMany(v => v.TopicFieldVariants)
                    .Select(tf =>
                    {
                        var sectionName = string.Empty;
                        // A topic field with no section name leaves sectionName empty, and the
                        // filter below drops it.
                        RemoteDataConstants.c_topicFieldToObjectFieldName.TryGetValue(tf, out sectionName);
                        return sectionName;
                    })
                    .Where(sn => !string.IsNullOrEmpty(sn))
                    .Distinct()
                    .ToList());

        #endregion

        #region Private methods

        /// <summary>
        /// Translates Planner task field values to appropriate Mind Manager topic field value.
        /// </summary>
        private JObject MapTaskToTopicField(BaseFieldMapping mapping, PlannerTask task)
        {
            // The plan is looked up on every call, once per mapping per task, to resolve category
            // names, bucket names and the plan title.
            var plan = Plans?.FirstOrDefault(p => p.Id == task.PlanId);
            var fieldId = mapping.FieldId;
            var taskFieldName = PlannerFieldUtilities.GetFieldName(fieldId);
            // FindFieldVariants returns null for a field ID that is absent from c_variants. The
            // initializer below reads IsReadOnly from it, so every mapping must use a field ID
            // listed there.
            var mappingVariant = FindFieldVariants(fieldId);
            // Defaults to a single text value. Cases below override the value type or the
            // multiple-values flag where the field needs it.
            var jTopicFieldData = new JObject
            {
                { BaseConstants.ObjectKeys.ID, PlannerTopicUtilities.BuildFieldId(fieldId) },
                { BaseConstants.ObjectKeys.Name, taskFieldName },
                { BaseConstants.ObjectKeys.ReadOnly, mappingVariant.IsReadOnly },
                { BaseConstants.ObjectKeys.MultipleValues, false },
                { BaseConstants.ObjectKeys.ValueType, BaseConstants.ValueTypes.TextType }
            };

            var values = new JArray();
            var allowedValues = new JArray();
            // Each case fills values only for the topic fields it supports. Any other pairing
            // leaves values empty, and the field is returned as null.
            switch (fieldId)
            {
                case PlannerKeys.Title:
                    switch (mapping.TopicField)
                    {
                        case TopicField.Text:
                        case TopicField.AttributeText1:
                            values.Add(MapToText(task.Title));
                            break;
                    }
                    break;
                case PlannerKeys.Description:
                    switch (mapping.TopicField)
                    {
                        // Only Notes produces a value for the description. Any other topic field
                        // leaves values empty, so the field is dropped.
                        case TopicField.Notes:
                            values.Add(MapToNotes(task.Description));
                            break;
                    }
                    break;
                case PlannerKeys.Categories:
                    var customNames = plan?.CategoryNames ?? ReadOnlyDictionary<EmjPlannerCategory, string>.Empty();
                    var categories = task.AppliedCategories?.Select(c => PlannerTaskUtilities.GetCategoryName(c, customNames)).ToList();
                    switch (mapping.TopicField)
                    {
                        case TopicField.Tags:
                            // An empty string is written when there are no categories, so the
                            // field is still emitted and existing tags can be cleared.
                            if (categories != null && categories.Any())
                            {
                                jTopicFieldData[BaseConstants.ObjectKeys.MultipleValues] = true;
                                values.AddRange(categories.Select(c => MapToText(c)));
                            }
                            else
                            {
                                values.Add(string.Empty);
                            }
                            // The allowed values are every category enum value under the plan's
                            // display names, whether or not the task uses it.
                            allowedValues.AddRange(EnumUtilities.Enumerate<EmjPlannerCategory>().Select(c => PlannerTaskUtilities.GetCategoryName(c, customNames)));
                            break;
                        case TopicField.AttributeText1:
                            if (categories != null && categories.Any())
                                values.AddRange(categories.Select(c => MapToText(c)));
                            else
                                values.Add(string.Empty);
                            break;
                    }
                    break;
                case PlannerKeys.PlanId:
                    switch (mapping.TopicField)
                    {
                        case TopicField.AttributeText1:
                            // An unknown plan gives an empty text value rather than dropping the
                            // field.
                            values.Add(MapToText(plan?.Title ?? string.Empty));
                            break;
                    }
                    break;
                case PlannerKeys.BucketId:
                    var buckets = plan?.Buckets ?? Enumerable.Empty<PlannerBucket>();
                    var bucket = buckets.FirstOrDefault(b => b.Id == task.BucketId);
                    switch (mapping.TopicField)
                    {
                        case TopicField.Tags:
                        case TopicField.AttributeTextList:
                            // The current bucket name, or the no-bucket label, is offered together
                            // with all bucket names of the task's plan as allowed values.
                            values.Add(MapToText(bucket?.Name ?? Resources.NoBucketLabel));
                            allowedValues.AddRange(buckets.Select(b => MapToText(b.Name)));
                            break;
                    }
                    break;
                case PlannerKeys.DueDateTime:
                case PlannerKeys.StartDateTime:
                    // Start and due dates share one path. Only the date read from the task depends
                    // on the field ID.
                    var taskDate = (fieldId == PlannerKeys.StartDateTime) ? task.StartDateTime : task.DueDateTime;
                    switch (mapping.TopicField)
                    {
                        case TopicField.AttributeDate:
                        case TopicField.AttributeDateTime:
                            // AttributeDate declares a date value and AttributeDateTime a datetime
                            // value. In both cases the value goes through MapToLocalDateTime.
                            jTopicFieldData[BaseConstants.ObjectKeys.ValueType] = (mapping.TopicField == TopicField.AttributeDate) ? "date" : "datetime";
                            values.Add(MapToLocalDateTime(taskDate));
                            break;
                        case TopicField.StartDate:
                        case TopicField.DueDate:
                            jTopicFieldData[BaseConstants.ObjectKeys.ValueType] = "date";
                            values.Add(MapToLocalDateTime(taskDate));
                            break;
                    }
                    break;
                case PlannerKeys.Assignments:
                    var users = Users ?? Enumerable.Empty<PlannerUser>();
                    var translator = new PlannerUserMapping();
                    switch (mapping.TopicField)
                    {
                        case TopicField.Resource:
                            jTopicFieldData[BaseConstants.ObjectKeys.MultipleValues] = true;
                            // Every known user is allowed. The current value lists only the task's
                            // assignees that exist in Users, and unknown IDs are dropped.
                            allowedValues = translator.TranslateUsers(users);
                            values = translator.TranslateUsers((task.Assignments ?? Enumerable.Empty<string>()).Select(uid => users.FirstOrDefault(u => u.Id == uid)).Where(u => u != null));
                            // A null placeholder keeps the field present when no assignee
                            // resolves, so the client can still show an empty resource.
                            if (!values.Any())
                                values.Add(null);
                            break;
                    }
                    break;
                case PlannerKeys.Priority:
                    switch (mapping.TopicField)
                    {
                        case TopicField.Tags:
                        case TopicField.AttributeTextList:
                            // Text forms use the default priority name, and every priority name is
                            // an allowed value. A task without a priority writes a null value.
                            values.Add(MapToText(task.Priority));
                            allowedValues.AddRange(EnumUtilities.Enumerate<EmjPlannerPriority>().Select(v => MapToText(v)));
                            break;
                        case TopicField.Priority:
                            jTopicFieldData[BaseConstants.ObjectKeys.ValueType] = BaseConstants.ValueTypes.NumberType;
                            // The numeric form uses the c_priority rank. For example, Important
                            // writes 2.
                            values.Add(MapToNumberPriority(task.Priority));
                            break;
                    }
                    break;
                case PlannerKeys.PercentComplete:
                    switch (mapping.TopicField)
                    {
                        case TopicField.Progress:
                            jTopicFieldData[BaseConstants.ObjectKeys.ValueType] = BaseConstants.ValueTypes.IntegerType;
                            if (task.PercentComplete.HasValue)
                                values.Add(MapToPercentComplete(task.PercentComplete.Value));
                            break;
                        case TopicField.AttributeFloat1:
                            jTopicFieldData[BaseConstants.ObjectKeys.ValueType] = BaseConstants.ValueTypes.PercentageType;
                            if (task.PercentComplete.HasValue)
                                values.Add(MapToPercentComplete(task.PercentComplete.Value) / 100f);
                            else
                                values.Add(null);
                            break;
                    }
                    break;
                case PlannerKeys.TaskWebUrl:
                    switch (mapping.TopicField)
                    {
                        case TopicField.Hyperlinks:
                            // The link text is the task title, and the URL is built from the plan
                            // ID and the task ID.
                            values.Add(new JObject
                            {
                                { BaseConstants.ObjectKeys.Text, MapToText(task.Title) },
                                { BaseConstants.ObjectKeys.ValueUrl, PlannerTaskUtilities.BuildTaskWebUrl(task.PlanId, task.Id) }
                            });
                            break;
                    }
                    break;
                case PlannerKeys.CheckListItems:
                    // Checklist fields come from MapCheckItemToTopicField instead, so here values
                    // stay empty and null is returned.
                    break;
            }

            // Allowed values are attached even when they are empty. When there are no values at
            // all, null is returned, and appendField ignores it.
            if (values.Any())
            {
                jTopicFieldData[BaseConstants.ObjectKeys.Values] = values;
                jTopicFieldData[BaseConstants.ObjectKeys.AllowedValues] = allowedValues;
            }
            else
            {
                jTopicFieldData = null;
            }

            return jTopicFieldData;
        }

        private JObject MapCheckItemToTopicField(BaseFieldMapping mapping, PlannerTask task, PlannerCheckItem checkItem)
        {
            var fieldId = mapping.FieldId;
            // The check item's own title serves as the field name, so each check item appears as a
            // separately named field.
            var taskFieldName = checkItem.Title;
            var mappingVariant = FindFieldVariants(fieldId);
            var values = new JArray();
            var allowedValues = new JArray();
            var jTopicFieldData = new JObject
            {
                { BaseConstants.ObjectKeys.ID, PlannerTopicUtilities.BuildCheckItemFieldId(fieldId, checkItem.Id) },
                { BaseConstants.ObjectKeys.Name, taskFieldName },
                { BaseConstants.ObjectKeys.ReadOnly, mappingVariant.IsReadOnly },
                { BaseConstants.ObjectKeys.MultipleValues, false },
                { BaseConstants.ObjectKeys.ValueType, BaseConstants.ValueTypes.TextType }
            };

            switch (mapping.TopicField)
            {
                case TopicField.AttributeTextList:
                    // The text-list form offers the check item labels as choices, and shows the
                    // label that matches the item's checked state.
                    allowedValues.AddRange(GetCheckItemLabelNames());
                    values.Add(MapToCheckItemLabel(checkItem.IsChecked));
                    break;
                case TopicField.AttributeBoolean1:
                    // The boolean form stores the checked state directly.
                    jTopicFieldData[BaseConstants.ObjectKeys.ValueType] = BaseConstants.ValueTypes.BooleanType;
                    values.Add(MapToBoolean(checkItem.IsChecked));
                    break;
            }

            if (values.Any())
            {
                jTopicFieldData[BaseConstants.ObjectKeys.Values] = values;
                jTopicFieldData[BaseConstants.ObjectKeys.AllowedValues] = allowedValues;
            }
            else
            {
                jTopicFieldData = null;
            }

            return jTopicFieldData;
        }

        /// <summary>
        /// Applies one JSON field to the sparse task and reports whether it set anything. A missing
        /// Values array changes nothing.
        /// </summary>
        private bool MapTopicFieldToTask(JObject topicFieldData, string taskFieldId, PlannerTask task)
        {
            var hasChanged = false;
            var values = topicFieldData[BaseConstants.ObjectKeys.Values] as JArray;
            if (values == null)
                return hasChanged;

            // Bucket names below are looked up in the first entry of Plans only.
            var plan = Plans?.FirstOrDefault();
            // When several values are present, the last one is used.
            var value = values.LastOrDefault();
            var hasValue = (value != null);
            var valueType = topicFieldData[BaseConstants.ObjectKeys.ValueType]?.Value<string>() ?? string.Empty;
            switch (taskFieldId)
            {
                case PlannerKeys.Title:
                    // An empty Values array clears the title to an empty string. A value that
                    // GetTextValue cannot read as text leaves the title unchanged.
                    var title = hasValue ? BaseMappingUtilities.GetTextValue(value)?.Value<string>() : string.Empty;
                    hasChanged = title != null;
                    if (!hasChanged)
                        break;

                    task.Title = title;
                    break;
                case PlannerKeys.Description:
                    var description = hasValue ? BaseMappingUtilities.GetTextValue(value)?.Value<string>() : string.Empty;
                    hasChanged = description != null;
                    if (!hasChanged)
                        break;

                    task.Description = description;
                    break;
                case PlannerKeys.BucketId:
                    var buckets = plan?.Buckets;
                    // A missing plan, a plan without buckets, or no value leaves the bucket
                    // unchanged.
                    if (!(buckets != null && hasValue))
                        break;

                    var bucketName = BaseMappingUtilities.GetTextValue(value)?.Value<string>();
                    // The name must match exactly. An unknown bucket name changes nothing.
                    var bucketId = buckets.FirstOrDefault(b => b.Name == bucketName)?.Id;
                    hasChanged = bucketId != null;
                    if (!hasChanged)
                        break;

                    task.BucketId = bucketId;
                    break;
                case PlannerKeys.Assignments:
                    // Each value may be an object carrying an ID and a name, or a plain name
                    // string. A missing ID is resolved by a case-insensitive display-name match.
                    // Unresolved entries are dropped and duplicates removed. The field always
                    // counts as changed, so an empty result clears the assignments.
                    task.Assignments = values.Where(v => v != null)
                            .Select((JToken v) =>
                            {
                                string userId = null;
                                string userName = null;
                                if (v is JObject jUserWithId)
                                {
                                    userId = jUserWithId[BaseConstants.ObjectKeys.ID]?.Value<string>();
                                    userName = jUserWithId[BaseConstants.ObjectKeys.Name]?.Value<string>();
                                }
                                else if (v is JValue jUserName)
                                {
                                    userName = jUserName.Value<string>();
                                }
                                if (string.IsNullOrEmpty(userId))
                                {
                                    userId = Users.FirstOrDefault(u => u.DisplayName.Equals(userName, StringComparison.OrdinalIgnoreCase))?.Id;
                                }
                                return userId;
                            })
                            .Where(uid => !string.IsNullOrEmpty(uid))
                            .Distinct()
                            .ToList();
                    hasChanged = true;
                    break;
                case PlannerKeys.DueDateTime:
                case PlannerKeys.StartDateTime:
                    DateTime taskDate = default(DateTime);
                    // No value counts as a change that clears the date. A value that will not
                    // parse as a DateTime leaves the date untouched.
                    hasChanged = !hasValue || (value is JValue jValue && jValue.TryValue(out taskDate));
                    if (!hasChanged)
                        break;

                    // A parsed default DateTime is treated like an empty value, and the date is
                    // reset to default(DateTimeOffset).
                    hasValue = taskDate != default(DateTime);
                    if (hasValue)
                    {
                        taskDate = taskDate.UtcToLocalTime();
                        // For date-typed fields, the time of day is dropped after UtcToLocalTime.
                        if (valueType == BaseConstants.ValueTypes.DateType)
                            taskDate = taskDate.Date;
                    }
                    if (taskFieldId == PlannerKeys.StartDateTime)
                    {
                        task.StartDateTime = !hasValue ? default(DateTimeOffset) : taskDate;
                    }
                    else
                    {
                        task.DueDateTime = !hasValue ? default(DateTimeOffset) : taskDate;
                    }
                    break;
                case PlannerKeys.Priority:
                    EmjPlannerPriority? priority = null;
                    if (hasValue)
                    {
                        // Integers are read as c_priority ranks; anything else is read as a
                        // priority name. For example, 2 gives Important, while 7 or an unknown
                        // name gives null.
                        if (value.Type == JTokenType.Integer)
                        {
                            var priorityValue = value.Value<int?>();
                            if (priorityValue != null)
                            {
                                priority = MapToPriority(priorityValue.Value);
                            }
                        }
                        else
                        {
                            var text = BaseMappingUtilities.GetTextValue(value)?.Value<string>();
                            priority = MapToPriority(text);
                        }
                    }
                    // The fallback means every priority field updates the task, and it uses Low
                    // when nothing matched or no value was sent.
                    priority = priority ?? EmjPlannerPriority.Low;
                    hasChanged = priority != null;
                    if (!hasChanged)
                        break;

                    task.Priority = priority.Value;
                    break;
                case PlannerKeys.PercentComplete:
                    int? percentComplete = null;
                    if (hasValue)
                    {
                        if (value.Type == JTokenType.Integer)
                        {
                            // Integers are clamped, so 120 gives 100 and -3 gives 0.
                            percentComplete = MapToPercentComplete(value.Value<int?>());
                        }
                        else if (value.Type == JTokenType.Float)
                        {
                            var finalPercent = value.Value<float?>();
                            if (finalPercent != null)
                            {
                                // A float in the range (0, 1] is read as a fraction, so 0.755
                                // becomes 75.5 and then floors to 75. Zero or a value above 1 is
                                // read as a percentage, so 42.9 floors to 42.
                                if (finalPercent > 0 && finalPercent <= 1)
                                    finalPercent *= 100;
                                percentComplete = MapToPercentComplete((int)Math.Floor(finalPercent.Value));
                            }
                        }
                    }
                    // No value, or a value of any other type such as a string, leaves the
                    // percentage untouched.
                    hasChanged = percentComplete != null;
                    if (hasChanged)
                        task.PercentComplete = percentComplete;
                    break;
                case PlannerKeys.CheckListItems:
                    break;
            }
            return hasChanged;
        }

        /// <summary>
        /// Applies one mapping from a live topic to the sparse task and reports whether a value was
        /// set. Property-based topic fields are found by the field's default name.
        /// </summary>
        private bool MapTopicFieldToTask(ITopicReader topic, BaseFieldMapping mapping, PlannerTask task)
        {
            var hasChanged = false;
            var fieldId = mapping.FieldId;
            var taskFieldName = string.Empty;
            // When the field ID has no default name, taskFieldName becomes null, and the property
            // lookups below find nothing.
            BaseConstants.FieldDefaultNames.TryGetValue(fieldId, out taskFieldName);

            switch (fieldId)
            {
                case PlannerKeys.Title:
                    string title = null;
                    switch (mapping.TopicField)
                    {
                        case TopicField.Text:
                            title = topic.Text ?? string.Empty;
                            break;
                        case TopicField.AttributeText1:
                            // If the attribute property is missing or has no value, the title
                            // falls back to the topic text. Both the text and attribute forms
                            // always set a title.
                            var titleProperty = topic.Properties.FirstOrDefault(p => p.Name == taskFieldName);
                            if (titleProperty != null && titleProperty.HasValue)
                                title = titleProperty.DisplayValue;
                            if (title == null)
                                title = topic.Text ?? string.Empty;
                            break;
                    }
                    if (title != null)
                    {
                        task.Title = title;
                        hasChanged = true;
                    }
                    break;
                case PlannerKeys.Description:
                    if (mapping.TopicField != TopicField.Notes)
                        break;

                    // A topic that has no text note leaves the description unchanged. An existing
                    // note with no plain text clears it.
                    var notes = (topic as INotes)?.GetNote(FormattedTextType.Text);
                    if (notes == null)
                        break;

                    task.Description = notes.PlainText ?? string.Empty;
                    hasChanged = true;
                    break;
                case PlannerKeys.Assignments:
                    if (mapping.TopicField != TopicField.Resource)
                        break;

                    // Resources are matched to users by case-insensitive display name, and
                    // unmatched names are dropped. The assignments are always replaced, even by an
                    // empty list.
                    task.Assignments = topic.Task.Resources.Select(r => Users.FirstOrDefault(u => u.DisplayName.Equals(r.Name, StringComparison.OrdinalIgnoreCase)))
                            .Where(u => u != null)
                            .Select(u => u.Id)
                            .Distinct()
                            .ToList();
                    hasChanged = true;
                    break;
                case PlannerKeys.DueDateTime:
                case PlannerKeys.StartDateTime:
                    DateTime? taskDate = null;
                    switch (mapping.TopicField)
                    {
                        case TopicField.AttributeDate:
                        case TopicField.AttributeDateTime:
                            var dateValue = topic.Properties.FirstOrDefault(p => p.Name == taskFieldName)?.Value;
                            // Only a property whose value is a DateTime is used. Any other value
                            // leaves the date unchanged.
                            if (dateValue != null && dateValue is DateTime)
                                taskDate = (DateTime)dateValue;
                            break;
                        case TopicField.StartDate:
                        case TopicField.DueDate:
                            // The topic's start date or due date is chosen by the topic field, not
                            // by the Planner field ID.
                            var dateKey = (mapping.TopicField == TopicField.StartDate) ? topic.Task.StartDate : topic.Task.DueDate;
                            if (dateKey != null)
                                taskDate = dateKey.Value;
                            break;
                    }
                    if (taskDate == null)
                        break;

                    if (fieldId == PlannerKeys.StartDateTime)
                        task.StartDateTime = taskDate.Value.UtcToLocalTime();
                    else
                        task.DueDateTime = taskDate.Value.UtcToLocalTime();

                    hasChanged = true;
                    break;
                case PlannerKeys.Priority:
                    EmjPlannerPriority? priority = null;
                    var hasPriority = false;
                    switch (mapping.TopicField)
                    {
                        case TopicField.Tags:
                            // The first tag whose name matches a priority name is used.
                            // hasPriority stays false, so if no tag matches, the priority is left
                            // unchanged.
                            priority = topic.Tags.Select(t => MapToPriority(t.Name)).FirstOrDefault(i => i != null);
                            break;
                        case TopicField.AttributeTextList:
                            var priorityText = topic.Properties.FirstOrDefault(p => p.Name == taskFieldName)?.DisplayValue;
                            if (priorityText != null)
                            {
                                // A property that exists but names no known priority still counts
                                // as set, so it falls back to Low below.
                                priority = MapToPriority(priorityText);
                                hasPriority = true;
                            }
                            break;
                        case TopicField.Priority:
                            var priValue = topic.Task.Priority;
                            priority = MapToPriority(priValue);
                            // NO_PRIORITY is not counted as set. A set priority whose number
                            // matches no rank becomes Low.
                            hasPriority = (priValue != null && priValue != Priority.NO_PRIORITY);
                            break;
                    }
                    if (hasPriority && priority == null)
                        priority = EmjPlannerPriority.Low;
                    if (priority == null)
                        break;

                    task.Priority = priority;
                    hasChanged = true;
                    break;
                case PlannerKeys.PercentComplete:
                    int? percentComplete = null;
                    switch (mapping.TopicField)
                    {
                        case TopicField.AttributeFloat1:
                            var floatProperty = topic.Properties.FirstOrDefault(p => p.Name == taskFieldName);
                            if (floatProperty != null && floatProperty.HasValue)
                            {
                                switch (floatProperty.Format)
                                {
                                    case PropertyFormat.Decimal:
                                        // The Decimal format holds a fraction, so 0.333 becomes
                                        // 33.3 and then floors to 33. The Integer format is used
                                        // as a percentage as is, and Number is floored. All three
                                        // are clamped to 0 through 100.
                                        var percent = (float)floatProperty.Value * 100f;
                                        percentComplete = MapToPercentComplete((int)Math.Floor(percent));
                                        break;
                                    case PropertyFormat.Integer:
                                        percentComplete = MapToPercentComplete((int)floatProperty.Value);
                                        break;
                                    case PropertyFormat.Number:
                                        percentComplete = MapToPercentComplete((int)Math.Floor((float)floatProperty.Value));
                                        break;
                                }
                            }
                            break;
                        case TopicField.Progress:
                            // The topic task's progress is clamped. A null progress leaves the
                            // percentage unchanged.
                            percentComplete = MapToPercentComplete(topic.Task.Progress);
                            break;
                    }
                    if (percentComplete != null)
                    {
                        task.PercentComplete = percentComplete;
                        hasChanged = true;
                    }
                    break;
            }
            return hasChanged;
        }

        /// <summary>
        /// Applies one check item field to the shared checkItems list and always reports a change
        /// for checklist fields.
        /// </summary>
        private bool MapTopicFieldToCheckItem(JObject topicFieldData, string taskFieldId, string checkItemId, IList<PlannerCheckItem> checkItems)
        {
            var hasChanged = false;
            var values = topicFieldData[BaseConstants.ObjectKeys.Values] as JArray;
            if (values == null)
                return hasChanged;

            var valuesAllowed = topicFieldData[BaseConstants.ObjectKeys.AllowedValues] as JArray;
            var value = values.LastOrDefault();
            var hasValue = (value != null);
            switch (taskFieldId)
            {
                case PlannerKeys.CheckListItems:
                    // Items are found or created by ID. If both a text-list field and a boolean
                    // field target the same item, the one processed later decides IsChecked.
                    var checkItem = checkItems.FirstOrDefault(i => i.Id == checkItemId);
                    if (checkItem == null)
                    {
                        checkItem = new PlannerCheckItem { Id = checkItemId };
                        checkItems.Add(checkItem);
                    }
                    // When no value is present, the item is marked unchecked.
                    bool? isChecked = false;
                    if (hasValue)
                    {
                        if (value.Type == JTokenType.String || value.Type == JTokenType.Object)
                        {
                            // Text and object values are read as labels and compared with the
                            // field's allowed labels, which default to an empty list when
                            // AllowedValues is missing. Any other token is read as a nullable
                            // boolean.
                            var completedLabels = valuesAllowed != null ? valuesAllowed.Select(v => BaseMappingUtilities.GetTextValue(v)?.Value<string>()).ToList() : null;
                            var allowedLabels = completedLabels ?? Enumerable.Empty<string>();
                            var selectedLabel = BaseMappingUtilities.GetTextValue(value)?.Value<string>();
                            isChecked = MapToCheckItemState(selectedLabel, allowedLabels);
                        }
                        else
                        {
                            isChecked = value.Value<bool?>();
                        }
                    }
                    checkItem.IsChecked = isChecked;
                    hasChanged = true;
                    break;
            }
            return hasChanged;
        }

        private MappingVariant FindFieldVariants(string fieldId)
        {
            // Returns the first variant for the field, or null when the field is not listed in
            // c_variants.
            return c_variants.Value.Where(v => v.FieldId == fieldId).FirstOrDefault();
        }

        private protected int? MapToPercentComplete(int? percentComplete)
        {
            int? finalPercentComplete = null;
            // Clamps the value to 0 through 100: 150 gives 100, -5 gives 0, and null stays null.
            if (percentComplete != null)
                finalPercentComplete = Math.Max(Math.Min(100, percentComplete.Value), 0);
            return finalPercentComplete;
        }

        private protected int? MapToNumberPriority(EmjPlannerPriority? priority)
        {
            int? numberPriority = null;
            // Returns the c_priority rank, so Urgent gives 1 and Low gives 4. A null priority, or
            // one missing from the table, gives null.
            if (priority != null && c_priority.TryGetValue(priority.Value, out var value))
                numberPriority = value;
            return numberPriority;
        }

        private protected EmjPlannerPriority? MapToPriority(int priority)
        {
            // FirstOrDefault returns the default pair when nothing matches. Because no rank is 0,
            // a real match never equals that default pair. For example, an input of 0 or 9 returns
            // null.
            var priorityMatch = c_priority.FirstOrDefault(kvp => kvp.Value == priority);
            if (!priorityMatch.Equals(default(KeyValuePair<EmjPlannerPriority, int>)))
                return priorityMatch.Key;

            return null;
        }

        private protected EmjPlannerPriority? MapToPriority(Priority? priority)
        {
            if (priority == null)
                return null;

            // The enum is cast to its number, so this works only for values whose number equals a
            // c_priority rank.
            return MapToPriority((int)priority);
        }

        private protected EmjPlannerPriority? MapToPriority(string priorityName)
        {
            // Names are compared case-insensitively under the current culture. A null or unknown
            // name matches nothing and returns null.
            var match = PlannerConstants.PriorityDefaultNames.FirstOrDefault(kvp => kvp.Value.Equals(priorityName, StringComparison.CurrentCultureIgnoreCase));
            if (!match.Equals(default(KeyValuePair<EmjPlannerPriority, string>)))
                return match.Key;

            return null;
        }

        private protected string MapToText(EmjPlannerPriority? priority)
        {
            string value = null;
            // TryGetValue leaves value null when the priority has no default name. Callers then
            // receive null, just as they do for a null priority.
            if (priority != null)
                PlannerConstants.PriorityDefaultNames.TryGetValue(priority.Value, out value);
            return value;
        }

        #endregion
    }
}
