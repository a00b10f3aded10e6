using System;
using System.Collections.Generic;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.AddInLibrary.Data {
#if LEGACY_CORE_ENUMS
    // Left out of the build: Data/AlignTextOptions.cs and Data/*CurrencyRepresentation.cs hold
    // these three enums with the same members.
    // Keep in sync with Interop._Font.VerticalAlignmentLineSpacing.
    // Do not use Interop types to avoid strict Elnerex.MindManager.Interop dependency (and thus version number in assembly).
    public enum VerticalTextAlignment {
        Top,
        Center,
        Bottom,
        Justify
    }

    /// <summary>
    /// Members name where the symbol sits relative to the number and whether a space separates
    /// them.
    /// </summary>
    public enum PositiveCurrencyRepresentation {
        SymbolNumber,
        NumberSymbol,
        SymbolSpaceNumber,
        NumberSpaceSymbol
    }

    public enum NegativeCurrencyRepresentation {
        /// <summary>
        /// Sixteen layouts combining parentheses or a sign with symbol position and spacing; keep
        /// the order stable if values are stored.
        /// </summary>
        ParenthesisSymbolNumber,
        SignSymbolNumber,
        SymbolSignNumber,
        SymbolNumberSign,
        ParenthesisNumberSymbol,
        SignNumberSymbol,
        NumberSignSymbol,
        NumberSymbolSign,
        SignNumberSpaceSymbol,
        SignSymbolSpaceNumber,
        NumberSpaceSymbolSign,
        SymbolSpaceNumberSign,
        SymbolSpaceSignNumber,
        NumberSignSpaceSymbol,
        ParenthesisSymbolSpaceNumber,
        ParenthesisNumberSpaceSymbol
    }
#endif

    public enum PropertyFormat {
        Text,
        Color,
        Date,
        Time,
        DateAndTime,
        MaskedField,
        MultiLineText,
        Boolean,
        Integer,
        Currency,
        Percentage,
        FileOrFolderLink,
        PickList,
        Real,
        Custom,
        List,
        ExcelFormula,
        Number,
        UrlList,
        // Names the views, the Word import and the remote-data mappings use.
        Masked = MaskedField,
        Path = FileOrFolderLink,
        Decimal = Real,
        Datetime = DateAndTime,
        Plain = Text
    }

    // Keep in sync with Elnerex.MindManager.Interop.MmRelationshipShape, but different order to get it right.
    // Do not use Interop types to avoid strict Elnerex.MindManager.Interop dependency (and thus version number in assembly).
    public enum RelationshipConnectionType {
        /// <summary>
        /// Order differs from MmRelationshipShape, so convert by name, not by casting the numeric
        /// value.
        /// </summary>
        NoArrow,
        Arrow,
        OpenArrow,
        StealthArrow,
        DiamondArrow,
        OvalArrow
    }
}

namespace Elnerex.AddInLibrary {

    public interface ITopicWriter : IDisposable {
        // Set topic name.
        string Text { set; }

        // Set business type specifying shape and role.
        // Empty to reset to standard topic, null to leave as is.
        string BusinessTypeUri { set; }

        // Set the note of the topic.
        // Setup null to clear note, "" to preserve an empty note.
        // It is either Plain Text or HTML
        TopicData.NoteInfo Note { set; }

        // Set a list of notes. If any, only first is added to the note of the topic
        IEnumerable<TopicData.NoteInfo> Notes { set; }

        // Create sub-topic.
        ITopicWriter CreateSubTopic(string text);

        // Remove all sub-tropics.
        bool RemoveSubTopics();

        // Properties.

        // Add property.
        bool AddProperty(TopicData.Property property);

        // Update property format.
        bool UpdatePropertyFormat(string propertName, PropertyFormat format, object formattingOptions = null);

        // Remove all properties.
        bool RemoveProperties();

        // Formulas.

        // Add formula.
        TopicData.FormulaInfo AddFormula(string formula);

        // Remove all formulas.
        bool RemoveFormulas();

        // Set the business type variation (of a business topic).
        string BusinessTypeVariationUri { set; }

        // Set the task data: each value it holds; dependencies become dependency relationships.
        TopicData.TaskInfo Task { set; }

        // The map of the topic.
        IMapReader Map { get; }

        // Create a callout topic.
        ITopicWriter CreateCallout(string text);

        // Add a link: to a file or web page (Url or Address), or to a topic (TargetTopicId).
        bool AddHyperlink(TopicData.Hyperlink hyperlink);

        // Add a tag of a tag group (GroupId empty: the map's default tags).
        bool AddTag(TopicData.Tag tag);

        bool AddComment(TopicData.Comment comment);

        // Add an icon: of a map marker by its signature, or a custom icon from an image.
        // Null when it can't be added.
        TopicData.Icon AddIcon(string signature);
        TopicData.Icon AddIcon(System.IO.Stream image);
    }
}
