/*
 * Passes a topic's notes to the topic writer during import when the topic has any notes and the
 * writer supports notes.
 */
using System.Collections.Generic;
using System.Linq;
using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.MmExcel.Core.ImportViews
{
  internal class NotesView
    : TopicView
  {
    internal NotesView(TopicData topicData, ITopicWriter writer, IEnumerable<ImportLayout.NoteColumn> settings)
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
        //Adding Notes.
        //  Only ITopic object supports Notes (ITopic : ITopicEx: ITopicReader, INotes, etc).
        Elnerex.AddInLibrary.INotes notes = m_writer as INotes;
        // A writer that does not support notes is not an error: rendering returns true without
        // writing.
        if (notes == null)
        {
          return res;
        }
        notes.SetNotes(m_topicData.Notes);
      }
      return res;
    }

    #endregion

    #region Impllemenattion

    internal static bool HasData(TopicData topicData)
    {
      // True only when the notes are present and non-empty; a null topic or null notes gives
      // false.
      return (topicData?.Notes?.Any()) ?? false;
    }
    
    private IEnumerable<ImportLayout.NoteColumn> m_settings = null;

    #endregion Implementation
  }
}
