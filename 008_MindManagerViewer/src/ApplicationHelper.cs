using System;
using Elnerex.MindManager.Interop;

namespace MindManagerViewer
{
    /// <summary>
    /// Holds the host application for the viewer's parts.
    /// </summary>
    public class ApplicationHelper : IDisposable
    {
        public ApplicationHelper(object application)
        {
            Application = (Application)application;
        }

        public Application Application { get; private set; }

        public Document ActiveDocument
        {
            get { return Application.ActiveDocument; }
        }

        /// <summary>
        /// The primary topic of the active document's selection, or null.
        /// </summary>
        public Topic GetSelectedTopic()
        {
            Document document = ActiveDocument;
            return document?.Selection.PrimaryTopic;
        }

        public void Dispose()
        {
            Utility.Release(Application);
            Application = null;
        }
    }
}
