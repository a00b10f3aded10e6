using System;
using System.Collections.Generic;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.AddInLibrary.Data {
    // Keep in sync with Elnerex.MindManager.Interop._Topic.Type.
    // Do not use Interop types to avoid strict Elnerex.MindManager.Interop dependency (and thus version number in assembly).
    public enum TopicType {
        /// <summary>
        /// Explicit values from 1 mirror the interop Type numbering; Unknown is 0 and has no
        /// interop counterpart.
        /// </summary>
        Unknown,
        Central = 1,
        Floating = 2,
        Main = 3,
        Subtopic = 4,
        Callout = 5,
        // Names the export views use.
        Other = Unknown,
        MainTopic = Main
    }

    // Keep in sync with Elnerex.MindManager.Interop._Font.Priority.
    // Do not use Interop types to avoid strict Elnerex.MindManager.Interop dependency (and thus version number in assembly).
    public enum Priority {
        /// <summary>
        /// None is 0, so Priority1 to Priority9 map to 1 to 9.
        /// </summary>
        None,
        Priority1,
        Priority2,
        Priority3,
        Priority4,
        Priority5,
        Priority6,
        Priority7,
        Priority8,
        Priority9,
        // Names the export views and the remote-data mappings use.
        NONE = None,
        NO_PRIORITY = None,
        PRIORITY_1 = Priority1,
        PRIORITY_2 = Priority2,
        PRIORITY_3 = Priority3,
        PRIORITY_4 = Priority4,
        PRIORITY_5 = Priority5,
        PRIORITY_6 = Priority6,
        PRIORITY_7 = Priority7,
        PRIORITY_8 = Priority8,
        PRIORITY_9 = Priority9
    }

    // Resemble Elnerex.MindManager.Interop._TaskInfo types.
    public enum TaskDependency {
        /// <summary>
        /// Order mirrors the interop constants named beside each member; reordering breaks the
        /// mapping.
        /// </summary>
        None, // mmTaskInfoDependencyNone
        FinishToStart, // mmTaskInfoDependencyFinishToStart
        StartToFinish, // mmTaskInfoDependencyStartToFinish
        StartToStart, // mmTaskInfoDependencyStartToStart
        FinishToFinish, // mmTaskInfoDependencyFinishToFinish
    }

    public enum TaskDurationUnit {
        /// <summary>
        /// Auto is 0 and the default unit.
        /// </summary>
        Auto, // mmTaskInfoDurationUnitAuto
        Minute, // mmTaskInfoDurationUnitMinute
        Hour, // mmTaskInfoDurationUnitHour
        Day, // mmTaskInfoDurationUnitDay
        Week, // mmTaskInfoDurationUnitWeek
        Month, // mmTaskInfoDurationUnitMonth
        // Names the export views use.
        Default = Auto,
        Minutes = Minute,
        Hours = Hour,
        Workdays = Day
    }
}

namespace Elnerex.AddInLibrary {

    public interface ITopicReader : IDisposable {
        string Id { get; }
        string Text { get; }
        string NumberingPrefix { get; }
        TopicType Type { get; }
        /// <summary>
        /// Level is a plain int; its base is set by the implementation.
        /// </summary>
        int Level { get; }
        string BusinessTypeUri { get; }
        TopicData.TaskInfo Task { get; }
        TopicData.NoteInfo Note { get; }
        ColorWithDefault FillColor { get; }
        ColorWithDefault LineColor { get; }
        ColorWithDefault TextColor { get; }
        FontWithDefault Font { get; }
        bool NoBorderShape { get; }
        ITopicReader ParentTopic { get; }
        /// <summary>
        /// The object the topic hangs from (its parent topic, or for a callout its topic); null for
        /// central and floating topics.
        /// </summary>
        IMapObject Parent { get; }
        /// <summary>
        /// The All* lists sit beside the direct ones, so pick the right one to avoid visiting a
        /// topic twice.
        /// </summary>
        IEnumerable<ITopicReader> AllSubTopics { get; }
        IEnumerable<ITopicReader> SubTopics { get; }
        IEnumerable<ITopicReader> AllCalloutTopics { get; }
        IEnumerable<ITopicReader> CalloutTopics { get; }
        IEnumerable<TopicData.Tag> Tags { get; }
        IEnumerable<TopicData.Icon> Icons { get; }
        IEnumerable<TopicData.Property> Properties { get; }
        IEnumerable<TopicData.Hyperlink> Hyperlinks { get; }
        IEnumerable<TopicData.Comment> Comments { get; }
        IEnumerable<Relationship> Relationships { get; }
        IEnumerable<TopicData.FormulaInfo> Formulas { get; }

        /// <summary>
        /// Looks up a property by name; how a missing property is reported is up to the
        /// implementation.
        /// </summary>
        TopicData.Property FindProperty(string propertyName);
        TopicData.FormulaInfo FindFormula(string formulaText);
    }
}
