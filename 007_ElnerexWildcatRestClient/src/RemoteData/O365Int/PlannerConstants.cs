/*
 * Holds the Planner feature name, a web host path, the JSON property names used for Planner data,
 * and three read-only tables that map field keys, priority values and category values to resource
 * label text. The field table is keyed by the property-name constants themselves, so a label
 * lookup and the JSON handling share one spelling. All three tables are built once, when the type
 * is first initialized, and the resource strings are read at that moment. Later changes to what
 * those resource properties return do not reach the tables.
 */
using System.Collections.Generic;
using Elnerex.Wildcat.RestClient.Properties;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Only static members are declared here, so nothing depends on an instance. If the collection
    /// initializers below hit a duplicate key, Add throws during type initialization and every
    /// member of the class becomes unusable.
    /// </summary>
    internal class PlannerConstants
    {
        /// <summary>
        /// Kept as a plain const, so the value is copied into each caller at build time.
        /// </summary>
        internal const string FeatureName = "Planner";

        /// <summary>
        /// The host carries no scheme and no trailing slash, but it does include a path. A URL
        /// built from it has to add the scheme in front and a separator before any further segment.
        /// </summary>
        internal const string BusinessWebHost = "planner.cloud.microsoft/webui/v1";

        /// <summary>
        /// These names are compared as exact JSON property names, so their casing matters. For
        /// example, CheckList is all lower case while CheckListItems is camel case, and each must
        /// stay as written.
        /// </summary>
        internal const string AppliedCategories = "appliedCategories";
        /// <summary>
        /// Also a key in FieldDefaultNames, so renaming it changes both the JSON name and the label
        /// lookup.
        /// </summary>
        internal const string Assignments = "assignments";
        /// <summary>
        /// Also a key in FieldDefaultNames, where it maps to the bucket label.
        /// </summary>
        internal const string BucketId = "bucketId";
        internal const string Buckets = "buckets";
        internal const string Categories = "categories";
        internal const string CategoryDescriptions = "categoryDescriptions";
        internal const string CategoryNames = "categoryNames";
        internal const string CheckedDateTime = "checkedDateTime";
        internal const string CheckList = "checklist";
        /// <summary>
        /// Also a key in FieldDefaultNames. It is a different string from CheckList, so the two
        /// constants cannot be swapped.
        /// </summary>
        internal const string CheckListItems = "checkListItems";
        internal const string CompletedDateTime = "completedDateTime";
        internal const string Container = "container";
        internal const string ContainerId = "containerId";
        internal const string Content = "content";
        internal const string ContentType = "contentType";
        internal const string CreatedDateTime = "createdDateTime";
        internal const string Description = "description";
        internal const string DisplayName = "displayName";
        internal const string DueDateTime = "dueDateTime";
        internal const string DueDateTimeCriteria = "dueDateTimeCriteria";
        internal const string GroupId = "groupId";
        internal const string Id = "id";
        internal const string Importance = "importance";
        internal const string IsChecked = "isChecked";
        internal const string LastModifiedBy = "lastModifiedBy";
        internal const string LastModifiedDateTime = "lastModifiedDateTime";
        internal const string Mail = "mail";
        internal const string MatchCriteria = "matchCriteria";
        internal const string Name = "name";
        internal const string OrderHint = "orderHint";
        internal const string PercentComplete = "percentComplete";
        /// <summary>
        /// Also a key in FieldDefaultNames. PlanId and PlanTitle are distinct keys that map to the
        /// same plan label. Sharing a value is allowed in a dictionary; only the keys must differ.
        /// </summary>
        internal const string PlanId = "planId";
        internal const string Planned = "planned";
        /// <summary>
        /// Also a key in FieldDefaultNames, mapping to the same label as PlanId.
        /// </summary>
        internal const string PlanTitle = "planTitle";
        /// <summary>
        /// PriorityDefaultNames has four entries, so a priority value outside those four has no
        /// label in the table.
        /// </summary>
        internal const string Priority = "priority";
        internal const string Private = "private";
        internal const string QueryType = "queryType";
        internal const string SharedWith = "sharedWith";
        internal const string StartDateTime = "startDateTime";
        internal const string StartDateTimeCriteria = "startDateTimeCriteria";
        internal const string Status = "status";
        internal const string Task = "task";              // Task type for Resource Hyperlink JSON
        /// <summary>
        /// The last key in FieldDefaultNames, mapping to the link label.
        /// </summary>
        internal const string TaskWebUrl = "taskWebUrl";
        internal const string Title = "title";
        internal const string TitleContains = "titleContains";
        internal const string Type = "type";
        /// <summary>
        /// CategoryDefaultColorNames lists Category1 through Category25, each with one color label.
        /// Any other category value has no entry there.
        /// </summary>
        internal const string Url = "url";

        // Field Name Text for Map Item Label WebDataType=URL (Resource Hyperlinks)
        internal static IReadOnlyDictionary<string, string> FieldDefaultNames { get; } =
            new Dictionary<string, string>
            {
                { PlanId, Resources.PlannerPlanLabel },
                { BucketId, Resources.BucketLabel },
                { Assignments, Resources.AssignmentsLabel },
                { CheckListItems, Resources.PlannerCheckListItemsLabel },
                { PlanTitle, Resources.PlannerPlanLabel },
                { TaskWebUrl, Resources.PlannerLinkLabel }
            };

        // Priority Text Instance for Map Item Label WebDataType=Text
        internal static IReadOnlyDictionary<EmjPlannerPriority, string> PriorityDefaultNames { get; } =
            new Dictionary<EmjPlannerPriority, string>
            {
                { EmjPlannerPriority.Urgent, Resources.PriorityUrgentLabel },
                { EmjPlannerPriority.Important, Resources.PriorityImportantLabel },
                { EmjPlannerPriority.Medium, Resources.PriorityMediumLabel },
                { EmjPlannerPriority.Low, Resources.PriorityLowLabel }
            };

        // Category Text Instance for Map Item Label WebDataType=Text
        internal static IReadOnlyDictionary<EmjPlannerCategory, string> CategoryDefaultColorNames { get; } =
            new Dictionary<EmjPlannerCategory, string>
            {
                { EmjPlannerCategory.Category1, Resources.ColorPink },
                { EmjPlannerCategory.Category2, Resources.ColorRed },
                { EmjPlannerCategory.Category3, Resources.ColorYellow },
                { EmjPlannerCategory.Category4, Resources.ColorGreen },
                { EmjPlannerCategory.Category5, Resources.ColorBlue },
                { EmjPlannerCategory.Category6, Resources.ColorPurple },
                { EmjPlannerCategory.Category7, Resources.ColorBronze },
                { EmjPlannerCategory.Category8, Resources.ColorLime },
                { EmjPlannerCategory.Category9, Resources.ColorAqua },
                { EmjPlannerCategory.Category10, Resources.ColorGray },
                { EmjPlannerCategory.Category11, Resources.ColorSilver },
                { EmjPlannerCategory.Category12, Resources.ColorBrown },
                { EmjPlannerCategory.Category13, Resources.ColorCranberry },
                { EmjPlannerCategory.Category14, Resources.ColorOrange },
                { EmjPlannerCategory.Category15, Resources.ColorPeach },
                { EmjPlannerCategory.Category16, Resources.ColorMarigold },
                { EmjPlannerCategory.Category17, Resources.ColorLightGreen },
                { EmjPlannerCategory.Category18, Resources.ColorDarkGreen },
                { EmjPlannerCategory.Category19, Resources.ColorTeal },
                { EmjPlannerCategory.Category20, Resources.ColorLightBlue },
                { EmjPlannerCategory.Category21, Resources.ColorDarkBlue },
                { EmjPlannerCategory.Category22, Resources.ColorLavender },
                { EmjPlannerCategory.Category23, Resources.ColorPlum },
                { EmjPlannerCategory.Category24, Resources.ColorLightGray },
                { EmjPlannerCategory.Category25, Resources.ColorDarkGray }
            };
    }
}
