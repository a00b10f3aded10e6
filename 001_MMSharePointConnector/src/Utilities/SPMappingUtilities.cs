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
            return GetAvailableTopicFieldsInternal(column, spList)
              .First(type => allowExclusiveTopicField || !MMUtils.IsExclusiveTopicField(type));
        }

        internal static IEnumerable<TopicField> GetAvailableTopicFields(BaseColumn column, List spList)
        {
            return GetAvailableTopicFieldsInternal(column, spList).Distinct();
        }

        internal static bool IsValidFieldMapping(SPFieldMapping fieldMapping, List spList)
        {
            return spList.Schema.ContainsKey(fieldMapping.InternalName);
        }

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
            return !string.IsNullOrEmpty(column?.Name) &&
                   (column.Name.IndexOf("StartDate", StringComparison.OrdinalIgnoreCase) >= 0 ||
                    column.Name.IndexOf("EventDate", StringComparison.OrdinalIgnoreCase) >= 0);
        }

        internal static bool IsDueDate(DateAndTime column)
        {
            return !string.IsNullOrEmpty(column?.Name) &&
                   (column.Name.IndexOf("DueDate", StringComparison.OrdinalIgnoreCase) >= 0 ||
                    column.Name.IndexOf("EndDate", StringComparison.OrdinalIgnoreCase) >= 0);
        }

        internal static bool IsProperty(TopicField topicField)
        {
            var result = false;
            switch (topicField)
            {

                case TopicField.Owner:
                case TopicField.OwnerNotes:
                case TopicField.DateTask:
                case TopicField.DateTaskFloating:
                case TopicField.NumberNotes:
                case TopicField.Number:
                case TopicField.PercentNumber:
                case TopicField.Currency:
                case TopicField.Responsible:
                case TopicField.Checkbox:
                    result = true;
                    break;
            }
            return result;
        }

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
                  schema.TryGetValue(name, out var column);
                  return column;
              })
              .Where(column => column != null)
              .ToList();

            var titleColumnIndex = columns.FindIndex(c => IsDefaultTitle(c, spList));
            BaseColumn titleColumn = (titleColumnIndex >= 0) ? columns[titleColumnIndex] : null;
            if (ensureTextField && titleColumn == null)
            {
                titleColumn = schema.Values
                  .FirstOrDefault(c => IsDefaultTitle(c, spList));
            }
            else if (titleColumnIndex > 0)
            {
                columns.RemoveAt(titleColumnIndex);
            }

            if (titleColumn != null)
            {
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
            return CreateColumnsMapping(spList, schema?.Select(kvp => kvp.Value));
        }

        internal static IEnumerable<SPFieldMapping> CreateColumnsMapping(List spList, IEnumerable<BaseColumn> columns)
        {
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
            var result = topicField == TopicField.Operator;
            if (result || IsCustomListType(listType))
                return result;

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
                             topicField == TopicField.Description ||
                             topicField == TopicField.TimeframeBeginning ||
                             topicField == TopicField.TimeframeEnd ||
                             (topicField == TopicField.Hyperlink && listType != ListTypes.PromotedLinks);
                    break;
            }

            return result;
        }

        internal static string MappingToViewFields(IEnumerable<SPFieldMapping> fieldMappings)
        {
            const string fieldsSeparator = ",";
            var viewFields = fieldMappings?.Select(fm => fm.InternalName).Where(name => !string.IsNullOrEmpty(name)) ?? Enumerable.Empty<string>();
            return string.Join(fieldsSeparator, viewFields);
        }

        private static IEnumerable<TopicField> GetAvailableTopicFieldsInternal(BaseColumn column, List spList)
        {
            bool allowExclusiveTopicField = spList.IsExclusiveSupported || spList.IsIssuesTaskList;
            if (allowExclusiveTopicField)
            {
                yield return TopicField.ExclusiveOwner;
            }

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

                case HyperlinkOrPicture _
                    when spList.ListType != ListTypes.Links && column.Name != "ImageWidth" && column.Name != "ImageHeight":
                    yield return TopicField.Hyperlink;
                    break;

                case LookupColumn _:
                    yield return TopicField.Number;
                    yield return TopicField.NumberNotes;
                    break;
            }

            if (column.IsText)
                yield return TopicField.Description;

            if (!allowExclusiveTopicField)
            {
                yield return TopicField.Owner;

                if (spList.IsExternalListsSupported)
                {
                    yield return TopicField.UniqueID;
                }
            }
        }

        private static IEnumerable<TopicField> GetAvailableTopicFieldsForColumn(DateAndTime column)
        {
            if (IsStartDate(column))
            {
                yield return TopicField.TimeframeBeginning;
                yield return column.DisplayDateAndTime 
                    ? TopicField.DateTaskFloating 
                    : TopicField.DateTask;
                yield break;
            }
            
            if (IsDueDate(column))
            {
                yield return TopicField.TimeframeEnd;
                yield return column.DisplayDateAndTime
                    ? TopicField.DateTaskFloating
                    : TopicField.DateTask;
                yield break;
            }

            yield return column.DisplayDateAndTime
                ? TopicField.DateTaskFloating
                : TopicField.DateTask;
            yield return TopicField.TimeframeBeginning;
            yield return TopicField.TimeframeEnd;
        }

        private static IEnumerable<TopicField> GetAvailableTopicFieldsForColumn(NumberBase column)
        {
            var isProgress = column.Name == "PercentComplete";
            if (isProgress)
            {
                yield return TopicField.Progress;
            }

            switch (column)
            {
                case Number c:
                    if (c.IsCustomCurrency)
                    {
                        yield return TopicField.Currency;
                        yield break;
                    }

                    if (c.Percentage)
                    {
                        yield return TopicField.PercentNumber;
                        if (isProgress)
                            break;

                        yield return TopicField.Progress;
                        break;
                    }

                    if (c.NumberOfDecimalPlaces == 0)
                    {
                        yield return TopicField.Number;
                        break;
                    }

                    yield return TopicField.NumberNotes;
                    break;

                case Integer _:
                    yield return TopicField.Number;
                    break;

                case Currency _:
                    yield return TopicField.Currency;
                    break;
            }
        }


        private static IEnumerable<TopicField> GetAvailableTopicFieldsForColumn(MultipleText column)
        {
            yield return TopicField.OwnerNotes;
            yield return TopicField.Operator;
            yield return TopicField.Description;
        }

        private static IEnumerable<TopicField> GetAvailableTopicFieldsForColumn(PersonOrGroup column)
        {
            if (column.SupportsMultipleAssignments)
            {
                yield return TopicField.Owner;
            }
            else
            {
                yield return TopicField.Responsible;
            }
            yield return TopicField.Contact;
        }

        private static IEnumerable<TopicField> GetAvailableTopicFieldsForColumn(Computed column)
        {
            switch (column.ResultType)
            {
                case "Boolean":
                    yield return TopicField.Checkbox;
                    yield break;

                case "DateTime":
                    yield return column.Format == "DateTime"
                        ? TopicField.DateTaskFloating
                        : TopicField.DateTask;

                    if (column.Name.IndexOf("date", StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        if (column.Name.IndexOf("end", StringComparison.OrdinalIgnoreCase) >= 0 ||
                            column.Name.IndexOf("due", StringComparison.OrdinalIgnoreCase) >= 0)
                        {
                            yield return TopicField.TimeframeEnd;
                            yield return TopicField.TimeframeBeginning;
                            yield break;
                        }
                    }

                    yield return TopicField.TimeframeBeginning;
                    yield return TopicField.TimeframeEnd;
                    yield break;

                case "Number":
                    if (!string.IsNullOrEmpty(column.Percentage))
                    {
                        if (column.Percentage.Equals("TRUE", StringComparison.OrdinalIgnoreCase) ||
                            column.Percentage.Equals("1"))
                        {
                            yield return TopicField.PercentNumber;
                            yield return TopicField.NumberNotes;
                            yield break;
                        }
                    }

                    yield return TopicField.NumberNotes;
                    yield break;

                case "Currency":
                    yield return TopicField.Currency;
                    yield break;
            }

            yield return TopicField.Owner;
        }
    }
}
