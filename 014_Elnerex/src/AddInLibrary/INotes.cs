using System.Collections.Generic;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.AddInLibrary
{
    /// <summary>
    /// The note of a topic. Each method answers false when the host refuses the change.
    /// </summary>
    public interface INotes
    {
        /// <summary>
        /// The note as HTML (Html) or as plain text (Txt); null when the topic has no note.
        /// </summary>
        TopicData.NoteInfo GetNote(FormattedTextType type);

        bool SetNotes(TopicData.NoteInfo note);

        /// <summary>
        /// Only the first note is set; an empty list clears the note.
        /// </summary>
        bool SetNotes(IEnumerable<TopicData.NoteInfo> notes);

        /// <summary>
        /// Appends an RTF fragment to the end of the note.
        /// </summary>
        bool AppendRtf(string rtf);

        /// <summary>
        /// Copies the local image files the note's HTML refers to into the map, so the note no
        /// longer depends on them.
        /// </summary>
        bool InternalizeImages();
    }
}
