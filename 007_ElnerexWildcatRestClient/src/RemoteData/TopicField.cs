/*
 * Lists every topic part that a remote field can be mapped to. The members fall into groups: topic
 * text and notes, markers and links, task info, properties, attributes and structure, followed by
 * a long block of connector names. No member sets a value, so each takes the next number in
 * declaration order. Several members look alike, such as Default, None, TopicFieldNone and
 * tfUndefined, but each is a separate member with its own value.
 */
using System.Runtime.Serialization;

namespace Elnerex.RemoteData
{
    /// <summary>
    /// The part of a topic that a remote field is mapped to (a remote data query's "topicField").
    /// Queries store the member name, so members must not be renamed.
    /// </summary>
    public enum TopicField
    {
        /// <summary>
        /// Default is declared first, so its value is 0. It is what an unset TopicField field or
        /// default(TopicField) holds.
        /// </summary>
        Default,
        // Topic text and notes
        Text,
        /// <summary>
        /// TopicText and Text are separate members with different values, so a check for one does
        /// not match the other. The same holds for each singular and plural pair, such as Tag and
        /// Tags.
        /// </summary>
        TopicText,
        Notes,
        Comment,
        Comments,
        // Markers and links
        Tag,
        Tags,
        Icon,
        Icons,
        Hyperlink,
        Hyperlinks,
        // Task info
        Priority,
        Progress,
        StartDate,
        DueDate,
        Duration,
        Resource,
        Resources,
        // Properties
        Property,
        Property01,
        Property02,
        Property03,
        Property04,
        Property05,
        Property06,
        Property07,
        Property09,
        PropertyText,
        PropertyMultilineText,
        PropertyDate,
        PropertyDateTime,
        PropertyNumber,
        PropertyInteger,
        PropertyPercentage,
        PropertyCurrency,
        PropertyList,
        PropertyBoolean,
        ComboProperty,
        Step,
        CalendarDate,
        DeadlineDate,
        Reminder,
        Email,
        PhoneNumber,
        ICSFilePath,
        // Attributes
        AttributeText1,
        AttributeText2,
        AttributeTextList,
        AttributeDate,
        AttributeDateTime,
        AttributeInt1,
        AttributeInt2,
        AttributeFloat1,
        AttributeFloat2,
        AttributeBoolean1,
        // Structure
        Subtopic,
        Subtopics,
        ChildTopic,
        // Names of the SharePoint connector (001)
        None, Unknown, PrimaryLink, Checkbox, Contact, Currency,
        CustomField, DateTask, DateTaskFloating, Description, ElnerexGuid, ExclusiveOwner,
        Identifier, ListItemTitle, MetadataIdentifier, Number, NumberNotes, Operator,
        Owner, OwnerNotes, PercentNumber, PortablePropertyCurrency, PortablePropertyDate, PortablePropertyDateTime,
        PortablePropertyInteger, PortablePropertyList, PortablePropertyMultiLine, PortablePropertyNumber, PortablePropertyPercentage, PortablePropertyText,
        PortablePropertyYesNo, Responsible, StartInFuture, TaskComplete, TaskCompletion, TaskDueDate,
        TaskEnd, TaskEndTime, TaskInfo, TaskInfoResources, TaskInfoXhtmlMM, TaskPriority,
        TaskResources, TaskStart, TaskStartDate, TaskStartTime, TaskSymbol1, TaskSymbol2,
        TaskSymbol3, TaskSymbol4, TextProperty2, TimeframeBeginning, TimeframeEnd, ToDo,
        ToDoXhtml, UUID, UniqueID, TopicFieldNone, TopicFieldText1, TopicFieldText2,
        TopicFieldText3, TopicFieldText4, TopicFieldText5, TopicFieldText6, TopicFieldText7, TopicFieldText8,
        TopicFieldNotes, TopicFieldDescription, TopicFieldCustomerInfo, TopicFieldDueDate, TopicFieldActionExpirationDate, TopicFieldCost,
        TopicFieldDuration, TopicFieldPercentageComplete, TopicFieldPriority, TopicFieldResources, TopicFieldStatus, TopicFieldUrl,
        /// <summary>
        /// These lower-case tf names are matched as written. tfNotes and Notes are different
        /// members.
        /// </summary>
        tfUndefined, tfCustom1, tfCustom2, tfCustom3, tfCustom4, tfCustom5,
        tfCustom6, tfCustom7, tfCustom8, tfDate, tfNumber, tfNotes,
        tfPriority, tfTag, tfTaskDueDate, tfTaskProgress, tfTaskRecurrence, tfTaskResources,
        tfTaskStartDate,
    }
}
