/*
 * Lazily creates one ResourceManager over the assembly's
 * "Elnerex.MmWordAddIn.Properties.Resources" resources and exposes each string as a property that
 * looks up its key with the Culture override. Nothing is cached per string: every property get
 * calls GetString again, so a change to Culture or to the thread's UI culture shows in the next
 * read. The format strings carry the placeholders their own comments name, and callers fill them.
 */
using System.Globalization;
using System.Resources;

namespace Elnerex.MmWordAddIn.Properties
{
    /// <summary>
    /// The strings of Resources.resx.
    /// </summary>
    internal static class Resources
    {
        /// <summary>
        /// Null until ResourceManager is first read; after that it holds the one manager that every
        /// property uses.
        /// </summary>
        private static ResourceManager s_resourceManager;

        /// <summary>
        /// Created on first use rather than in a static constructor, so the manager is not built
        /// until a string is actually needed.
        /// </summary>
        internal static ResourceManager ResourceManager => s_resourceManager ?? (s_resourceManager = new ResourceManager("Elnerex.MmWordAddIn.Properties.Resources", typeof(Resources).Assembly));

        /// <summary>
        /// While null, GetString uses the calling thread's CurrentUICulture; OnConnection sets that
        /// to the host's language before it reads any caption.
        /// </summary>
        internal static CultureInfo Culture { get; set; }

        /// <summary>
        /// Read once, when OnConnection registers the command, so a later culture change does not
        /// alter the caption already set.
        /// </summary>
        internal static string CreateMapCommandCaption => ResourceManager.GetString("CreateMapCommandCaption", Culture);
        internal static string PrintNotesCommandCaption => ResourceManager.GetString("PrintNotesCommandCaption", Culture);
        internal static string PrintOutlineCommandCaption => ResourceManager.GetString("PrintOutlineCommandCaption", Culture);
        internal static string RibbonGroupCaption => ResourceManager.GetString("RibbonGroupCaption", Culture);
        internal static string WordDocumentFilter => ResourceManager.GetString("WordDocumentFilter", Culture);
        internal static string ImportDisplayName => ResourceManager.GetString("ImportDisplayName", Culture);
        internal static string ImportStatus_Init => ResourceManager.GetString("ImportStatus_Init", Culture);
        internal static string ImportStatus_Start => ResourceManager.GetString("ImportStatus_Start", Culture);
        /// <summary>
        /// {0}: the text of the topic made last.
        /// </summary>
        internal static string ImportStatus_InProgress_Format => ResourceManager.GetString("ImportStatus_InProgress_Format", Culture);
        /// <summary>
        /// Unlike the captions above, this string is not used by the add-in class itself.
        /// </summary>
        internal static string WordImportTransactionCaption => ResourceManager.GetString("WordImportTransactionCaption", Culture);
        /// <summary>
        /// {0}: the document's file name.
        /// </summary>
        internal static string DocumentImportErrorMessage => ResourceManager.GetString("DocumentImportErrorMessage", Culture);
        internal static string DocumentImportErrorTitle => ResourceManager.GetString("DocumentImportErrorTitle", Culture);
        internal static string Import_CantUseFlowchart => ResourceManager.GetString("Import_CantUseFlowchart", Culture);
        internal static string Import_CantCreateNewDocument => ResourceManager.GetString("Import_CantCreateNewDocument", Culture);
        /// <summary>
        /// {0}: the document's path.
        /// </summary>
        internal static string Import_CantReadWordDocument => ResourceManager.GetString("Import_CantReadWordDocument", Culture);
        /// <summary>
        /// Not used by the add-in class itself, unlike ImportDisplayName, which titles the file
        /// dialog, the progress window and the error boxes.
        /// </summary>
        internal static string PrintDisplayName => ResourceManager.GetString("PrintDisplayName", Culture);
    }
}
