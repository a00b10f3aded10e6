/*
 * Decides which TopicField each SharePoint list column maps to. GetAvailableTopicFieldsInternal
 * yields a column's candidate fields in order of preference, and GetDefaultMappingType takes the
 * first allowed one; GetSPFieldMapping pairs that with the column's names.
 * CreateMappingForViewColumns and CreateMappingForListColumns choose and order the columns, then
 * CreateColumnsMapping builds the mappings lazily and lets each exclusive field go only to the
 * first column that gets it. Other helpers test for title, date and property fields, decide which
 * mappings are read-only, and join mapped internal names into a view-field string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using O365Comm.Columns;
using O365Comm.Connectors;
using O365Comm.Utilities;
using MMSharePointConnector.Data;
using static O365Comm.Connectors.List;
using Elnerex.RemoteData;

namespace MMSharePointConnector.Utilities
{
    internal static class SPMappingUtilities
    {
        /// <summary>Internal names of SharePoint's stock columns.</summary>
        internal static class InternalName_Enum
        {
            internal const string Attachments = "Attachments";
            internal const string Categories = "Categories";
            internal const string DocIcon = "DocIcon";
            internal const string DueDate = "DueDate";
            internal const string EndDate = "EndDate";
            internal const string EventDate = "EventDate";
            internal const string LinkTitle = "LinkTitle";
            internal const string LinkTitleNoMenu = "LinkTitleNoMenu";
            internal const string PercentComplete = "PercentComplete";
            internal const string Predecessors = "Predecessors";
            internal const string Priority = "Priority";
            internal const string StartDate = "StartDate";
            internal const string URL = "URL";
            internal const string fAllDayEvent = "fAllDayEvent";
        }

        /// <summary>
        /// TopicField becomes the column's first candidate. Passing allowExclusiveTopicField false
        /// skips candidates that MMUtils.IsExclusiveTopicField flags.
        /// </summary>
        internal static SPFieldMapping GetSPFieldMapping(BaseColumn column, List spList, bool allowExclusiveTopicField = true)
        {
            var mapping = new SPFieldMapping
            {
                InternalName = column.Name,
                DisplayName = column.DisplayName,
                TopicField = GetDefaultMappingType(column, spList, allowExclusiveTopicField)
            };

            return mapping;
        }

        internal static TopicField GetDefaultMappingType(BaseColumn column, List spList, bool allowExclusiveTopicField = true)
        {
            // Candidates come in order of preference, so the first one that passes the filter
            // wins. First throws InvalidOperationException if none passes.
            return GetAvailableTopicFieldsInternal(column, spList)
              .First(type => allowExclusiveTopicField || !MMUtils.IsExclusiveTopicField(type));
        }

        internal static IEnumerable<TopicField> GetAvailableTopicFields(BaseColumn column, List spList)
        {
            // Distinct is needed because a candidate can be yielded twice; for example, Text comes
            // first when exclusive fields are allowed and again when the column IsText.
            return GetAvailableTopicFieldsInternal(column, spList).Distinct();
        }

        internal static bool IsValidFieldMapping(SPFieldMapping fieldMapping, List spList)
        {
            // Checks only that the list schema still holds the mapping's internal name; the
            // display name and the topic field are not checked.
            return spList.Schema.ContainsKey(fieldMapping.InternalName);
        }

        /// <summary>
        /// A column is the default title only for its list type: a URL hyperlink in a Links list, a
        /// text Title in any list but a document library, or FileLeafRef in a document library. Any
        /// other name gives false.
        /// </summary>
        internal static bool IsDefaultTitle(BaseColumn column, List spList)
        {
            var result = false;
            switch (column.Name)
            {
                case "URL":
                    if (column is HyperlinkOrPicture)
                        result = spList.ListType == ListTypes.Links;
                    break;

                case "Title":
                    if (column.IsText)
                        result = spList.ListType != ListTypes.DocumentLibrary;
                    break;

                case "FileLeafRef":
                    result = spList.ListType == ListTypes.DocumentLibrary;
                    break;
            }

            return result;
        }

        internal static bool IsStartDate(DateAndTime column)
        {
            // This is a case-insensitive substring match, so a name such as "ProjectStartDate"
            // counts. A null column or name gives false.
            return !string.IsNullOrEmpty(column?.Name) &&
                   (column.Name.IndexOf("StartDate", StringComparison.OrdinalIgnoreCase) >= 0 ||
                    column.Name.IndexOf("EventDate", StringComparison.OrdinalIgnoreCase) >= 0);
        }

        internal static bool IsDueDate(DateAndTime column)
        {
            // Also a substring match, so "TaskEndDate" counts. The DateAndTime candidates test
            // start names before due names, so a name matching both is treated as a start date.
            return !string.IsNullOrEmpty(column?.Name) &&
                   (column.Name.IndexOf("DueDate", StringComparison.OrdinalIgnoreCase) >= 0 ||
                    column.Name.IndexOf("EndDate", StringComparison.OrdinalIgnoreCase) >= 0);
        }

        internal static bool IsProperty(TopicField topicField)
        {
            var result = false;
            // Only the ten Property values listed return true; any other TopicField gives false.
            switch (topicField)
            {

                case TopicField.PropertyText:
                case TopicField.PropertyMultilineText:
                case TopicField.PropertyDate:
                case TopicField.PropertyDateTime:
                case TopicField.PropertyNumber:
                case TopicField.PropertyInteger:
                case TopicField.PropertyPercentage:
                case TopicField.PropertyCurrency:
                case TopicField.PropertyList:
                case TopicField.PropertyBoolean:
                    result = true;
                    break;
            }
            return result;
        }

        /// <summary>
        /// Example: with view columns [Status, Title] and a calculated column whose
        /// DisplayNameSrcField is "Title", Title is found at index 1. It is removed, the calculated
        /// column is dropped, and Title is reinserted first, giving [Title, Status]. A null view,
        /// list or schema gives an empty result.
        /// </summary>
        internal static IEnumerable<SPFieldMapping> CreateMappingForViewColumns(List spList, View spView, bool ensureTextField)
        {
            var columnNames = spView?.VisibleFieldNames;
            var schema = spList?.Schema;
            if (columnNames == null || schema == null)
            {
                return Enumerable.Empty<SPFieldMapping>();
            }

            var columns = columnNames
              .Select(name =>
              {
                  // View names that are missing from the schema give null here and are filtered
                  // out on the next line.
                  schema.TryGetValue(name, out var column);
                  return column;
              })
              .Where(column => column != null)
              .ToList();

            var titleColumnIndex = columns.FindIndex(c => IsDefaultTitle(c, spList));
            BaseColumn titleColumn = (titleColumnIndex >= 0) ? columns[titleColumnIndex] : null;
            // If no title is among the view's columns, ensureTextField takes one from the whole
            // schema. It stays null when the list has none, and then the columns keep the view's
            // order.
            if (ensureTextField && titleColumn == null)
            {
                titleColumn = schema.Values
                  .FirstOrDefault(c => IsDefaultTitle(c, spList));
            }
            else if (titleColumnIndex > 0)
            {
                // A title found past the front is taken out here so that the insert below puts it
                // at index 0. A title already at index 0 is left in place and not inserted again.
                columns.RemoveAt(titleColumnIndex);
            }

            if (titleColumn != null)
            {
                // Calculated columns that display the title's value are dropped, leaving the title
                // as the only column for that value.
                columns.RemoveAll(cl => cl.IsCalculated && cl.DisplayNameSrcField == titleColumn.Name);
                if (columns.FirstOrDefault() != titleColumn)
                {
                    columns.Insert(0, titleColumn);
                }
            }

            return CreateColumnsMapping(spList, columns);
        }

        internal static IEnumerable<SPFieldMapping> CreateMappingForListColumns(List spList)
        {
            var schema = spList?.Schema;
            // Maps every schema column in the dictionary's enumeration order, with no title
            // ordering. A null list or schema yields nothing.
            return CreateColumnsMapping(spList, schema?.Select(kvp => kvp.Value));
        }

        internal static IEnumerable<SPFieldMapping> CreateColumnsMapping(List spList, IEnumerable<BaseColumn> columns)
        {
            // This is a lazy iterator, so nothing runs until it is enumerated; a null list, schema
            // or column sequence yields an empty result.
            if (spList?.Schema == null || columns == null)
            {
                yield break;
            }

            var usedExclusiveFields = new HashSet<TopicField>();
            foreach (var column in columns)
            {
                var mapping = GetSPFieldMapping(column, spList);
                if (!mapping.IsValid)
                    continue;

                // HashSet.Add returns false on a repeat. If two columns both default to the same
                // exclusive field, the first keeps it and the second falls back to its first
                // non-exclusive candidate.
                if (MMUtils.IsExclusiveTopicField(mapping.TopicField) &&
                    !usedExclusiveFields.Add(mapping.TopicField))
                {
                    mapping.TopicField = GetDefaultMappingType(column, spList, allowExclusiveTopicField: false);
                }

                yield return mapping;
            }
        }

        internal static bool IsReadOnlyMapping(ListTypes listType, TopicField topicField)
        {
            // Notes is read-only on every list. When IsCustomListType accepts the list type, every
            // other field is writable.
            var result = topicField == TopicField.Notes;
            if (result || IsCustomListType(listType))
                return result;

            // Examples: PropertyText on a contact list is read-only, but Text there is not.
            // Hyperlink is read-only on a Links list and writable on PromotedLinks. On task and
            // issue lists only Notes is read-only.
            switch (listType)
            {
                case (ListTypes.TaskList):
                case (ListTypes.Issues):
                    break;

                case (ListTypes.ContactList):
                    result = IsProperty(topicField);
                    break;

                default:
                    result = IsProperty(topicField) ||
                             topicField == TopicField.Text ||
                             topicField == TopicField.StartDate ||
                             topicField == TopicField.DueDate ||
                             (topicField == TopicField.Hyperlink && listType != ListTypes.PromotedLinks);
                    break;
            }

            return result;
        }

        internal static string MappingToViewFields(IEnumerable<SPFieldMapping> fieldMappings)
        {
            const string fieldsSeparator = ",";
            // Null or empty internal names are left out, and null input gives an empty string.
            // Internal names "Title", "" and "Status" produce "Title,Status".
            var viewFields = fieldMappings?.Select(fm => fm.InternalName).Where(name => !string.IsNullOrEmpty(name)) ?? Enumerable.Empty<string>();
            return string.Join(fieldsSeparator, viewFields);
        }

        private static IEnumerable<TopicField> GetAvailableTopicFieldsInternal(BaseColumn column, List spList)
        {
            // When this flag is set, Text is yielded first, so it is every column's default unless
            // exclusive fields are filtered out. When it is not set, PropertyText is yielded at
            // the end instead. Either way every column gets at least one candidate.
            bool allowExclusiveTopicField = spList.IsExclusiveSupported || spList.IsIssuesTaskList;
            if (allowExclusiveTopicField)
            {
                yield return TopicField.Text;
            }

            // Each column matches only its first fitting case, so a column matching more than one
            // pattern gets only the candidates of the earlier case.
            switch (column)
            {
                case DateAndTime c:
                    foreach (var fieldType in GetAvailableTopicFieldsForColumn(c))
                        yield return fieldType;
                    break;

                case NumberBase c:
                    foreach (var fieldType in GetAvailableTopicFieldsForColumn(c))
                        yield return fieldType;
                    break;

                case MultipleText c:
                    foreach (var fieldType in GetAvailableTopicFieldsForColumn(c))
                        yield return fieldType;
                    break;

                case PersonOrGroup c:
                    foreach (var fieldType in GetAvailableTopicFieldsForColumn(c))
                        yield return fieldType;
                    break;

                case Computed c:
                    foreach (var fieldType in GetAvailableTopicFieldsForColumn(c))
                        yield return fieldType;
                    break;

                // A hyperlink column in a Links list, or the ImageWidth or ImageHeight column,
                // matches no case and gets only the shared candidates.
                case HyperlinkOrPicture _
                    when spList.ListType != ListTypes.Links && column.Name != "ImageWidth" && column.Name != "ImageHeight":
                    yield return TopicField.Hyperlink;
                    break;

                case Choice _:
                    // The priority column's choices are task priorities (ConvertPrioritySPtoMM); any choice can be tags.
                    if (column.Name == InternalName_Enum.Priority)
                        yield return TopicField.Priority;
                    yield return TopicField.Tag;
                    break;

                case LookupColumn _:
                    // Lookup columns map to numbers, with integer preferred.
                    yield return TopicField.PropertyInteger;
                    yield return TopicField.PropertyNumber;
                    break;
            }

            // Added after the type-specific candidates, so on a list without exclusive support a
            // text column gets Text ahead of PropertyText.
            if (column.IsText)
                yield return TopicField.Text;

            if (!allowExclusiveTopicField)
            {
                yield return TopicField.PropertyText;

                // UniqueID is offered only as a last resort, and only on lists that don't allow
                // exclusive fields.
                if (spList.IsExternalListsSupported)
                {
                    yield return TopicField.UniqueID;
                }
            }
        }

        private static IEnumerable<TopicField> GetAvailableTopicFieldsForColumn(DateAndTime column)
        {
            // For start-like or due-like names the matching date field leads and the date property
            // follows, with nothing else. Other date columns prefer the property, then StartDate,
            // then DueDate. For example, a "TaskDueDate" column without a time part gives DueDate,
            // then PropertyDate.
            if (IsStartDate(column))
            {
                yield return TopicField.StartDate;
                yield return column.DisplayDateAndTime 
                    ? TopicField.PropertyDateTime 
                    : TopicField.PropertyDate;
                yield break;
            }
            
            if (IsDueDate(column))
            {
                yield return TopicField.DueDate;
                yield return column.DisplayDateAndTime
                    ? TopicField.PropertyDateTime
                    : TopicField.PropertyDate;
                yield break;
            }

            yield return column.DisplayDateAndTime
                ? TopicField.PropertyDateTime
                : TopicField.PropertyDate;
            yield return TopicField.StartDate;
            yield return TopicField.DueDate;
        }

        private static IEnumerable<TopicField> GetAvailableTopicFieldsForColumn(NumberBase column)
        {
            // Example: PercentComplete as a percentage Number gives Progress and then
            // PropertyPercentage. A Number named "Budget" with two decimal places gives only
            // PropertyNumber.
            var isProgress = column.Name == "PercentComplete";
            if (isProgress)
            {
                yield return TopicField.Progress;
            }

            switch (column)
            {
                case Number c:
                    // Custom currency ends the sequence at once, so it skips the percentage and
                    // decimal checks.
                    if (c.IsCustomCurrency)
                    {
                        yield return TopicField.PropertyCurrency;
                        yield break;
                    }

                    if (c.Percentage)
                    {
                        yield return TopicField.PropertyPercentage;
                        // Stops here because Progress was already yielded first for
                        // PercentComplete, which avoids yielding it twice.
                        if (isProgress)
                            break;

                        yield return TopicField.Progress;
                        break;
                    }

                    // Zero decimal places map to an integer property; any other count maps to a
                    // general number.
                    if (c.NumberOfDecimalPlaces == 0)
                    {
                        yield return TopicField.PropertyInteger;
                        break;
                    }

                    yield return TopicField.PropertyNumber;
                    break;

                case Integer _:
                    yield return TopicField.PropertyInteger;
                    break;

                case Currency _:
                    yield return TopicField.PropertyCurrency;
                    break;
            }
        }


        private static IEnumerable<TopicField> GetAvailableTopicFieldsForColumn(MultipleText column)
        {
            // These three always come in this order. Text may also come from IsText or the
            // list-level candidate, and GetAvailableTopicFields removes the repeats.
            yield return TopicField.PropertyMultilineText;
            yield return TopicField.Notes;
            yield return TopicField.Text;
        }

        private static IEnumerable<TopicField> GetAvailableTopicFieldsForColumn(PersonOrGroup column)
        {
            // Multi-assignment people columns map to a text property and single ones to a list
            // property. Resource is always offered second.
            if (column.SupportsMultipleAssignments)
            {
                yield return TopicField.PropertyText;
            }
            else
            {
                yield return TopicField.PropertyList;
            }
            yield return TopicField.Resource;
        }

        private static IEnumerable<TopicField> GetAvailableTopicFieldsForColumn(Computed column)
        {
            // ResultType is matched as an exact string, and any unlisted value, including null,
            // falls through to PropertyText at the end.
            switch (column.ResultType)
            {
                case "Boolean":
                    yield return TopicField.PropertyBoolean;
                    yield break;

                case "DateTime":
                    // Only a Format of exactly "DateTime" gives PropertyDateTime; any other format
                    // gives PropertyDate.
                    yield return column.Format == "DateTime"
                        ? TopicField.PropertyDateTime
                        : TopicField.PropertyDate;

                    // A case-insensitive match on the name: "TaskEndDate" contains "date" and
                    // "end", so it gives DueDate before StartDate, while "Modified" lacks "date"
                    // and gives StartDate first.
                    if (column.Name.IndexOf("date", StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        if (column.Name.IndexOf("end", StringComparison.OrdinalIgnoreCase) >= 0 ||
                            column.Name.IndexOf("due", StringComparison.OrdinalIgnoreCase) >= 0)
                        {
                            yield return TopicField.DueDate;
                            yield return TopicField.StartDate;
                            yield break;
                        }
                    }

                    yield return TopicField.StartDate;
                    yield return TopicField.DueDate;
                    yield break;

                case "Number":
                    // Percentage here is a string; "TRUE" in any case or "1" counts as true. Any
                    // other value, such as "0" or empty, gives PropertyNumber alone.
                    if (!string.IsNullOrEmpty(column.Percentage))
                    {
                        if (column.Percentage.Equals("TRUE", StringComparison.OrdinalIgnoreCase) ||
                            column.Percentage.Equals("1"))
                        {
                            yield return TopicField.PropertyPercentage;
                            yield return TopicField.PropertyNumber;
                            yield break;
                        }
                    }

                    yield return TopicField.PropertyNumber;
                    yield break;

                case "Currency":
                    yield return TopicField.PropertyCurrency;
                    yield break;
            }

            // Reached only by result types that no case handles.
            yield return TopicField.PropertyText;
        }
    }
}
