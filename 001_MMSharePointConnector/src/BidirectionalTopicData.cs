/*
 * Keeps a snapshot of a MindManager topic's title, task info, notes, tags and custom properties,
 * taken by the constructor, and later compares a topic against it. IsChanged answers yes or no,
 * stopping at the first difference it finds. The static GetChangedData walks title, task info,
 * tags, custom properties and notes in that order and yields a ColumnValue for each field that is
 * mapped to a list column and differs from the snapshot. With no snapshot, a mapped title is
 * emitted without comparison and notes are compared against an empty string.
 */
using Elnerex;
using Elnerex.MindManager.Interop;
using Elnerex.RemoteData;
using O365Comm.Columns;
using O365Comm.Connectors;
using System;
using System.Collections.Generic;
using System.Linq;
using MMSharePointConnector.Data;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.Utilities;

namespace MMSharePointConnector
{
    internal class BidirectionalTopicData
    {
        // SharePoint data

        private string Guid { get; }
        /// <summary>
        /// May be null, in which case IsChanged skips the title comparison.
        /// </summary>
        private string Title { get; }
        private TaskInfo TaskInfo { get; }
        /// <summary>
        /// Held as a set so comparisons ignore order and duplicate tags.
        /// </summary>
        private HashSet<TagInfo> SpTags { get; }
        private List<CustomPropertyInfo> CustomProperties { get; }
        private NotesInfo NotesInfo { get; }

        // SharePoint <--> MindManager

        public int BeforeChanges { get; set; }

        // Ctor

        public BidirectionalTopicData(Topic aTopic)
        {
            Guid = aTopic.Guid;
            Title = MMTopic.GetTopicTitle(aTopic);
            NotesInfo = new NotesInfo(aTopic);
            TaskInfo = new TaskInfo(aTopic);
            // Read with the same two flags used in IsChanged and GetChangedProperties, so the
            // snapshot and later reads describe the same set of properties.
            CustomProperties = MMCustomProperties.GetCustomPropertiesInfo(aTopic, true, true);
            SpTags = new HashSet<TagInfo>(MMTopic.GetSPTags(aTopic));
        }

        // Public methods

        public bool IsChanged(Topic aTopic)
        {
            // Each check runs only while res is still false, so the later and costlier reads of
            // tags and properties are skipped once a difference is found.
            var res = false;

            if (!res && Title != null)
                res = (Title != MMTopic.GetTopicTitle(aTopic));

            if (!res)
                res = (!new TaskInfo(aTopic).Equals(TaskInfo));

            if (!res)
                res = (!new NotesInfo(aTopic).Equals(NotesInfo));

            if (!res)
            {
                var tags = new HashSet<TagInfo>(MMTopic.GetSPTags(aTopic));
                if (tags.Count != SpTags.Count)
                    res = true;
                else
                {
                    // After this call the fresh set holds only the tags that are in exactly one of
                    // the two sets, so with equal counts any leftover means a change, e.g. {A,B}
                    // against {A,C} leaves {B,C}.
                    tags.SymmetricExceptWith(SpTags);
                    res = tags.Any();
                }
            }

            // Only properties present both in the snapshot and on the topic are compared; a
            // property added or removed locally does not count as a change. ToDictionary throws if
            // two properties share a Uri.
            if (!res && CustomProperties?.Any() == true)
            {
                var localProps = MMCustomProperties.GetCustomPropertiesInfo(aTopic, true, true).ToDictionary(item => item.Uri);
                foreach (var remoteProp in CustomProperties)
                {
                    if (localProps.TryGetValue(remoteProp.Uri, out var localProp))
                    {
                        if (!IsObjectsEqual(remoteProp.Value, localProp.Value))
                        {
                            res = true;
                            break;
                        }
                    }
                }
            }

            return res;
        }

        /// <summary>
        /// An iterator: nothing is read from the topic until the result is enumerated.
        /// </summary>
        internal static IEnumerable<ColumnValue> GetChangedData(List spList, Topic topic, IEnumerable<SPFieldMapping> mappings
            , BidirectionalTopicData initialState = null)
        {
            var columns = spList.Schema;
            var isInitValExist = initialState != null;
            BaseColumn column;

            // check if title was changed

            var title = MMTopic.GetTopicTitle(topic);
            if (!isInitValExist || title != initialState.Title)
            {
                // Only the first Text mapping is used, and nothing is emitted unless its column
                // exists in the list schema.
                var mapping = mappings.FirstOrDefault(item => item.TopicField == TopicField.Text);
                if (mapping != null && columns.TryGetValue(mapping.InternalName, out column))
                    yield return new ColumnValue(column, title, mapping.TopicField);
            }

            // task info

            foreach (var item in TaskInfo.GetChangedData(topic, columns, mappings, initialState?.TaskInfo))
                yield return item;

            // sp tags 

            var tagsChanges = GetChangedTags(topic, spList, mappings, initialState?.SpTags).ToArray();
            if (!isInitValExist || tagsChanges.Length > 0)
                foreach (var item in tagsChanges)
                    yield return item;

            // custom properties

            foreach (var item in GetChangedProperties(topic, columns, mappings, initialState?.CustomProperties))
                yield return item;

            // Check for mapped Notes
            var notesMapping = mappings.FirstOrDefault(item => item.TopicField == TopicField.Notes);

            // Notes are sent only when a Notes mapping exists and its column is in the schema.
            if (notesMapping != null && columns.TryGetValue(notesMapping.InternalName, out column))
            {
                var notesInfo = new NotesInfo(topic);

                // Any column that is not MultipleText, or a MultipleText set to plain text,
                // receives plain text; a rich MultipleText receives XHTML.
                var isPlainTextColumn = !(column is MultipleText multipleTextColumn) ||
                                        multipleTextColumn.TextType == MultipleText.TextTypes.PlainText;

                if (isPlainTextColumn)
                {
                    // Without a snapshot the notes are compared against an empty string, so empty
                    // notes produce no value.
                    if (notesInfo.PlainText != (initialState?.NotesInfo.PlainText ?? string.Empty))
                    {
                        yield return new ColumnValue(column, notesInfo.PlainText, notesMapping.TopicField);
                        // Ends the sequence once the plain text value is emitted.
                        yield break;
                    }
                }

                if (!isPlainTextColumn)
                {
                    if (notesInfo.XHTML != (initialState?.NotesInfo.XHTML ?? string.Empty))
                        yield return new ColumnValue(column, notesInfo.XHTML, notesMapping.TopicField);
                }
            }
        }

        // Private methods

        private static IEnumerable<ColumnValue> GetChangedTags(Topic topic, List spList
            , IEnumerable<SPFieldMapping> mappings, IEnumerable<TagInfo> initialTags)
        {
            var currentTags = new HashSet<TagInfo>(MMTopic.GetSPTags(topic));
            // Returns nothing when the current tags match the snapshot, so the document wrapper is
            // not created at all.
            if (currentTags.UnorderedEquals(initialTags, null, true))
                return Enumerable.Empty<ColumnValue>();

            var res = new List<ColumnValue>();
            // Group ids already written from the current tags; the later pass over the initial
            // tags skips these, so it only clears groups that no longer hold any current tag.
            var usedGroups = new HashSet<string>();
            var columns = spList.Schema;

            // The document wrapper is disposed when the using block ends, after both passes have
            // run.
            using (var document = topic.Document.CreateComObjectWrapper())
            {
                void addChangedGroups(IEnumerable<IGrouping<string, TagInfo>> tagGroups, bool initialTagsGroups)
                {
                    if (tagGroups == null || !tagGroups.Any()) return;

                    foreach (var group in tagGroups)
                    {
                        if (
                            // skip initial tags groups that were already handled for current tags
                            (initialTagsGroups && usedGroups.Contains(group.Key))
                        )
                            continue;

                        // Tags whose marker group cannot be found are skipped.
                        var groupInfo = MMUtils.FindMarkerGroupInfo(document.Item, group.Key, true);
                        if (groupInfo == null) continue;

                        // sp tag group
                        if (!string.IsNullOrEmpty(groupInfo.InternalName) &&
                            columns.TryGetValue(groupInfo.InternalName, out var column) &&
                            groupInfo.ColumnId == column.Id
                        )
                        {
                            // A current group sends its tag names joined by "; ", e.g. Red and
                            // Blue give "Red; Blue"; a group from the initial tags sends an empty
                            // string, which clears the column.
                            var tagsMarkers = initialTagsGroups
                                ? string.Empty
                                : string.Join("; ", group.Select(item => item.Name));

                            res.Add(new ColumnValue(column, tagsMarkers, Elnerex.RemoteData.TopicField.Tag));

                            if (!initialTagsGroups)
                                usedGroups.Add(groupInfo.GroupId);
                        }

                        // sp categories group
                        else if (groupInfo.IsCategories() && spList.CategoriesColumn != null)
                        {
                            // Categories are used only when the group is not bound to a tag column
                            // of this list and the list has a categories column.
                            var categoriesMarkers = initialTagsGroups
                                ? string.Empty
                                : string.Join("; ", group.Select(item => item.Name));

                            res.Add(new ColumnValue(spList.CategoriesColumn, categoriesMarkers, Elnerex.RemoteData.TopicField.Tag));

                            if (!initialTagsGroups)
                                usedGroups.Add(groupInfo.GroupId);
                        }
                    }
                }

                {
                    // Current tags must run first so that usedGroups is filled before the initial
                    // tags are checked.
                    var tagGroups = currentTags.GroupBy(item => item.GroupId);
                    addChangedGroups(tagGroups, initialTagsGroups: false);
                }

                {
                    // Null when there is no snapshot; addChangedGroups then returns at once.
                    var tagGroups = initialTags?.GroupBy(item => item.GroupId);
                    addChangedGroups(tagGroups, initialTagsGroups: true);
                }
            }

            return res;
        }

        private static IEnumerable<ColumnValue> GetChangedProperties(Topic topic
            , IReadOnlyDictionary<string, BaseColumn> schema, IEnumerable<SPFieldMapping> mappings, IEnumerable<CustomPropertyInfo> initialProperties)
        {
            // The topic is read only when the snapshot has properties; otherwise nothing is
            // yielded.
            var currentProperties = initialProperties?.Any() == true
                ? MMCustomProperties.GetCustomPropertiesInfo(topic, true, true)
                : null;

            if (currentProperties != null)
            {
                if (!currentProperties.Any())
                    yield break;

                var initPropsDictionary = initialProperties.ToDictionary(item => item.Uri);
                foreach (var currentProperty in currentProperties)
                {
                    // A property is sent only when it existed in the snapshot and its value now
                    // differs from the snapshot value.
                    if (initPropsDictionary.TryGetValue(currentProperty.Uri, out var initProperty) &&
                        !IsObjectsEqual(currentProperty.Value, initProperty.Value))
                    {
                        // The column name comes from the property URI, and the matching mapping
                        // must be a property-type topic field on that column.
                        var columnName = MMUtils.CustomPropUriToName(currentProperty.Uri);
                        var mapping = schema.TryGetValue(columnName, out var column)
                            ? mappings.FirstOrDefault(item => item.InternalName == columnName
                                && SPMappingUtilities.IsProperty(item.TopicField)
                            )
                            : null;

                        if (mapping != null)
                            yield return new ColumnValue(column, currentProperty.Value, mapping.TopicField);
                    }
                }
            }
        }

        /// <summary>
        /// Two nulls are equal, a null and a non-null value are not, and other pairs use
        /// val1.Equals, so boxed 5 and boxed 5 match while an int 5 and a double 5.0 do not.
        /// </summary>
        private static bool IsObjectsEqual(object val1, object val2)
        {
            return val1 == null && val2 == null
                || val1?.Equals(val2) == true;
        }
    }
}
