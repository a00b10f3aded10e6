/*
 * Collects the distinct choice strings for a list column and recognises a list's special columns.
 * GetChoices starts with the choices the column defines. It then adds the values found in the
 * items, but only when the column accepts free values: that is, when it is not a Choice column or
 * when it is a Choice with AllowFillIn. Item values are split with General.SplitChoices. An
 * optional prepareCategory function transforms each string before it goes into the set, so
 * duplicates are removed after the transform.
 */
using O365Comm;
using O365Comm.Columns;
using O365Comm.Connectors;
using O365Comm.Utilities;
using System;
using System.Collections.Generic;
using System.Windows;


namespace MMSharePointConnector
{
	internal static class DataUtils
	{
		#region // Choices
		public static HashSet<String> GetChoices(IEnumerable<Item> items, BaseColumn column, Func<string, string> prepareCategory = null)
		{
			var res = GetColumnChoices(column, prepareCategory);

			// A null column gives an empty set, because GetColumnChoices also yields nothing for
			// null.
			if (null != column
				&& (!(column is Choice) || (column as Choice).AllowFillIn))
			{
				foreach (Item item in items)
				{
					var itemChoices = GetItemChoices(item, column, prepareCategory);
					res.UnionWith(itemChoices);
				}
			}
			return res;
		}

		public static HashSet<String> GetColumnChoices(BaseColumn column, Func<string, string> prepareCategory = null)
		{
			var res = new HashSet<String>();
			// Columns that are not Choice columns contribute no defined choices.
			if (column is Choice)
			{
				(column as Choice).Choices?.ForEach(ch => res.Add(prepareCategory == null ? ch : prepareCategory(ch)));
			}
			return res;
		}

		public static HashSet<String> GetItemChoices(Item spItem, BaseColumn column, Func<string, string> prepareCategory = null)
		{
			var res = new HashSet<String>();
			// A null item, a null column or a blank value each give an empty set.
			if (null != spItem && null != column)
			{
				var value = spItem.GetAttributeValue(column, false);
				if (!string.IsNullOrWhiteSpace(value))
					foreach (var choice in General.SplitChoices(value))
					{
						res.Add(prepareCategory == null ? choice : prepareCategory(choice));
					}
			}
			return res;
		}

		#endregion Choices

		#region // Assigned To, Categories & Description 
		public static bool IsAssignedToColumn(List spList, BaseColumn column)
		{
			if (column is PersonOrGroup)
				return column.Name == spList?.AssignedToColumnName;
			return false;
		}
		/// <summary>
		/// Compares object identity with the list's CategoriesColumn, not column names.
		/// </summary>
		public static bool IsCategoriesColumn(List spList, BaseColumn column)
		{
			return object.ReferenceEquals(spList?.CategoriesColumn, column);
		}
		public static bool IsDescriptionColumn(List spList, BaseColumn column)
		{
			// Only a MultipleText column can match, and only by exact name.
			if (column is MultipleText)
				return column.Name == spList?.DescriptionColumnName;
			return false;
		}
		#endregion Assigned To, Categories & Description 
	}
}
