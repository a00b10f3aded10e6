/*
 * Collects the key names and value-type ids used in remote topic data, and regroups the same keys
 * under ObjectKeys and ValueTypes for the Planner mapping. It also holds length limits for
 * connection and query names, the date bounds of an unrestricted filter, default captions of
 * shared remote fields, and a map from each TopicField to the object key that carries its data.
 * The nested classes alias the top-level constants, so each key string is defined once and every
 * alias follows it. The captions are read from Resources once, at type initialization, so later
 * culture changes do not reach them.
 */
using Elnerex.RemoteData;
using System;
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public static class RemoteDataConstants
    {
        /// <summary>
        /// Topic object keys; some differ from their member names, such as Notes, stored as
        /// notesHtml, and Hyperlinks, stored as links.
        /// </summary>
        public const string AllowedValues = "allowedValues";
        public const string Comments = "comments";
        public const string DueDate = "dueDate";
        public const string Group = "group";
        public const string Html = "html";
        public const string Hyperlinks = "links";
        public const string Icons = "icons";
        public const string Id = "id";
        public const string MultipleValues = "multipleValues";
        public const string Name = "name";
        public const string Notes = "notesHtml";
        public const string Priority = "priority";
        public const string Progress = "progress";
        public const string Properties = "properties";
        public const string ReadOnly = "readOnly";
        public const string Relationships = "relationships";
        /// <summary>
        /// Inside this class the simple names Resources and Properties mean these constants, which
        /// is why FieldDefaultNames spells out the resource class in full.
        /// </summary>
        public const string Resources = "resources";
        public const string StartDate = "startDate";
        public const string Subtopics = "subtopics";
        public const string Tags = "tags";
        public const string Text = "text";
        public const string Type = "type";
        public const string Values = "values";

        /// <summary>
        /// Type ids stored under Type; ValueTypes aliases all of them except datetime and
        /// multiLineText.
        /// </summary>
        public const string TypeBooleanId = "boolean";
        public const string TypeDateId = "date";
        public const string TypeDateTimeId = "datetime";
        public const string TypeIntegerId = "integer";
        public const string TypeNumberId = "number";
        public const string TypePercentageId = "percentage";
        public const string TypeStringId = "string";
        public const string TypeMultiLineTextId = "multiLineText";

        /// <summary>
        /// The names above, grouped as the Planner mapping reads them (BaseConstants.ObjectKeys and ValueTypes).
        /// </summary>
        public static class ObjectKeys
        {
            /// <summary>
            /// ValueUrl aliases Url, declared further down; constant references do not depend on
            /// declaration order.
            /// </summary>
            public const string ID = Id, ValueType = Type, Links = Hyperlinks, NotesHtml = Notes, ValueUrl = Url;
            public const string AllowedValues = RemoteDataConstants.AllowedValues, Comments = RemoteDataConstants.Comments, DueDate = RemoteDataConstants.DueDate,
                Group = RemoteDataConstants.Group, Icons = RemoteDataConstants.Icons, MultipleValues = RemoteDataConstants.MultipleValues, Name = RemoteDataConstants.Name,
                Priority = RemoteDataConstants.Priority, Progress = RemoteDataConstants.Progress, Properties = RemoteDataConstants.Properties, ReadOnly = RemoteDataConstants.ReadOnly,
                Relationships = RemoteDataConstants.Relationships, Resources = RemoteDataConstants.Resources, StartDate = RemoteDataConstants.StartDate,
                Subtopics = RemoteDataConstants.Subtopics, Tags = RemoteDataConstants.Tags, Text = RemoteDataConstants.Text, Values = RemoteDataConstants.Values;
        }

        public static class ValueTypes
        {
            /// <summary>
            /// TextType is the string id, not multiLineText.
            /// </summary>
            public const string BooleanType = TypeBooleanId, DateType = TypeDateId, IntegerType = TypeIntegerId, NumberType = TypeNumberId,
                PercentageType = TypePercentageId, TextType = TypeStringId;
        }

        /// <summary>
        /// Keys kept apart from the topic keys; TopicField here is the string topicField, not the
        /// enum of the same name.
        /// </summary>
        public const string FieldId = "fieldId";
        public const string Filter = "filter";
        public const string Mappings = "mappings";
        public const string Options = "options";
        public const string TopicField = "topicField";

        public const string Author = "author";
        /// <summary>
        /// CountPropertyId is stored as resultCount, unlike its member name.
        /// </summary>
        public const string CountPropertyId = "resultCount";
        public const string Created = "created";
        public const string Email = "email";
        /// <summary>
        /// Url also backs ObjectKeys.ValueUrl.
        /// </summary>
        public const string Url = "url";

        public const int MaxConnectionNameLength = 80;
        public const int MaxQueryNameLength = 80;

        /// <summary>
        /// The bounds of a date filter that takes any date.
        /// </summary>
        public static readonly DateTime c_minFilterDate = new DateTime(1900, 1, 1);
        /// <summary>
        /// Like c_minFilterDate, a static readonly field because a DateTime cannot be a C#
        /// constant; both bounds have no time part and an unspecified Kind.
        /// </summary>
        public static readonly DateTime c_maxFilterDate = new DateTime(2999, 12, 31);

        /// <summary>
        /// Default captions of the remote fields that several sources share, by field id.
        /// </summary>
        public static IReadOnlyDictionary<string, string> FieldDefaultNames { get; } = new Dictionary<string, string>
        {
            { "title", Elnerex.Wildcat.RestClient.Properties.Resources.TitleLabel },
            { "body", Elnerex.Wildcat.RestClient.Properties.Resources.BodyLabel },
            { "description", Elnerex.Wildcat.RestClient.Properties.Resources.DescriptionLabel },
            { "categories", Elnerex.Wildcat.RestClient.Properties.Resources.CategoriesLabel },
            { "importance", Elnerex.Wildcat.RestClient.Properties.Resources.ImportanceLabel },
            { "status", Elnerex.Wildcat.RestClient.Properties.Resources.StatusLabel },
            { "priority", Elnerex.Wildcat.RestClient.Properties.Resources.PriorityLabel },
            { "percentComplete", Elnerex.Wildcat.RestClient.Properties.Resources.PercentCompleteLabel },
            { "startDateTime", Elnerex.Wildcat.RestClient.Properties.Resources.StartDateLabel },
            { "dueDateTime", Elnerex.Wildcat.RestClient.Properties.Resources.DueDateLabel },
            { "createdDateTime", Elnerex.Wildcat.RestClient.Properties.Resources.CreatedDateLabel },
            { "isReminderOn", Elnerex.Wildcat.RestClient.Properties.Resources.IsReminderOnLabel },
        };

        /// <summary>
        /// Many TopicField values share a key: TopicText, Text and Default all map to text, and
        /// every listed property and attribute value maps to properties. A value with no entry
        /// makes the indexer throw KeyNotFoundException. The enum is written in full because the
        /// TopicField constant above shadows its name in expressions.
        /// </summary>
        public static IReadOnlyDictionary<TopicField, string> c_topicFieldToObjectFieldName = new Dictionary<TopicField, string>
        {
            { Elnerex.RemoteData.TopicField.TopicText, Text },
            { Elnerex.RemoteData.TopicField.Text, Text },
            { Elnerex.RemoteData.TopicField.Default, Text },
            { Elnerex.RemoteData.TopicField.Tag, Tags },
            { Elnerex.RemoteData.TopicField.Tags, Tags },
            { Elnerex.RemoteData.TopicField.Icon, Icons },
            { Elnerex.RemoteData.TopicField.Icons, Icons },
            { Elnerex.RemoteData.TopicField.Hyperlink, Hyperlinks },
            // Properties
            { Elnerex.RemoteData.TopicField.Property, Properties },
            { Elnerex.RemoteData.TopicField.Property01, Properties },
            { Elnerex.RemoteData.TopicField.Property02, Properties },
            { Elnerex.RemoteData.TopicField.Property03, Properties },
            { Elnerex.RemoteData.TopicField.Property04, Properties },
            { Elnerex.RemoteData.TopicField.Property05, Properties },
            { Elnerex.RemoteData.TopicField.Property06, Properties },
            { Elnerex.RemoteData.TopicField.Property07, Properties },
            { Elnerex.RemoteData.TopicField.Property09, Properties },
            { Elnerex.RemoteData.TopicField.AttributeText1, Properties },
            { Elnerex.RemoteData.TopicField.AttributeTextList, Properties },
            { Elnerex.RemoteData.TopicField.AttributeBoolean1, Properties },
            { Elnerex.RemoteData.TopicField.Priority, Priority },
            { Elnerex.RemoteData.TopicField.Progress, Progress },
            { Elnerex.RemoteData.TopicField.StartDate, StartDate },
            { Elnerex.RemoteData.TopicField.DueDate, DueDate },
            { Elnerex.RemoteData.TopicField.Resource, Resources },
            { Elnerex.RemoteData.TopicField.Resources, Resources },
            { Elnerex.RemoteData.TopicField.Notes, Notes },
            { Elnerex.RemoteData.TopicField.Comments, Comments },
        };
    }
}
