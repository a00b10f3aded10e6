/*
 * Gives extension-method forms of static helpers on topics, maps and strings. Each member is a
 * one-line pass-through to the static method of the same name, so its behaviour, including on
 * null, is that of the static method.
 */
using Elnerex.MindManager.Interop;
using MMSharePointConnector.MMHelpers;

namespace MMSharePointConnector
{
    /// <summary>
    /// The extension forms the code calls (topic.IsSPAIMapPart(), doc.HasSPTopics(), ...) over their static
    /// twins in MMTopic, MMUtils, SPUtils and Utils.
    /// </summary>
    internal static class MMExtensions
    {
        internal static bool IsSPAIMapPart(this Topic topic) => MMTopic.IsSPAIMapPart(topic);
        internal static bool IsSynchronizedTopic(this Topic topic) => MMTopic.IsSynchronizedTopic(topic);
        internal static bool IsSiteTopic(this Topic topic) => MMTopic.IsSiteTopic(topic);
        internal static bool IsListTopic(this Topic topic) => MMTopic.IsListTopic(topic);
        internal static bool IsSPContainerTopic(this Topic topic) => MMTopic.IsSPContainerTopic(topic);
        internal static bool IsBusinessTopic(this Topic topic) => MMTopic.IsBusinessTopic(topic);
        internal static string GetTopicAttrVal(this Topic topic, MMTopic.TopicAttrs attr) => MMTopic.GetTopicAttrVal(topic, attr);
        internal static bool HasSPTopics(this Document map) => MMUtils.HasSPTopics(map);
        /// <summary>
        /// Extends the map identifier string, not a topic: calling it on an identifier looks the
        /// topic up in the map that identifier names.
        /// </summary>
        internal static Topic FindTopicByGuid(this string mapIdentifier, string topicGuid) => MMUtils.FindTopicByGuid(mapIdentifier, topicGuid);
        internal static bool AreIdsEqual(this string id1, string id2) => SPUtils.AreIdsEqual(id1, id2);
        internal static bool IsBlank(this string s) => Utils.IsBlank(s);
    }
}
