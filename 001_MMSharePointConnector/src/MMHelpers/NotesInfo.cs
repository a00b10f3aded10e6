/*
 * Snapshot of a topic's notes as plain text and XHTML, compared by value so that two snapshots
 * taken at different times can be checked for a change.
 */
using System;
using Elnerex;
using Elnerex.MindManager.Interop;

namespace MMSharePointConnector.MMHelpers
{
    internal class NotesInfo
    {
        internal string PlainText { get; set; } = string.Empty;
        internal string XHTML { get; set; } = string.Empty;

        internal NotesInfo()
        {
        }

        internal NotesInfo(Topic topic)
        {
           using(var notesWrapper = ComUtilities.CreateComObjectWrapper(topic.Notes))
           {
               // A missing or empty notes object leaves both strings empty, so such a topic equals
               // a default NotesInfo.
               if (notesWrapper.IsValid && !notesWrapper.Item.IsEmpty)
               {
                   Notes notes = notesWrapper.Item;
                   PlainText = notes.Text;
                   XHTML = notes.TextXHTML;
               }
           }
        }

        public override bool Equals(object obj)
        {
            var other = obj as NotesInfo;
            return other != null && PlainText == other.PlainText && XHTML == other.XHTML;
        }

        public override int GetHashCode()
        {
            return HashCode.Combine(PlainText, XHTML);
        }
    }
}
