/*
 * Writes a topic's hyperlinks to a topic writer during import, keeping only links that have a URL
 * or an address, and passes the topic's notes to the writer when it supports notes.
 */
using System.Collections.Generic;
using System.Linq;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.MmExcel.Core.ImportViews
{
  internal class HyperlinkView
    : TopicView
  {
    internal HyperlinkView(TopicData topicData, ITopicWriter writer, IEnumerable<ImportLayout.HyperlinkColumn> settings)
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
        m_topicData.Hyperlinks.Where(h => HasData(h))
          .ForEach(h => m_writer.AddHyperlink(h));

        //Attaching the Notes information to the topic.
        //  Only ITopic object supports Notes (ITopic : ITopicEx: ITopicReader, INotes, etc).
        Elnerex.AddInLibrary.INotes notes = m_writer as INotes;
        // A writer without notes support ends rendering here and still reports success.
        if (notes == null)
        {
          return res;
        }
        notes.SetNotes(m_topicData.Notes);
      }
      return res;
    }

    #endregion

    #region Implementation

    internal static bool HasData(TopicData topicData)
    {
      return topicData?.Hyperlinks?.Any(h => HasData(h)) ?? false;
    }

    /// <summary>
    /// A link has data when its Url is not blank or, failing that, its Address is not blank; a null
    /// link has none.
    /// </summary>
    private static bool HasData(TopicData.Hyperlink hyperlink)
    {
      // Address or Url
      return string.IsNullOrWhiteSpace(hyperlink?.Url) ? !string.IsNullOrWhiteSpace(hyperlink?.Address) : true;
    }

    private IEnumerable<ImportLayout.HyperlinkColumn> m_settings = null;

    #endregion Implementation
  }
}
