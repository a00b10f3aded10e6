using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Elnerex;
using Elnerex.MindManager.Interop;
using MMSharePointConnector.Data;
using MMSharePointConnector.MMHelpers;
using O365Comm.Connectors;

namespace MMSharePointConnector
{
    /// <summary>What a grouping topic stands for (kept in its GroupingType attribute).</summary>
    public enum GroupingType
    {
        None,
        Server,
        Site,
        SiteTree,
        List,
        Folder,
        Column
    }

    /// <summary>One level of grouping; Criteria names the column of an item-based grouping, else null.</summary>
    public class Grouping
    {
        public Grouping(GroupingType type, string criteria = null)
        {
            Type = type;
            Criteria = criteria;
        }

        public GroupingType Type { get; }
        public string Criteria { get; }
    }

    /// <summary>The grouping levels under a map part, outermost first.</summary>
    [Serializable]
    public class GroupingSet
    {
        public List<Grouping> Groupings { get; } = new List<Grouping>();

        public int Count
        {
            get { return Groupings.Count; }
        }
    }

    /// <summary>
    /// Builds the grouping topics between a map part and its item topics: one topic per server, site, list,
    /// folder or column value, as the map part's grouping set says, found again by their GroupingType
    /// attribute and text on the next refresh.
    /// </summary>
    public static class GroupingManager
    {
        public enum PreDefinedGroupingSet
        {
            None,
            ServerSiteTypeList,
            SiteList,
            List
        }

        /// <summary>Separates the site ids of a site tree path.</summary>
        public static readonly char[] TreeDelim = { '|' };

        /// <summary>The site explorer groups by server, site tree and list; the other map parts put items directly below.</summary>
        public static GroupingSet GetPreDefinedGroupingSet(SyncDefinitionType syncDefinitionType)
        {
            return GetGroupingSet(syncDefinitionType == SyncDefinitionType.SiteExplorer
                ? PreDefinedGroupingSet.ServerSiteTypeList : PreDefinedGroupingSet.None);
        }

        public static GroupingSet GetGroupingSet(PreDefinedGroupingSet preDefinedGroupingSet)
        {
            var set = new GroupingSet();
            switch (preDefinedGroupingSet)
            {
                case PreDefinedGroupingSet.ServerSiteTypeList:
                    set.Groupings.Add(new Grouping(GroupingType.Server));
                    set.Groupings.Add(new Grouping(GroupingType.SiteTree));
                    set.Groupings.Add(new Grouping(GroupingType.List));
                    break;
                case PreDefinedGroupingSet.SiteList:
                    set.Groupings.Add(new Grouping(GroupingType.Site));
                    set.Groupings.Add(new Grouping(GroupingType.List));
                    break;
                case PreDefinedGroupingSet.List:
                    set.Groupings.Add(new Grouping(GroupingType.List));
                    break;
            }
            return set;
        }

        public static GroupingType GetGroupingType(Topic aTopic)
        {
            GroupingType type;
            string value = aTopic == null ? null : MMTopic.GetTopicAttrVal(aTopic, MMTopic.TopicAttrs.GroupingType);
            return Enum.TryParse(value, out type) ? type : GroupingType.None;
        }

        public static bool HasItemBasedGrouping(GroupingSet groupings)
        {
            return groupings != null && groupings.Groupings.Any(g => g.Criteria != null);
        }

        /// <summary>Makes sure the grouping topics of the context (server, site, list) are there before items go in.</summary>
        public static void CreateFilterTargetTopics(Topic mapPart, GroupingSet groupings, SharePointContext spContext, Hashtable originalTopicSet)
        {
            if (groupings == null || groupings.Count == 0 || HasItemBasedGrouping(groupings))
                return;
            Topic target = GetTargetTopic(mapPart, groupings, null, spContext, originalTopicSet);
            if (target != mapPart)
                ComUtilities.Release(target);
        }

        /// <summary>
        /// The topic an item goes under: the parent when there is no grouping, else the innermost grouping
        /// topic, created when missing. Grouping topics in use are taken out of originalTopicSet so that the
        /// refresh does not delete them.
        /// </summary>
        public static Topic GetTargetTopic(Topic parentTopic, GroupingSet groupings, Item groupableItem, SharePointContext spContext, Hashtable originalTopicSet)
        {
            Topic target = parentTopic;
            foreach (Grouping grouping in groupings?.Groupings ?? Enumerable.Empty<Grouping>())
            {
                string label = getLabel(grouping, groupableItem, spContext);
                if (string.IsNullOrEmpty(label))
                    continue;
                Topic groupTopic = target.AllSubTopics.Cast<Topic>().FirstOrDefault(t =>
                    GetGroupingType(t) == grouping.Type && MMTopic.GetTopicTitle(t) == label);
                if (groupTopic == null)
                {
                    groupTopic = target.AddSubTopic(label);
                    MMTopic.SetTopicAttrVal(groupTopic, MMTopic.TopicAttrs.GroupingType, grouping.Type.ToString());
                }
                Utils.RemoveTableItem(originalTopicSet, groupTopic.Guid);
                target = groupTopic;
            }
            return target;
        }

        private static string getLabel(Grouping grouping, Item groupableItem, SharePointContext spContext)
        {
            switch (grouping.Type)
            {
                case GroupingType.Server: return spContext?.Server;
                case GroupingType.Site:
                case GroupingType.SiteTree: return spContext?.SiteName;
                case GroupingType.List: return spContext?.ListName;
                case GroupingType.Folder: return spContext?.FolderPath;
                case GroupingType.Column: return groupableItem?.GetAttributeValue(grouping.Criteria, true);
            }
            return null;
        }
    }
}
