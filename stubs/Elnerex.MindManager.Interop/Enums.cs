// Stand-in for the host's interop enums that 006 does not hold (006's ten enums are the host's own and are
// referenced, not declared here). Values are the stand-in's own.
namespace Elnerex.MindManager.Interop
{
    public enum MmFileDialogType { mmFileDialogOpen = 1, mmFileDialogSaveAs = 2 }

    public enum MmDirectory { mmDirectoryApplication = 1, mmDirectoryLocal = 2 }

    public enum MmDocumentType { mmDocumentTypeMap = 1, mmDocumentTypeSlideDeck = 2, mmDocumentTypeSlideDeckTemplate = 3 }

    public enum MmDocumentObjectType
    {
        mmDocumentObjectTypeTopic = 1, mmDocumentObjectTypeRelationship = 2, mmDocumentObjectTypeBoundary = 3,
        mmDocumentObjectTypeBackgroundObject = 4
    }

    public enum MmFeedbackCategories
    {
        MmFeedbackCategoryAddIns = 1, MmFeedbackCategoryMapExports, MmFeedbackCategoryDeckExports,
        MmFeedbackCategoryMapImports, MmFeedbackCategoryMapObjects
    }

    public enum MmFeedbackActions
    {
        MmFeedbackActionMapExportSelected = 1, MmFeedbackActionMapExportSucceeded, MmFeedbackActionMapExportFailed,
        MmFeedbackActionDeckExportSelected, MmFeedbackActionDeckExportSucceeded, MmFeedbackActionDeckExportFailed,
        MmFeedbackActionMapImportSelected, MmFeedbackActionMapImportSucceeded, MmFeedbackActionMapImportFailed,
        MmFeedbackActionHyperlinkOpened
    }

    public enum MmDynamicMenu { mmDynamicMenuNone = 0, mmDynamicMenuSendTo = 1, mmDynamicMenuHyperlink = 2, mmDynamicMenuAttachment = 3 }

    public enum MmIconType { mmStockIcon = 1, mmCustomIcon = 2 }

    /// <summary>Both spellings of the host's two API generations name the same values.</summary>
    public enum MmCustomPropertyFormatType
    {
        mmCustomPropertyFormatTypeText = 1, mmCustomPropertyFormatTypeDate, mmCustomPropertyFormatTypeTime,
        mmCustomPropertyFormatTypeDateAndTime, mmCustomPropertyFormatTypeMultiLineText, mmCustomPropertyFormatTypeBoolean,
        mmCustomPropertyFormatTypeInteger, mmCustomPropertyFormatTypeCurrency, mmCustomPropertyFormatTypePercentage,
        mmCustomPropertyFormatTypeList, mmCustomPropertyFormatTypeReal, mmCustomPropertyFormatTypeColor,
        mmCustomPropertyFormatTypeMaskedField, mmCustomPropertyFormatTypeFileOrFolderLink, mmCustomPropertyFormatTypeCustom,
        mmPropertyFormatText = 1, mmPropertyFormatDate, mmPropertyFormatTime, mmPropertyFormatDateAndTime,
        mmPropertyFormatMultiLineText, mmPropertyFormatBoolean, mmPropertyFormatInteger, mmPropertyFormatCurrency,
        mmPropertyFormatPercentage, mmPropertyFormatList, mmPropertyFormatReal, mmPropertyFormatColor,
        mmPropertyFormatMaskedField, mmPropertyFormatFileOrFolderLink, mmPropertyFormatCustom
    }

    public enum MmDataContainerType { mmDataContainerTypeNone = 0, mmDataContainerTypeCustomProperties = 1 }

    public enum MmDurationUnit { mmMinutes = 1, mmHours, mmDays, mmWeeks, mmMonths }

    public enum MmDependencyType { mmNone = 0, mmFinishToStart, mmStartToFinish, mmStartToStart, mmFinishToFinish }

    public enum MmConnectionShape { mmConShapeNoArrow = 0, mmConShapeArrow, mmConShapeOpenArrow, mmConShapeStealth, mmConShapeDiamond, mmConShapeOval }

    public enum MmArchitectureType { mmArchitectureTypeX86 = 0, mmArchitectureTypeAmd64 = 1 }

    public enum MmContributorPermissions { mmContributorPermissionsView = 1, mmContributorPermissionsEdit = 2 }

    public enum MmNotificationsDialogOptions { mmNotificationsDialogOptionsDefault = 0 }

    public enum MmFloatingTopicGrowthDirection { mmFloatingTopicGrowthDirectionRightMap = 0, mmFloatingTopicGrowthDirectionOther = 1 }

    /// <summary>Document events an add-in can register for (flags, combinable).</summary>
    [System.Flags]
    public enum MmDocumentEventFlags
    {
        mmEventFlagDocumentAdded = 0x1, mmEventFlagDocumentOpened = 0x2, mmEventFlagDocumentClosed = 0x4,
        mmEventFlagDocumentSaved = 0x8, mmEventFlagDocumentActivated = 0x10, mmEventFlagDocumentDeactivated = 0x20,
        mmEventFlagSelectionChanged = 0x40, mmEventFlagHyperlinkClicked = 0x80, mmEventFlagTopicChanged = 0x100
    }

    [System.Flags]
    public enum MmEventTime { mmEventTimeBefore = 1, mmEventTimeAfter = 2 }
}
