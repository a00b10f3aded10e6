using System;
using System.Windows.Forms;

namespace MMSharePointConnector.UIUtils
{
	public static class ComboBoxExtensions
	{
		/// <summary>
		/// Widens the drop-down list so that its longest entry shows in full (room for the scroll
		/// bar included when the list scrolls); it is never narrower than the box itself.
		/// </summary>
		public static void AutoDropDownWidth(this ComboBox comboBox)
		{
			int width = comboBox.Width;
			int scrollBarWidth = comboBox.Items.Count > comboBox.MaxDropDownItems ? SystemInformation.VerticalScrollBarWidth : 0;

			foreach (object item in comboBox.Items)
			{
				int itemWidth = TextRenderer.MeasureText(comboBox.GetItemText(item), comboBox.Font).Width + scrollBarWidth;
				width = Math.Max(width, itemWidth);
			}
			comboBox.DropDownWidth = width;
		}
	}
}
