namespace Elnerex.RemoteData
{
    /// <summary>
    /// The topic fields a remote item's field can map to. The code names them in three generations
    /// (current names, TopicField* and tf*); each name is its own value.
    /// </summary>
    public enum TopicField
    {
        None, Unknown, Text, Notes, Hyperlink, PrimaryLink,
        Tags, Tag, Icon, Priority, Progress, Resource,
        StartDate, DueDate, Comments, Checkbox, Contact, Currency,
        CustomField, DateTask, DateTaskFloating, Description, ElnerexGuid, ExclusiveOwner,
        Identifier, ListItemTitle, MetadataIdentifier, Number, NumberNotes, Operator,
        Owner, OwnerNotes, PercentNumber, PortablePropertyCurrency, PortablePropertyDate, PortablePropertyDateTime,
        PortablePropertyInteger, PortablePropertyList, PortablePropertyMultiLine, PortablePropertyNumber, PortablePropertyPercentage, PortablePropertyText,
        PortablePropertyYesNo, Responsible, StartInFuture, TaskComplete, TaskCompletion, TaskDueDate,
        TaskEnd, TaskEndTime, TaskInfo, TaskInfoResources, TaskInfoXhtmlMM, TaskPriority,
        TaskResources, TaskStart, TaskStartDate, TaskStartTime, TaskSymbol1, TaskSymbol2,
        TaskSymbol3, TaskSymbol4, TextProperty2, TimeframeBeginning, TimeframeEnd, ToDo,
        ToDoXhtml, UUID, UniqueID,
        TopicFieldNone, TopicFieldText1, TopicFieldText2, TopicFieldText3, TopicFieldText4, TopicFieldText5,
        TopicFieldText6, TopicFieldText7, TopicFieldText8, TopicFieldNotes, TopicFieldDescription, TopicFieldCustomerInfo,
        TopicFieldDueDate, TopicFieldActionExpirationDate, TopicFieldCost, TopicFieldDuration, TopicFieldPercentageComplete, TopicFieldPriority,
        TopicFieldResources, TopicFieldStatus, TopicFieldUrl,
        tfUndefined, tfCustom1, tfCustom2, tfCustom3, tfCustom4, tfCustom5,
        tfCustom6, tfCustom7, tfCustom8, tfDate, tfNumber, tfNotes,
        tfPriority, tfTag, tfTaskDueDate, tfTaskProgress, tfTaskRecurrence, tfTaskResources,
        tfTaskStartDate,
    }

    /// <summary>One field mapping of a remote data source: the remote field and the topic field it maps to.</summary>
    public interface IRemoteDataMapping
    {
        bool IsValid { get; }
        string FieldId { get; }
        TopicField TopicField { get; }
    }
}
