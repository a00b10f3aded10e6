/*
 * Holds imported topics as a tree under a parent-less Root, where each Node carries its TopicData,
 * a list of grid cell indexes and its child nodes. EqualsData matches a node to other topic data
 * by content, and TagWithGroupName adds a group name to tag equality.
 */
using Elnerex.AddInLibrary.Data;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.MmExcel.Core
{
  internal class ImportTopicsTree
  {
    internal Node Root { get; } = new Node();

    internal class Node
    {
      internal Node Parent { get; set; }

      internal bool IsRoot => Parent == null;

      /// <summary>
      /// True only when both sides are non-null and Level, Text, and the Properties, Notes,
      /// Hyperlinks and Tags collections match regardless of order; a null on either side, even
      /// both, gives false.
      /// </summary>
      internal bool EqualsData(TopicData data)
      {
        var aData = Data;
        var bData = data;

        if (aData != null && bData != null)
        {
          if (aData.Level == bData.Level && aData.Text == bData.Text)
            if (EnumerableEqualityUtilities.UnorderedEquals(aData.Properties, bData.Properties, null, false))
              if (EnumerableEqualityUtilities.UnorderedEquals(aData.Notes, bData.Notes, null, false))
              {
                var aDataTask = aData.Task;
                bool HaveTask = aDataTask != null;
                var bDataTask = bData.Task;
                var bHaveTask = bDataTask != null;
                // Tasks pass when both are missing, or when both are present and UnorderedEquals;
                // one missing fails.
                if (HaveTask == bHaveTask && (!HaveTask || aDataTask.UnorderedEquals(bDataTask)))
                  return EnumerableEqualityUtilities.UnorderedEquals(aData.Hyperlinks, bData.Hyperlinks, null, false)
                    && EnumerableEqualityUtilities.UnorderedEquals(aData.Tags, bData.Tags, null, false);
              }
        }
        return false;
      }

      internal bool HasCell(GridCellIndex cell)
      {
        var cellList = this.Cells;
        // Cells may be set to null, which counts as holding no cell.
        return cellList != null && cellList.Any(c =>
          c == cell);
      }

      internal TopicData Data { get; set; } = new TopicData(string.Empty);

      internal List<GridCellIndex> Cells { get; set; } = new List<GridCellIndex>();

      internal List<Node> SubNodes { get; set; } = new List<Node>();
    }

    internal class TagWithGroupName : TopicData.Tag, IEquatable<TagWithGroupName>, IEquatable<TopicData.Tag>
    {
      internal String GroupName { get; set; } = String.Empty;

      public override Boolean Equals(Object obj) => Equals(obj as TopicData.Tag);
      public Boolean Equals(TagWithGroupName other) => other != null && base.Equals(other) && GroupName == other.GroupName;
      /// <summary>
      /// A null or plain Tag falls back to base equality and ignores GroupName; only two
      /// TagWithGroupName instances also compare GroupName.
      /// </summary>
      public new Boolean Equals(TopicData.Tag other)
            => other == null || !(other is TagWithGroupName)
                ? base.Equals(other)
                : Equals(other as TagWithGroupName);
      public override Int32 GetHashCode() => HashUtilities.CombineOrderedHashes(base.GetHashCode(), HashCode.Combine(GroupName));
    }
  }
}
