namespace Elnerex.MmExcel.Core
{
    /// <summary>
    /// The content type of the notes attached to the topic item.
    /// </summary>
    // Keep in sync with Interop._TopicProperties.ContentType.
    // Do not use Interop types to avoid strict Elnerex.MindManager.Interop dependency (and thus version number in assembly).
    public enum NoteContentType
    {
        /// <summary>
        /// Plain text note type. Notes attached to the topic  
        /// item will be default displayed as Plain Text note.
        /// </summary>
        PlainText,
        /// <summary>
        /// HTML note type. Notes attached to the topic item will 
        /// be displayed as HTML format.
        /// </summary>
        HTML
    }
}
