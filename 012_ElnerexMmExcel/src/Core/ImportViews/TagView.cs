/*
 * Adds a topic's tags to a topic writer during import. Each tag is first linked by name to a tag
 * group on the map, and a group is created through the map writer when none of that name exists.
 */
using System.Collections.Generic;
using System.Linq;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.MmExcel.Core.ImportViews
{
  internal class TagView
    : TopicView
  {
    internal TagView(TopicData topicData, ITopicWriter writer, IEnumerable<ImportLayout.TagColumn> settings)
      : base(topicData, writer)
    {
      m_settings = settings;
    }

    #region ITopicView

    internal override bool Render()
    {
      bool res = true;
      if (HasData(m_topicData) == true)
      {
        //Adding Tags.
        var tags = m_topicData.Tags;
        // Resolve the group name of each tag into its GroupId
        tags.Cast<ImportTopicsTree.TagWithGroupName>().ForEach(tag =>
          {
            // Every tag must be a TagWithGroupName, since Cast throws on any other type. A tag
            // with no group name, or whose group could not be found or created, gets an empty
            // GroupId.
            string tagGroupName = tag.GroupName ?? string.Empty;
            MarkersGroup group = EnsureTagGroup(tagGroupName);
            tag.GroupId = group?.Id ?? string.Empty;
          });
        //Adding tags
        var uniqueTags = tags.Distinct().ToList();
        // Duplicates, as judged by the tag type's equality, are dropped before adding.
        uniqueTags.ForEach(t => m_writer.AddTag(t));
      }
      return res;
    }

    #endregion

    #region Implementation

    internal static bool HasData(TopicData topicData)
    {
      return (topicData?.Tags?.Any()) ?? false;
    }

    private MarkersGroup EnsureTagGroup(string tagGroupName)
    {
      if (string.IsNullOrEmpty(tagGroupName) == true)
      {
        return null;
      }

      var map = m_writer.Map;
      // Group names match case-insensitively, so an existing group is reused even when its casing
      // differs. A map that is not a map writer gets no new group, and null is returned.
      MarkersGroup group = map.TagsGroups.FirstOrDefault(g => g.Name.Equals(tagGroupName, System.StringComparison.OrdinalIgnoreCase));
      if (group == null)
      {
        var writer = map as IMapWriter;
        if (writer != null)
        {
          group = writer.AddTagGroup(tagGroupName);
        }
      }
      return group;
    }

    private IEnumerable<ImportLayout.TagColumn> m_settings = null;

    #endregion
  }
}
