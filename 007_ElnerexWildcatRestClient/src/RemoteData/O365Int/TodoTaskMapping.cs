/*
 * Converts to-do tasks, their check items and task lists into JSON topic objects and back,
 * following the Mappings list that pairs each task field id with a topic field. Outbound,
 * TranslateTasks and TranslateTask call MapTaskToTopicField or MapCheckItemToTopicField for each
 * mapping and gather every non-null field object into a section array chosen by its topic field;
 * check items mapped to Subtopic become child topics instead. Inbound, TranslateToTask reads
 * edited JSON sections back through the JObject overload of MapTopicFieldToTask and through
 * MapTopicFieldToCheckItem, while TranslateToSendTask reads a live topic through the ITopicReader
 * overload. The static variant table decides which fields are writable and, through
 * c_topicEditableSections, which JSON sections are read back at all. Mappings must be set before
 * TranslateTask, TranslateTasks or TranslateToSendTask runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.IO.Utilities;
using Elnerex.RemoteData;
using Elnerex.Wildcat.RestClient.Properties;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    #region Declarations ---------------------------------------------------------------------------------------------------------------------------------------------
    
    /// <summary>
    /// Instance state is the three properties below and is read on every call; the variant tables
    /// and the importance-to-priority table are static and shared by every instance.
    /// </summary>
    internal class TodoTaskMapping : BaseMapping
    {
        internal ITodoDataClient Client { get; set; }
        /// <summary>
        /// One entry per task field id with its chosen topic field. TranslateTask and
        /// TranslateToSendTask iterate it with no null check, so it must be set first. The
        /// checkListItems entry is looked up with FirstOrDefault, so only the first such entry
        /// decides whether check items become subtopics.
        /// </summary>
        internal IEnumerable<BaseFieldMapping> Mappings { get; set; }
        /// <summary>
        /// Searched by id to name a task's list. When it is null or no list matches, queries get no
        /// list title and taskListId maps to an empty string.
        /// </summary>
        internal IEnumerable<TodoTaskList> TaskLists { get; set; }
        
        /// <summary>
        /// Builds the topic object for a query: its id, its name, one editable text value and, when
        /// its list is known, a read-only properties section holding the list title.
        /// </summary>
        internal JObject TranslateQuery(TodoQuery query)
        {
            var jData = new JObject
            {
                {"id", TodoTopicUtilities.BuildQueryTopicId(query.Id)},
                {"name", query.Name},
                {
                    // HACK: the "text" field contains the data (values) to be mapped on the parent topic,
                    // If we want to map the query name, we must use its MapToText() value:
                    "text", new JArray(new JObject
                    {
                        {"readOnly", false},
                        {"type", "string"},
                        {"multipleValues", false},
                        {"values", new JArray(MapToText(query.Name))}
                    })
                },
            };
            // A null TaskLists makes the null-conditional leave list null, so the properties key
            // is left off entirely rather than sent as an empty array.
            var list = TaskLists?.FirstOrDefault(t => t.Id == query.TaskListId);
            if (list != null)
            {
                // Map the project (list) title:
                jData["properties"] = new JArray(new JObject
                {
                    {"readOnly", true},
                    {"id", TodoTopicUtilities.BuildFieldId("taskListTitle")},
                    {"name", TodoFieldUtilities.GetFieldName("taskListTitle")},
                    {"type", "string"},
                    {"multipleValues", false},
                    {"values", new JArray(MapToText(list.DisplayName))}
                });
            }
            return jData;
        }
        
        /// <summary>
        /// Converts each task in input order and, when the first checkListItems mapping targets
        /// Subtopic, builds its check items as child topics. The result holds one topic object per
        /// converted task.
        /// </summary>
        internal JArray TranslateTasks(IEnumerable<TodoTaskData> taskData)
        {
            var jData = new JArray();
            foreach (var tdata in taskData)
            {
                // TranslateTask attaches subtopics under the same condition when CheckItems is
                // non-empty, so the assignment below replaces that array with one built from the
                // same items.
                var jTask = TranslateTask(tdata);
                if (jTask != null)
                {
                    // A null Mappings only skips subtopics here, but TranslateTask above would
                    // already have thrown while iterating it.
                    var mapping = Mappings?.FirstOrDefault(m => m.FieldId == "checkListItems");
                    // A null CheckItems skips the block; an empty collection yields an empty
                    // array, which the Count check keeps off the task object.
                    if (mapping != null && mapping.TopicField == TopicField.Subtopic && tdata.CheckItems != null)
                    {
                        var jSubtopicsData = new JArray();
                        foreach (var checkItem in tdata.CheckItems)
                        {
                            var jSubtopic = TranslateCheckItemAsSubtopic(tdata.Task, checkItem, jTask);
                            if (jSubtopic != null) jSubtopicsData.Add(jSubtopic);
                        }
                        if (jSubtopicsData.Count > 0) jTask["subtopics"] = jSubtopicsData;
                    }
                    jData.Add(jTask);
                }
            }
            return jData;
        }

        /// <summary>
        /// Builds one task topic. Each mapping becomes a field object that is routed by its topic
        /// field into a section array; non-null sections are then attached under their JSON names,
        /// and check items may be added as subtopics.
        /// </summary>
        internal JObject TranslateTask(TodoTaskData taskData)
        {
            // Every section starts null and is created on first use by dataAdder, so a section
            // with no mapped fields never appears in the output. relationships is never filled and
            // is therefore always dropped.
            JArray resources = null, properties = null, tags = null, icons = null, hyperlinks = null, relationships = null, comments = null,
                   startDate = null, dueDate = null, text = null, notes = null, priority = null, progress = null;
            
            // A closure over the section locals above. Null field data, which comes from a field
            // and topic-field pair that produced no values, is ignored, and topic fields with no
            // case here, such as Subtopic, are dropped without notice.
            var dataAdder = new Action<TopicField, JObject>((topicField, jData) =>
            {
                if (jData == null) return;
                switch (topicField)
                {
                    case TopicField.Default:
                        text = text ?? new JArray();
                        text.Add(jData);
                        break;
                    case TopicField.Tag:
                        tags = tags ?? new JArray();
                        tags.Add(jData);
                        break;
                    case TopicField.Icon:
                        icons = icons ?? new JArray();
                        icons.Add(jData);
                        break;
                    case TopicField.Hyperlink:
                        hyperlinks = hyperlinks ?? new JArray();
                        hyperlinks.Add(jData);
                        break;
                    // All these property-like topic fields share one properties array, so two
                    // mappings to Property, for example title and categories, produce two entries
                    // in the same section.
                    case TopicField.Property:
                    case TopicField.Reminder:
                    case TopicField.Duration:
                    case TopicField.DeadlineDate:
                    case TopicField.Email:
                    case TopicField.ICSFilePath:
                    case TopicField.PhoneNumber:
                    case TopicField.Step:
                    case TopicField.CalendarDate:
                    case TopicField.ComboProperty:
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
            // Mapping order sets the order of entries inside each section. A null Mappings throws
            // here.
            foreach (var mapping in Mappings)
            {
                // checkListItems yields one field object per check item rather than one per task.
                if (mapping.FieldId == "checkListItems")
                {
                    // NOTE: Only if the mapping topic field is not TopicField.Subtopic we will map the check items here:
                    if (mapping.TopicField != TopicField.Subtopic)
                    {
                        // A null CheckItems counts as none. Each item gets its own field object,
                        // whose id is built from the check item id.
                        foreach (var checkItem in taskData.CheckItems ?? Enumerable.Empty<TodoCheckItem>())
                        {
                            var jTopicData = MapCheckItemToTopicField(mapping, taskData.Task, checkItem);
                            dataAdder(mapping.TopicField, jTopicData);
                        }
                    }
                }
                else
                {
                    // Returns null for a field and topic-field pair that adds no value; dataAdder
                    // then skips it.
                    var jTopicData = MapTaskToTopicField(mapping, taskData.Task);
                    dataAdder(mapping.TopicField, jTopicData);
                }
            }
            // The topic id is built from both the list id and the task id.
            var topicObject = new JObject
            {
                {"id", TodoTopicUtilities.BuildTaskTopicId(taskData.Task.TaskListId, taskData.Task.Id)}
            };
            // Pairs each section with its JSON key: hyperlinks go under links and notes under
            // notesHtml. Null sections are filtered out, so absent data leaves no empty key.
            new Dictionary<string, JArray>
            {
                {"text", text},
                {"tags", tags},
                {"icons", icons},
                {"links", hyperlinks},
                {"relationships", relationships},
                {"properties", properties},
                {"priority", priority},
                {"progress", progress},
                {"startDate", startDate},
                {"dueDate", dueDate},
                {"resources", resources},
                {"notesHtml", notes},
                {"comments", comments}
            }.Where(kvp => kvp.Value != null).ForEach(kvp => topicObject.Add(kvp.Key, kvp.Value));
            
            // Same first-match rule as in TranslateTasks. When it is Subtopic, the loop above
            // skipped the check items, so they appear only as subtopics and never also in a
            // section.
            var mappingSubtopics = Mappings?.FirstOrDefault(m => m.FieldId == "checkListItems");
            if (mappingSubtopics != null && mappingSubtopics.TopicField == TopicField.Subtopic
                && taskData.CheckItems != null && taskData.CheckItems.Any())
            {
                var subtopics = new JArray();
                foreach (var checkItem in taskData.CheckItems)
                {
                    // Each subtopic id is built from the parent task's list id and id together
                    // with the check item id.
                    var jSubtopic = TranslateCheckItemAsSubtopic(taskData.Task, checkItem, topicObject);
                    if (jSubtopic != null) subtopics.Add(jSubtopic);
                }
                if (subtopics.Count > 0) topicObject["subtopics"] = subtopics;
            }
            return topicObject;
        }
        
        /// <summary>
        /// Overload for a bare task. The empty check item collection means no check item fields and
        /// no subtopics are produced.
        /// </summary>
        internal JObject TranslateTask(TodoTask task)
        {
            var taskData = new TodoTaskData
            {
                Task = task,
                CheckItems = Enumerable.Empty<TodoCheckItem>()
            };
            return TranslateTask(taskData);
        }
        
        /// <summary>
        /// Builds a child topic for a check item with editable text and an editable progress
        /// limited to 0 or 100. A null IsChecked counts as unchecked and shows 0, and a checked
        /// item shows 100.
        /// </summary>
        internal JObject TranslateCheckItemAsSubtopic(TodoTask parentTask, TodoCheckItem checkItem,
            JObject parentTopicObject)
        {
            var topicObject = new JObject
            {
                {"id", TodoTopicUtilities.BuildCheckItemTopicId(parentTask.TaskListId, parentTask.Id, checkItem.Id)},
                {"text", new JArray(new JObject
                    {
                        {"readOnly", false},
                        {"type", "string"},
                        {"multipleValues", false},
                        {"values", new JArray(MapToText(checkItem.DisplayName))}
                    }
                )},
                {"progress", new JArray(new JObject
                    {
                        {"readOnly", false},
                        {"type", "number"},
                        {"multipleValues", false},
                        {"values", new JArray(checkItem.IsChecked.GetValueOrDefault() ? 100 : 0)},
                        {"allowedValues", new JArray(0, 100)}
                    }
                )}
            };
            return topicObject;
        }
        
        /// <summary>
        /// Reads edited values from a topic JSON object into a new task with the given id. Only
        /// array sections that are non-empty, named in c_topicEditableSections and made of object
        /// elements are read. Returns null when no task field and no check item was accepted.
        /// </summary>
        internal TodoTaskData TranslateToTask(JObject jTopicData, string taskId)
        {
            // Only Id is set up front. TaskListId stays unset, and fields absent from the JSON
            // keep their type defaults.
            var task = new TodoTask { Id = taskId };
            var checkItems = new List<TodoCheckItem>();
            var taskChanged = false;
            var checkItemsChanged = false;

            // Sections that are not arrays, or are empty arrays, are dropped before the
            // editable-name check.
            var jTopicSections = jTopicData.Properties()
                .Where(j => j.Value.Type == JTokenType.Array && j.Value.HasValues);
            foreach (var jTopicSection in jTopicSections)
            {
                var isEditableSection = c_topicEditableSections.Value.Any(v => v == jTopicSection.Name);
                if (!isEditableSection) continue;
                // Non-object elements are filtered out, so the cast in the foreach below always
                // succeeds.
                var jTopicSectionData = ((JArray)jTopicSection.Value).Where(j => j.Type == JTokenType.Object);
                foreach (JObject jTopicFieldData in jTopicSectionData)
                {
                    // A missing readOnly flag counts as editable; only an explicit true skips the
                    // field.
                    var readOnly = jTopicFieldData["readOnly"]?.Value<bool>() ?? false;
                    if (readOnly) continue;
                    var fieldId = jTopicFieldData["id"]?.Value<string>();
                    var success = false;
                    var checkItemId = string.Empty;
                    // A field id is tried as a task field first and only then as a check item
                    // field; ids matching neither are ignored. The check item parse also yields
                    // the check item id used to find or create the item.
                    if (TodoTopicUtilities.TryParseFieldId(fieldId, out var taskFieldId))
                    {
                        success = MapTopicFieldToTask(jTopicFieldData, taskFieldId, task);
                        // The |= keeps taskChanged true once any field was accepted, even if later
                        // fields fail.
                        taskChanged |= success;
                    }
                    else if (TodoTopicUtilities.TryParseCheckItemFieldId(fieldId, out taskFieldId, out checkItemId))
                    {
                        success = MapTopicFieldToCheckItem(jTopicFieldData, taskFieldId, checkItemId, checkItems);
                        checkItemsChanged |= success;
                    }
                }
            }
            if (taskChanged)
            {
                // default(DateTimeOffset) is what MapTopicFieldToTask stores for a cleared date,
                // so it counts here as no date.
                var taskHasStartDate = (task.StartDateTime.HasValue && task.StartDateTime.Value != default);
                var taskHasDueDate = (task.DueDateTime.HasValue && task.DueDateTime.Value != default);
                // Copies the start into the due date when only a start was given. For example, a
                // topic with a start date and a cleared due date is sent with both set to the
                // start.
                if (taskHasStartDate && !taskHasDueDate) task.DueDateTime = task.StartDateTime;
            }
            // Null tells the caller there is nothing to update.
            if (!taskChanged && !checkItemsChanged) return null;
            return new TodoTaskData
            {
                Task = task,
                CheckItems = checkItems
            };
        }
        
        /// <summary>
        /// Builds a task for sending from a live topic. Each mapped field is read through the
        /// ITopicReader overload of MapTopicFieldToTask, and check items are collected from
        /// subtopics or step properties. Returns null unless at least one task field was read, and
        /// in that case any collected check items are dropped as well.
        /// </summary>
        internal TodoTaskData TranslateToSendTask(ITopicReader topic, string taskListId, string taskId)
        {
            var task = new TodoTask
            {
                Id = taskId,
                TaskListId = taskListId
            };
            var checkItems = new List<TodoCheckItem>();
            bool success, taskChanged = false;
            foreach (var mapping in Mappings)
            {
                // This also runs for checkListItems, where it returns false, so check items alone
                // never set taskChanged.
                success = MapTopicFieldToTask(topic, mapping, task);
                taskChanged |= success;
                if (mapping.FieldId == "checkListItems")
                {
                    if (mapping.TopicField == TopicField.Subtopic)
                    {
                        // AllSubTopics may be null, in which case no check items come from
                        // subtopics.
                        if (topic.AllSubTopics != null)
                        {
                            foreach (var subtopic in topic.AllSubTopics)
                            {
                                // Each subtopic becomes a new check item without an id, named by
                                // its text. It is checked when its task progress is at least 100,
                                // and a missing progress reads as 0: progress 50 gives unchecked,
                                // 100 gives checked.
                                var checkItem = new TodoCheckItem
                                {
                                    DisplayName = subtopic.Text ?? string.Empty,
                                    IsChecked = (subtopic.Task.Progress ?? 0) >= 100
                                };
                                checkItems.Add(checkItem);
                            }
                        }
                    }
                    else if (mapping.TopicField == TopicField.Step ||
                        mapping.TopicField == TopicField.ComboProperty)
                    {
                        // Every step-labelled property with a value becomes a check item.
                        foreach (var prop in topic.Properties)
                        {
                            // topic.Properties is read without a null check. Properties with no
                            // value are skipped even when their name carries the step prefix.
                            if (!prop.HasValue) continue;
                            var stepName = prop.Name ?? string.Empty;
                            // This is the same StepLabel, colon and space that
                            // MapCheckItemToTopicField puts in front of check item field names, so
                            // names written there are recognised here; the rest of the name
                            // becomes the item text.
                            var stepPrefix = Resources.StepLabel + ": ";
                            // Ordinal comparison, so the prefix must match exactly, including
                            // case.
                            if (!stepName.StartsWith(stepPrefix, System.StringComparison.Ordinal)) continue;
                            var displayName = stepName.Substring(stepPrefix.Length);
                            var checkItem = new TodoCheckItem { DisplayName = displayName };
                            if (mapping.TopicField == TopicField.Step)
                            {
                                // For Step the value must be a boxed bool that is true; any other
                                // type, such as text, counts as unchecked.
                                checkItem.IsChecked = prop.Value is bool stepChecked && stepChecked;
                            }
                            else
                            {
                                // For ComboProperty the displayed text is lower-cased before
                                // comparison, so Done or YES count as checked, while Unchecked, an
                                // unknown label or a null display value count as unchecked.
                                var stateText = prop.DisplayValue?.ToLowerInvariant();
                                checkItem.IsChecked = stateText == "true" || stateText == "yes" || stateText == "checked" || stateText == "done";
                            }
                            checkItems.Add(checkItem);
                        }
                    }
                }
            }
            if (!taskChanged) return null;
            return new TodoTaskData
            {
                Task = task,
                CheckItems = checkItems
            };
        }
        #endregion
        #region Class MappingVariant -------------------------------------------------------------------------------------------------------------------------------

        /// <summary>
        /// Adds to the base variant whether the field is mapped by default and whether its topic
        /// field may be edited. IsReadOnly defaults to true, so a variant must opt in to editing.
        /// </summary>
        internal class MappingVariant : BaseFieldMappingVariant
        {
            public bool IsMappedDefault { get; set; }
            public bool IsReadOnly { get; set; } = true;
        }

        #endregion
        #region Private methods ------------------------------------------------------------------------------------------------------------------------------------

        /// <summary>
        /// Builds the field object for one task field under one mapping. The id, name and read-only
        /// flag come from the field id and its variant, and the switch adds values only for the
        /// topic fields each task field supports. Returns null when no value was added, which the
        /// caller treats as nothing to show.
        /// </summary>
        private JObject MapTaskToTopicField(BaseFieldMapping mapping, TodoTask todoTask)
        {
            // Only the taskListId case uses this.
            var taskList = TaskLists?.FirstOrDefault(t => t.Id == todoTask.TaskListId);
            var todoTaskFieldId = mapping.FieldId;
            var todoTaskFieldName = TodoFieldUtilities.GetFieldName(todoTaskFieldId);
            // With no variant the field is read-only; taskListId and isReminderOn have no entry in
            // c_variants, so they always come out read-only.
            var variant = FindFieldVariants(todoTaskFieldId);
            var jTopicData = new JObject
            {
                {"id", TodoTopicUtilities.BuildFieldId(todoTaskFieldId)},
                {"name", todoTaskFieldName},
                {"readOnly", variant?.IsReadOnly ?? true},
                {"multipleValues", false},
                {"type", "string"},
            };
            // allowedValues stays empty unless a case fills it, and it is attached whenever values
            // are.
            var jValues = new JArray();
            var jAllowedValues = new JArray();

            switch (todoTaskFieldId)
            {
                case "title":
                    // Title under any other topic field, for example Notes, adds no value, so that
                    // mapping yields no field.
                    if (mapping.TopicField == TopicField.Default || mapping.TopicField == TopicField.Property)
                    {
                        jValues.Add(MapToText(todoTask.Title));
                    }
                    break;
                case "body":
                    if (mapping.TopicField == TopicField.Notes)
                    {
                        jValues.Add(MapToNotes(todoTask.Body));
                    }
                    break;
                case "categories":
                    switch (mapping.TopicField)
                    {
                        // As tags, categories allow multiple values, and their allowed values are
                        // exactly the current ones.
                        case TopicField.Tag:
                            jTopicData["multipleValues"] = true;
                            if (todoTask.Categories != null) jValues.AddRange(todoTask.Categories.Select(c => MapToText(c)));
                            jAllowedValues.AddRange(jValues);
                            break;
                        case TopicField.Property:
                            // As a property, an empty or null category list still produces one
                            // empty-string value, so the property appears blank instead of being
                            // dropped.
                            if (todoTask.Categories?.Any() == true)
                            {
                                jValues.AddRange(todoTask.Categories.Select(c => MapToText(c)));
                            }
                            else
                            {
                                jValues.Add(string.Empty);
                            }
                            break;
                    }
                    break;
                case "startDateTime":
                case "dueDateTime":
                    // Both date fields share one path; only the source value differs.
                    var taskDateTime = todoTaskFieldId == "startDateTime" ? todoTask.StartDateTime : todoTask.DueDateTime;
                    switch (mapping.TopicField)
                    {
                        case TopicField.DeadlineDate:
                        case TopicField.CalendarDate:
                            // DeadlineDate is typed date and CalendarDate datetime. On the way
                            // back, MapTopicFieldToTask cuts the value to midnight only when the
                            // type is date.
                            jTopicData["type"] = mapping.TopicField == TopicField.DeadlineDate ? "date" : "datetime";
                            jValues.Add(MapToLocalDateTime(taskDateTime));
                            break;
                        case TopicField.StartDate:
                        case TopicField.DueDate:
                            jTopicData["type"] = "date";
                            // StartDate and DueDate are always typed date.
                            jValues.Add(MapToLocalDateTime(taskDateTime));
                            break;
                    }
                    break;
                case "importance":
                    switch (mapping.TopicField)
                    {
                        case TopicField.Tag:
                        case TopicField.ComboProperty:
                            // As a tag or combo property, importance goes out as its name, with
                            // every importance name offered as an allowed value.
                            jValues.Add(MapToText(todoTask.Importance));
                            jAllowedValues.AddRange(EnumUtilities.Enumerate<EmjTodoImportance>()
                                .Select(v => MapToText(v)));
                            break;
                        case TopicField.Priority:
                            // As a priority it goes out as a number from c_importancePriority:
                            // High gives 1, Normal 2 and Low 3.
                            jTopicData["type"] = "number";
                            jValues.Add(MapToPriority(todoTask.Importance));
                            break;
                    }
                    break;
                case "status":
                    switch (mapping.TopicField)
                    {
                        case TopicField.Tag:
                        case TopicField.ComboProperty:
                            // Status has no priority form; only tag and combo property produce a
                            // value.
                            jValues.Add(MapToText(todoTask.Status));
                            jAllowedValues.AddRange(EnumUtilities.Enumerate<EmjTodoStatus>()
                                .Select(v => MapToText(v)));
                            break;
                    }
                    break;
                case "taskWebUrl":  // NOTE: this is the hyperlink "To-Do task web page", not "To-Do app link".
                    if (mapping.TopicField == TopicField.Hyperlink)
                    {
                        // The hyperlink value is an object holding the task title as text and a
                        // URL built from Client and the task id.
                        jValues.Add(new JObject()
                        {
                            {"text", MapToText(todoTask.Title)},
                            {"url", TodoTaskUtilities.BuildTaskWebUrl(Client, todoTask.Id)}
                        });
                    }
                    break;
                case "taskListId":
                    if (mapping.TopicField == TopicField.Property)
                    {
                        // An unknown list still yields a value, the empty string, so the property
                        // is shown blank.
                        jValues.Add(MapToText(taskList?.DisplayName ?? string.Empty));
                    }
                    break;
                case "isReminderOn":
                    if (mapping.TopicField == TopicField.Step)
                    {
                        // Typed boolean. With no variant it is read-only, and both
                        // MapTopicFieldToTask overloads pass over isReminderOn without setting
                        // anything.
                        jTopicData["type"] = "boolean";
                        jValues.Add(MapToBoolean(todoTask.IsReminderOn));
                    }
                    break;
                case "checkListItems":  // NOTE: see method TranslateTask(TodoTaskData)
                    break;
            }
            // A non-empty values array is the only test of whether the pair was supported.
            if (jValues.Any())
            {
                jTopicData["values"] = jValues;
                jTopicData["allowedValues"] = jAllowedValues;
            }
            else jTopicData = null;
            return jTopicData;
        }
        
        /// <summary>
        /// Builds the field object for one check item. Its name is StepLabel, a colon and a space,
        /// then the item text, which is the form TranslateToSendTask parses back. Only
        /// ComboProperty and Step produce values; any other topic field returns null.
        /// </summary>
        private JObject MapCheckItemToTopicField(BaseFieldMapping mapping, TodoTask todoTask,
            TodoCheckItem todoCheckItem)
        {
            var todoCheckItemFieldId = mapping.FieldId;
            var todoCheckItemText = todoCheckItem.DisplayName;
            // Looked up by the mapping's field id, which is checkListItems here and has no entry
            // in c_variants, so these fields come out read-only.
            var variant = FindFieldVariants(todoCheckItemFieldId);
            var jValues = new JArray();
            var jAllowedValues = new JArray();
            var jTopicData = new JObject
            {
                {"id", TodoTopicUtilities.BuildCheckItemFieldId(todoCheckItemFieldId, todoCheckItem.Id)},
                {"name", $"{Resources.StepLabel}: {todoCheckItemText}"},
                {"readOnly", variant?.IsReadOnly ?? true},
                {"multipleValues", false},
                {"type", "string"},
            };
            switch (mapping.TopicField)
            {
                case TopicField.ComboProperty:
                    // NOTE: a Custom ComboProperty receives a label (state) with a name (text) - such a
                    //       property does not support multiple values and undefined values cannot be stored;
                    //       hence we use the output check item value, as required by method MapNodeFieldData(),
                    //       which must match one of the defined check item names. We opt for the default labels:
                    //       "Checked", "Unchecked" and "Undefined", wich will be translated later to one of the
                    //       values for the check item's state - therefore we also provide these as allowable values:
                    jAllowedValues.AddRange(GetCheckItemLabelNames());
                    // IsChecked is passed as a nullable, so the undefined state reaches the label
                    // mapping as well.
                    jValues.Add(MapToCheckItemLabel(todoCheckItem.IsChecked));
                    break;
                case TopicField.Step:
                    // NOTE: checklist item is mapped as-is: "Map To" <checkListItems TO Step>:
                    jTopicData["type"] = "boolean";
                    // Step carries the state as a boolean value.
                    jValues.Add(MapToBoolean(todoCheckItem.IsChecked));
                    break;
            }
            if (jValues.Any())
            {
                jTopicData["values"] = jValues;
                jTopicData["allowedValues"] = jAllowedValues;
            }
            else jTopicData = null;
            return jTopicData;
        }

        /// <summary>
        /// Writes one edited field value into the task and reports whether it was accepted. Only
        /// the last element of values is used, and a missing values array rejects the field. Field
        /// ids with no case here, such as categories and taskWebUrl, return false.
        /// </summary>
        private bool MapTopicFieldToTask(JObject topicFieldData, string taskFieldId, TodoTask todoTask)
        {
            var success = false;
            var values = topicFieldData["values"] as JArray;
            if (values == null) return success;
            // With several values the last one wins; an empty array means no value, which clears
            // text fields and dates.
            var jValue = values.LastOrDefault();
            var hasValue = (jValue != null);
            var fieldType = topicFieldData["type"]?.Value<string>() ?? string.Empty;
            switch (taskFieldId)
            {
                case "title":
                    // No value sets an empty title. A value whose text cannot be read gives null,
                    // which rejects the field and leaves Title unset.
                    var title = hasValue ? BaseMappingUtilities.GetTextValue(jValue)?.Value<string>() : string.Empty;
                    success = (title != null);
                    if (!success) break;
                    todoTask.Title = title;
                    break;
                case "body":
                    var body = hasValue ? BaseMappingUtilities.GetTextValue(jValue)?.Value<string>() : string.Empty;
                    success = (body != null);
                    if (!success) break;
                    // Body is always written back as plain text content.
                    todoTask.Body = new TodoBody
                    {
                        ContentType = EmjContentType.Text,
                        Content = body
                    };
                    break;
                case "startDateTime":
                case "dueDateTime":
                    var utcDateTime = new DateTime();
                    // No value succeeds and clears the date. A value that is not a JValue, or
                    // cannot be read as a DateTime, rejects the field.
                    success = (!hasValue || (jValue is JValue jMappingValue && jMappingValue.TryValue(out utcDateTime)));
                    if (!success) break;
                    // A parsed default DateTime is treated like no value, so it also clears the
                    // date.
                    hasValue = (utcDateTime != default);
                    if (hasValue)
                    {
                        // Incoming values are taken as UTC and converted to local time; a
                        // date-typed field is then cut to midnight, so a local time of 23:30
                        // becomes 00:00 on the same day.
                        utcDateTime = utcDateTime.UtcToLocalTime();
                        if (fieldType == "date") utcDateTime = utcDateTime.Date;
                    }
                    if (taskFieldId == "startDateTime")
                    {
                        // default(DateTimeOffset) marks a cleared date, which is the value
                        // TranslateToTask checks for.
                        todoTask.StartDateTime = !hasValue ? default(DateTimeOffset) : utcDateTime;
                    }
                    else
                    {
                        todoTask.DueDateTime = !hasValue ? default(DateTimeOffset) : utcDateTime;
                    }
                    break;
                case "importance":
                    EmjTodoImportance? importance = null;
                    if (hasValue)
                    {
                        // Integers are read as priority numbers, so 1 gives High; text is matched
                        // against importance names without regard to case.
                        if (jValue.Type == JTokenType.Integer)
                        {
                            var priority = jValue.Value<int?>();
                            if (priority.HasValue) importance = MapToImportance(priority.Value);
                        }
                        else
                        {
                            var importanceName = BaseMappingUtilities.GetTextValue(jValue)?.Value<string>();
                            importance = MapToImportance(importanceName);
                        }
                    }
                    // A missing or unmatched importance falls back to Low, so importance is always
                    // accepted once a values array exists.
                    if (!importance.HasValue) importance = EmjTodoImportance.Low;
                    success = importance.HasValue;
                    if (!success) break;
                    todoTask.Importance = importance.Value;
                    break;
                case "status":
                    EmjTodoStatus? status = !hasValue ? default : MapToStatus(BaseMappingUtilities.GetTextValue(jValue)?.Value<string>());
                    // Status works the same way: anything unmatched becomes NotStarted and the
                    // field is accepted.
                    if (!status.HasValue) status = EmjTodoStatus.NotStarted;
                    success = status.HasValue;
                    if (!success) break;
                    todoTask.Status = status.Value;
                    break;
                // isReminderOn and checkListItems return false here; check items go through
                // MapTopicFieldToCheckItem.
                case "isReminderOn":
                    break;
                case "checkListItems":  // NOTE: see method TranslateToTask(JObject, string)
                    break;
            }
            return success;
        }

        /// <summary>
        /// Reads one mapped field straight from a topic into the task and reports whether a value
        /// was found. Unlike the JSON overload it has no fallback values: a missing source leaves
        /// the task field unset and returns false.
        /// </summary>
        private bool MapTopicFieldToTask(ITopicReader topic, BaseFieldMapping mapping, TodoTask todoTask)
        {
            var success = false;
            var taskFieldId = mapping.FieldId;
            var taskFieldName = string.Empty;
            // taskFieldName is the topic property name looked up for Property, ComboProperty and
            // the dated property mappings. If the field id has no default name, it ends up null.
            RemoteDataConstants.FieldDefaultNames.TryGetValue(taskFieldId, out taskFieldName);
            switch (taskFieldId)
            {
                case "title":
                    string title = null;
                    switch (mapping.TopicField)
                    {
                        case TopicField.Default: 
                            title = topic.Text ?? string.Empty;
                            break;
                        case TopicField.Property:
                            var titleProp = topic.Properties.FirstOrDefault(p => p.Name == taskFieldName);
                            // A property with a value wins; otherwise the topic text is used, or
                            // the empty string when the text is null.
                            if (titleProp != null && titleProp.HasValue) title = titleProp.DisplayValue;
                            if (title == null) title = topic.Text ?? string.Empty;
                            break;
                    }
                    // Any other topic field leaves title null, so the field is not read.
                    if (title == null) break;
                    todoTask.Title = title;
                    success = true;
                    break;
                case "body":
                    TodoBody body = null;
                    if (mapping.TopicField == TopicField.Notes)
                    {
                        // Only topics that implement INotes can supply a body, and the note is
                        // taken as plain text.
                        var topicNote = (topic as INotes)?.GetNote(FormattedTextType.Txt);
                        if (topicNote != null) body = new TodoBody()
                        {
                            Content = topicNote.PlainText,
                            ContentType = EmjContentType.Text
                        };
                    }
                    if (body == default) break;
                    todoTask.Body = body;
                    success = true;
                    break;
                case "startDateTime":
                case "dueDateTime":
                    DateTime? topicDateTime = null;
                    switch (mapping.TopicField)
                    {
                        case TopicField.DeadlineDate:
                        case TopicField.CalendarDate:
                            var topicProperty = topic.Properties.FirstOrDefault(p => p.Name == taskFieldName)?.Value;
                            // Only a property whose value is a DateTime counts; text values are
                            // ignored.
                            if (topicProperty != null && topicProperty is DateTime topicDateProp)
                            {
                                topicDateTime = topicDateProp;
                            }
                            break;
                        case TopicField.StartDate:
                        case TopicField.DueDate:
                            var topicDate = (mapping.TopicField == TopicField.StartDate ? topic.Task.StartDate : topic.Task.DueDate);
                            if (topicDate != null) topicDateTime = topicDate;
                            break;
                    }
                    // Here default is a null DateTime?, so any value that was found, even
                    // DateTime.MinValue, passes.
                    if (topicDateTime == default) break;
                    if (taskFieldId == "startDateTime")
                    {
                        // Topic dates go through UtcToLocalTime, as on the JSON path.
                        todoTask.StartDateTime = topicDateTime.Value.UtcToLocalTime();
                    }
                    else
                    {
                        todoTask.DueDateTime = topicDateTime.Value.UtcToLocalTime();
                    }
                    success = true;
                    break;
                case "importance":
                    EmjTodoImportance? importance = null;
                    switch (mapping.TopicField)
                    {
                        case TopicField.Tag:
                            // The first tag whose name matches an importance name decides; tags
                            // that match nothing are skipped.
                            importance = topic.Tags
                                .Select(t => MapToImportance(t.Name))
                                .FirstOrDefault(i => i != null);
                            break;
                        case TopicField.ComboProperty:
                            var propTextValue = topic.Properties.FirstOrDefault(p => p.Name == taskFieldName)?.DisplayValue;
                            if (propTextValue != null) importance = MapToImportance(propTextValue);
                            break;
                        case TopicField.Priority:
                            // No priority or Priority.None gives no importance; any other priority
                            // is looked up by its integer value in c_importancePriority.
                            importance = MapToImportance(topic.Task.Priority);
                            break;
                    }
                    if (!importance.HasValue) break;
                    todoTask.Importance = importance.Value;
                    success = true;
                    break;
                case "status":
                    EmjTodoStatus? status = null;
                    switch (mapping.TopicField)
                    {
                        case TopicField.Tag:
                            // As with importance, the first tag whose name matches a status name
                            // decides.
                            status = topic.Tags
                                .Select(t => MapToStatus(t.Name))
                                .FirstOrDefault(s => s != null);
                            break;
                        case TopicField.ComboProperty:
                            var propTextValue = topic.Properties.FirstOrDefault(p => p.Name == taskFieldName)?.DisplayValue;
                            if (propTextValue != null) status = MapToStatus(propTextValue);
                            break;
                    }
                    if (!status.HasValue) break;
                    todoTask.Status = status.Value;
                    success = true;
                    break;
                case "checkListItems":  // NOTE: see method TranslateToSendTask(ITopicReader, string, string)
                    break;
                case "isReminderOn":
                    break;
            }
            return success;
        }
        
        /// <summary>
        /// Sets the checked state of one check item from an edited field and reports success. Only
        /// the checkListItems field id is handled; anything else returns false.
        /// </summary>
        private bool MapTopicFieldToCheckItem(JObject topicFieldData, string taskFieldId,
            string checkItemId, IList<TodoCheckItem> checkItems)
        {
            var success = false;
            var values = topicFieldData["values"] as JArray;
            if (values == null) return success;
            var allowedValues = topicFieldData["allowedValues"] as JArray;
            var jValue = values.LastOrDefault();
            var hasValue = (jValue != null);
            if (taskFieldId == "checkListItems")
            {
                // Items are found by id in the list being built, so several fields for the same
                // check item update one entry, and the last one wins.
                var checkItem = checkItems.FirstOrDefault(i => i.Id == checkItemId);
                if (checkItem == null)
                {
                    checkItem = new TodoCheckItem() { Id = checkItemId };
                    checkItems.Add(checkItem);
                }
                // Starts as false, so a field with an empty values array unchecks the item instead
                // of leaving it undefined.
                var isChecked = (bool?)false;
                if (hasValue)
                {
                    // Text or object values are labels and are resolved against the field's own
                    // allowedValues, with an empty list used when allowedValues is missing. Any
                    // other token type is read as a nullable bool.
                    if (jValue.Type == JTokenType.String || jValue.Type == JTokenType.Object)
                    {
                        var allowedStringValues = allowedValues?
                            .Select(v => BaseMappingUtilities.GetTextValue(v)?.Value<string>()).ToList();
                        var allowedTextValues = allowedStringValues ?? Enumerable.Empty<string>();
                        var valueText = BaseMappingUtilities.GetTextValue(jValue)?.Value<string>();
                        isChecked = MapToCheckItemState(valueText, allowedTextValues);
                    }
                    else
                    {
                        isChecked = jValue.Value<bool?>();
                    }
                }
                checkItem.IsChecked = isChecked;
                success = true;
            }
            return success;
        }

        /// <summary>
        /// Returns the first variant for the field id from c_variants, or null; c_sendToVariants is
        /// never consulted here.
        /// </summary>
        private MappingVariant FindFieldVariants(string fieldId)
        {
            return c_variants.Value.Where(v => v.FieldId == fieldId).FirstOrDefault();
        }

        #endregion Private methods
        #region Private methods that map to and from primitive values here, below --------------------------------------------------------------------------------

        /// <summary>
        /// Maps importance to a priority number: High 1, Normal 2, Low 3. It is read in both
        /// directions, so each number must stay unique, and none may be 0, since
        /// MapToImportance(int) reads the default pair as no match.
        /// </summary>
        internal static IReadOnlyDictionary<EmjTodoImportance, int> c_importancePriority = new Dictionary<EmjTodoImportance, int>
        {
            { EmjTodoImportance.High, 1 },
            { EmjTodoImportance.Normal, 2 },
            { EmjTodoImportance.Low, 3 }
        };

        /// <summary>
        /// Returns null for a null importance or for one missing from the table.
        /// </summary>
        private protected int? MapToPriority(EmjTodoImportance? importance)
        {
            var importancePriority = default(int?);
            if (importance.HasValue && c_importancePriority.TryGetValue(importance.Value, out var priority))
            {
                importancePriority = priority;
            }
            return importancePriority;
        }

        /// <summary>
        /// Returns null when the importance is null or has no default name.
        /// </summary>
        private protected string MapToText(EmjTodoImportance? importance)
        {
            string text = null;
            if (importance.HasValue) TodoConstants.ImportanceDefaultNames.TryGetValue(importance.Value, out text);
            return text;
        }

        /// <summary>
        /// Reverse lookup by number: 2 gives Normal. A miss returns the default pair, whose value 0
        /// appears in no entry, so it is reported as null; 0 and 4 both give null.
        /// </summary>
        private protected EmjTodoImportance? MapToImportance(int priority)
        {
            var match = c_importancePriority
                .FirstOrDefault(kvp => kvp.Value == priority);
            return !match.Equals(default(KeyValuePair<EmjTodoImportance, int>)) ? (EmjTodoImportance?)match.Key : null;
        }

        /// <summary>
        /// Null and Priority.None give null. Other values are cast to int and looked up, so a topic
        /// priority maps only when its numeric value is 1, 2 or 3.
        /// </summary>
        private protected EmjTodoImportance? MapToImportance(Priority? priority)
        {
            return priority == default || priority == Priority.None ? null : MapToImportance((int)priority);
        }

        /// <summary>
        /// Case-insensitive match on the default importance names under the current culture. A
        /// found entry always has a non-null name, so it never equals the default pair, whose name
        /// is null; a null or unknown name gives null.
        /// </summary>
        private protected EmjTodoImportance? MapToImportance(string importanceName)
        {
            var match = TodoConstants.ImportanceDefaultNames
                .FirstOrDefault(kvp => kvp.Value.Equals(importanceName, System.StringComparison.CurrentCultureIgnoreCase));
            return !match.Equals(default(KeyValuePair<EmjTodoImportance, string>)) ? 
                (EmjTodoImportance?)match.Key : null;
        }
        
        /// <summary>
        /// Returns null when the status is null or has no default name.
        /// </summary>
        private protected string MapToText(EmjTodoStatus? status)
        {
            string text = null;
            if (status.HasValue) TodoConstants.StatusDefaultNames.TryGetValue(status.Value, out text);
            return text;
        }

        /// <summary>
        /// Matches the same way as MapToImportance(string), but against the status names.
        /// </summary>
        private protected EmjTodoStatus? MapToStatus(string statusName)
        {
            var match = TodoConstants.StatusDefaultNames
                .FirstOrDefault(kvp => kvp.Value.Equals(statusName, System.StringComparison.CurrentCultureIgnoreCase));
            return !match.Equals(default(KeyValuePair<EmjTodoStatus, string>)) ? 
                (EmjTodoStatus?)match.Key : null;
        }
        #endregion Private methods that map to and from primitive values here, below -----------------------------------------------------------------------
        #region Preinitialized instance ----------------------------------------------------------------------------------------------------------------------------

        /// <summary>
        /// Field ids with no entry here make FindFieldVariants return null, and their topic fields
        /// read-only.
        /// </summary>
        internal static readonly Lazy<IEnumerable<MappingVariant>> c_variants = new Lazy<IEnumerable<MappingVariant>>(() =>
            /// The task field mapping variants default used when field mappings list is new,
            /// or when a row is added to table Mappings that did not previously exist.
            new List<MappingVariant>
            {
                // Task/ToDoTask field mapping variants:
                new MappingVariant
                {
                    // Title, body, importance, status and both dates are the six editable fields;
                    // categories and taskWebUrl keep the default read-only flag.
                    FieldId = "title", IsMappedDefault = true, IsReadOnly = false,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Default, TopicField.Property)
                },
                new MappingVariant
                {
                    FieldId = "body", IsMappedDefault = true, IsReadOnly = false,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Notes)
                },
                new MappingVariant
                {
                    FieldId = "categories", IsMappedDefault = true,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Tag, TopicField.Property)
                },
                new MappingVariant
                {
                    FieldId = "importance", IsMappedDefault = true, IsReadOnly = false,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Priority, TopicField.Tag, TopicField.ComboProperty)
                },
                new MappingVariant
                {
                    FieldId = "status", IsMappedDefault = true, IsReadOnly = false,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Tag, TopicField.ComboProperty)
                },
                new MappingVariant
                {
                    FieldId = "taskWebUrl", IsMappedDefault = true,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.Hyperlink)
                },
                new MappingVariant
                {
                    FieldId = "startDateTime", IsMappedDefault = true, IsReadOnly = false,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.StartDate, TopicField.DeadlineDate)
                },
                new MappingVariant
                {
                    FieldId = "dueDateTime", IsMappedDefault = true, IsReadOnly = false,
                    TopicFieldVariants = EnumerableUtilities.Create(TopicField.DueDate, TopicField.DeadlineDate)
                },
            }
        );

        /// The task field mapping variants default used when a remote send is performed:
        internal static readonly Lazy<IEnumerable<MappingVariant>> c_sendToVariants = new Lazy<IEnumerable<MappingVariant>>(() =>
            {
                // ToList copies the list but not the variants, so the assignments below change the
                // same objects that c_variants holds, and creating this value forces c_variants.
                // First throws if any of these ids is missing from c_variants.
                var variants = c_variants.Value.ToList();

                // Task/ToDoTask field mapping variants:
                variants.First(v => v.FieldId == "title").IsMappedDefault = true;
                variants.First(v => v.FieldId == "body").IsMappedDefault = true;
                variants.First(v => v.FieldId == "categories").IsMappedDefault = true;
                variants.First(v => v.FieldId == "importance").IsMappedDefault = true;
                variants.First(v => v.FieldId == "status").IsMappedDefault = true;
                variants.First(v => v.FieldId == "taskWebUrl").IsMappedDefault = true;
                // The start and due variants get the same topic field choices they already have in
                // c_variants.
                var variantStart = variants.First(v => v.FieldId == "startDateTime");
                variantStart.IsMappedDefault = true;
                variantStart.TopicFieldVariants = EnumerableUtilities.Create(TopicField.StartDate, TopicField.DeadlineDate);
                var variantDue = variants.First(v => v.FieldId == "dueDateTime");
                variantDue.IsMappedDefault = true;
                variantDue.TopicFieldVariants = EnumerableUtilities.Create(TopicField.DueDate, TopicField.DeadlineDate);
                return variants;
            }
        );
        
        /// The topic section names that correspond to topic fields that may be edited locally.
        /// The class editing is disabled on each field mapping variant that is read-only or calculated.
        internal static readonly Lazy<IEnumerable<string>> c_topicEditableSections = new Lazy<IEnumerable<string>>(() =>
            c_variants.Value
                .Where(v => !v.IsReadOnly)
                .SelectMany(v => v.TopicFieldVariants)
                .Select(tf =>
                {
                    // Computed once from the writable variants and used by TranslateToTask to
                    // choose which sections to read. Topic fields with no section name are dropped
                    // by the filter below. Tag is included through importance and status even
                    // though categories is read-only.
                    RemoteDataConstants.c_topicFieldToObjectFieldName.TryGetValue(tf, out var sectionName);
                    return sectionName;
                })
                .Where(sn => !string.IsNullOrEmpty(sn))
                .Distinct().ToList()
        );
        #endregion
    }
}
