using System;
using System.Collections.Generic;
using System.IO;

namespace Elnerex.MmExcel.Core {
    /// <summary>
    /// Disposable because it holds a map; readers for topics and groups it returns are separate
    /// disposables.
    /// </summary>
    interface IMapReader : IDisposable {
        string Id { get; }
        string Name { get; }
        string FullName { get; }
        string HyperlinkBase { get; }
        /// <summary>
        /// CurrentHyperlinkBase sits beside HyperlinkBase as a separate value, so the two are not
        /// interchangeable.
        /// </summary>
        string CurrentHyperlinkBase { get; }
        bool Editable { get; }
        bool Flowchart { get; }
        bool TasksCostsVisible { get; }
        IEnumerable<string> IconsGroupsIds { get; }
        IEnumerable<string> TagsGroupsIds { get; }
        ITopicReader VisibleCentralTopic { get; }
        IEnumerable<ITopicReader> FloatingTopics { get; }
        IEnumerable<ITopicReader> SelectedTopics { get; }

        IGroupReader GetTagsGroup(string groupId);
        IGroupReader GetIconsGroup(string groupId);
        IGroupReader GetPrioritiesGroup();
        IGroupReader GetProgressGroup();
        /// <summary>
        /// Returns a stream the caller must dispose; the icon is looked up by group id plus icon
        /// signature.
        /// </summary>
        Stream GetGroupIconImage(string groupId, string iconSignature);
        Stream GetTopicIconImage(string topicId, string iconSignature);
        /// <summary>
        /// Progress is passed as a raw int, not an enum, so its range is up to the implementation.
        /// </summary>
        Stream GetProgressIconImage(int progress);
        Stream GetPriorityIconImage(Priority priority);
    }
}
