/*
 * Turns one exported map column into grid cells. BuildTitle names the column by its depth. Render
 * walks the column's rows and writes each row's first node as text built by FormatTopicText, then
 * applies its colors and fonts, then its comments. FormatTopicText reports through a ref parameter
 * how many characters it put before the topic text, and Render shifts font range positions by that
 * count so the ranges still fall on the topic text. Render stops at the first write the writer
 * reports as failed and returns that result.
 */
using System.Linq;

using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;
using Elnerex.AddInLibrary.Extensions;
using Elnerex.IO.Grid;

using Elnerex.MmExcel.Properties;

namespace Elnerex.MmExcel.Core.ExportViews
{
  internal class TopicColumnView
    : DataColumnView
  {
    internal TopicColumnView(ExportDataColumn column, IMapReader reader, IGridWriter writer,
      ExportSettings settings)
      : base(column, reader, writer, settings)
    {
    }

    #region IColumnView -- a view of text output for the specified column.

    internal override string BuildTitle()
    {
      string title = string.Empty;
      // Position of this column within its parent collection; for example, the first column gives
      // 0, which becomes level 1 below when the parent has no central or floating topics.
      int level = m_column.Parent.FindIndex(c => c == m_column);
      // Levels count starts from 1 in case of no Central or Floating objects.
      if (!m_column.Parent.HasCentralOrFloatingTopics)
      {
        ++level;
      }
      title = string.Format(Resources.ColumnTitle_Level_Format, level);
      return title;
    }

    internal override bool Render()
    {
      bool res = true;
      int colIndex = m_column.ColumnIndex;

      // Each entry maps a grid row index to the nodes placed in that row; only the first node is
      // rendered, and rows with no node are skipped.
      foreach (var item in m_column.NodesByRows)
      {
        int rowIndex = item.Key;
        var firstNode = item.Value.FirstOrDefault();
        if (firstNode != null)
        {
          TopicData topic = firstNode.Data;

          //Store topicText with formatting.
          int prefixOffset = 0;
          // prefixOffset receives the number of characters FormatTopicText put before the topic
          // text; the font ranges below are shifted by it.
          var text = FormatTopicText(topic, ref prefixOffset);

          #region 1. Row Styles - styles to whole row.

          //Apply styles to whole row.
          res = m_writer.SetCellTextValue(rowIndex, colIndex, text);

          #endregion.

          #region 2. Cell Styles - styles for particular cell.

          // Apply styles to cell.
          if (res && m_settings.IsFormattingRequied && topic.Format != null)
          {
            // Formatting runs only when the text was written, the settings ask for it and the
            // topic carries a format; each style is further gated on the writer reporting support
            // for colors or fonts.
            TopicData.FormatSettings fmt = topic.Format;

            //Colors - background, text and border.
            bool isColorsSupported = m_writer.SupportsColors;
            bool isFontsSupported = m_writer.SupportsFonts;

            if (isColorsSupported == true)
            {
              if (fmt.FillColor != null)
              {
                // A color is applied only when it is set and not transparent; the same rule holds
                // for the text and line colors below.
                if (!fmt.FillColor.Value.IsTransparent())
                {
                  //Fill
                  m_writer.SetCellBackgroundColor(rowIndex, colIndex, fmt.FillColor.Value);
                }
              }
              if (fmt.TextColor != null)
              {
                if (!fmt.TextColor.Value.IsTransparent())
                {
                  //Text
                  m_writer.SetCellTextColor(rowIndex, colIndex, fmt.TextColor.Value);
                }
              }
              if (fmt.LineColor != null)
              {
                if (!fmt.LineColor.Value.IsTransparent())
                {
                  //Border
                  var canBeStyled = !(fmt.NoBorderShape ?? false);
                  // A border color is written unless the format marks the shape as borderless; a
                  // missing NoBorderShape value counts as not borderless.
                  if (canBeStyled == true)
                  {
                    m_writer.SetCellBorderColor(rowIndex, colIndex, fmt.LineColor.Value);
                  }
                }
              }
            }

            //Font (typeface).
            if (isFontsSupported == true)
            {
              if (fmt.Font != null && fmt.Font.HasSettings == true)
              {
                m_writer.SetCellFontStyle(rowIndex, colIndex,
                  fmt.Font.Name, fmt.Font.Size,
                  fmt.Font.Bold, fmt.Font.Italic, fmt.Font.Strikethrough, fmt.Font.Underline);
	            // Range positions count within the topic text alone, so each From and To is
	            // shifted by prefixOffset; for example, a range 0..3 under a 4-character numbering
	            // prefix becomes 4..7. Only ranges that carry settings are applied, on top of the
	            // whole-cell font set just above.
	            if (fmt.Font.Ranges?.Any() ?? false)
	            {
	              fmt.Font.Ranges.Where(r => r.HasSettings)
	                .ForEach(r => m_writer.SetCellRangeFontStyle(rowIndex, colIndex,
	                  r.From + prefixOffset, r.To + prefixOffset,
	                  r.Name, r.Size, r.Bold, r.Italic, r.Strikethrough, r.Underline, r.TextColor));
	            }
              }
            }
          }

          #endregion.

          #region 3. Cell Comments - comments are inscribed in the specified cell.

          // Apply comments to cell.
          if (res == true)
          {
            // Comments should be placed into cell only if no other required columns are placed.
            bool hasComments = topic.Comments?.Any() ?? false;
            if (hasComments == true)
            {
              // Visibility of the comments column also depends on whether the writer supports cell
              // comments, while the other four checks depend on the settings alone.
              bool isCommentsColumnVisible = CommentsColumnView.IsColumnVisible(m_settings, m_writer.SupportsCellComment);
	            bool isCommentAuthorColumnVisible = CommentAuthorColumnView.IsColumnVisible(m_settings);
	            bool isCommentEmailColumnVisible = CommentEmailColumnView.IsColumnVisible(m_settings);
	            bool isCommentDateTimeColumnVisible = CommentDateTimeColumnView.IsColumnVisible(m_settings);
	            bool isCommentTextColumnVisible = CommentTextColumnView.IsColumnVisible(m_settings);

              if ((isCommentsColumnVisible || isCommentAuthorColumnVisible || isCommentEmailColumnVisible
		                                            || isCommentDateTimeColumnVisible || isCommentTextColumnVisible) == false)
              {
                // All of the topic's comments are merged into one HTML text and written as a
                // single cell comment; a failed write ends the row loop below.
                var comments = CommentsColumnView.FormatHtmlComments(topic.Comments);
                res = m_writer.SetCellComments(rowIndex, colIndex, comments);
              }
            }
          }

          #endregion.

          if (res == false)
          {
            break;
          }
        }
      }

      return res;
    }

    #endregion.

    #region Implementation (Topic formatting)

    //Common topic formatter for 'TopicColumn' and 'ImportedTopicColumn'.
    internal string FormatTopicText(TopicData topic, ref int prefixOffset)
    {
      // Builds the display text as numbering prefix plus topic text, optionally wrapped in a
      // helper format chosen by topic type, and sets prefixOffset to the number of characters that
      // come before the topic text itself.
      bool hasPrefix = !string.IsNullOrEmpty(topic.NumberingPrefix);
      prefixOffset = hasPrefix ? topic.NumberingPrefix.Length : 0;

      string topicText = hasPrefix ? topic.NumberingPrefix + topic.Text : topic.Text;
      string text = topicText;
      // Special formating
      string format = string.Empty;
      // A type gets a helper format only when its matching HelperText flag is true; a missing
      // Topics or HelperText setting, or a type not listed here, leaves the text unwrapped.
      switch (topic.Type)
      {
        case TopicType.Other:
          if (m_settings.Topics?.HelperText?.UnknownPrefix == true)
          {
            format = Resources.OtherTopic_Format;
          }
          break;
        case TopicType.Central:
          if (m_settings.Topics?.HelperText?.CentralTopicPrefix == true)
          {
            format = Resources.CentralTopic_Format;
          }
          break;
        case TopicType.Floating:
          if (m_settings.Topics?.HelperText?.FloatingTopicPrefix == true)
          {
            format = Resources.FloatingTopic_Format;
          }
          break;
        case TopicType.MainTopic:
          if (m_settings.Topics?.HelperText?.MainTopicPrefix == true)
          {
            format = Resources.MainTopic_Format;
          }
          break;
        case TopicType.Subtopic:
          if (m_settings.Topics?.HelperText?.SubtopicPrefix == true)
          {
            format = Resources.Subtopic_Format;
          }
          break;
        case TopicType.Callout:
          if (m_settings.Topics?.HelperText?.CalloutPrefix == true)
          {
            format = Resources.CalloutTopic_Format;
          }
          break;
      }
      if (!string.IsNullOrEmpty(format))
      {
        text = string.Format(format, new object[] {topicText});
        // The offset grows by the number of characters the format puts before {0}; for example, a
        // 4-character numbering prefix and a format with 5 characters before {0} give prefixOffset
        // 9. If formatting did not lengthen the text, the offset stays at the prefix length.
        if (text.Length > topicText.Length)
        {
          int prefixLen = format.IndexOf("{0}");
          prefixOffset += prefixLen;
        }
      }
      return text;
    }

    #endregion
  }
}
