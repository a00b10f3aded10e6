using System;
using System.Collections.Generic;
using System.IO;

using Elnerex.AddInLibrary.Data;

namespace Elnerex.AddInLibrary {
    /// <summary>
    /// Disposable because it holds a map; readers for topics and groups it returns are separate
    /// disposables.
    /// </summary>
    public interface IMapReader : IDisposable {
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

        /// <summary>
        /// The icon and tag groups of the map by id and name; the map's default group of each kind
        /// has an empty id.
        /// </summary>
        IEnumerable<MarkersGroup> IconsGroups { get; }
        IEnumerable<MarkersGroup> TagsGroups { get; }

        /// <summary>
        /// The object (topic, relationship, boundary, background) of that id, or null; the caller
        /// disposes it.
        /// </summary>
        IMapObject FindMapObject(string id);
        ITopicReader FindTopic(string id);

        /// <summary>
        /// The map's attributes of a namespace, or null when it has none there.
        /// </summary>
        IAttributes FindAttributes(string attributesNamespace);
    }
}
