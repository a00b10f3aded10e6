using System;
using Elnerex.MindManager.Interop;

namespace Elnerex.MmOpml
{
    /// <summary>
    /// MmOpml internal Util class.
    /// </summary>
    internal static class MmUtils
    {
        /// <summary>
        /// Determine if it's a Slide Deck Document.
        /// </summary>
        /// <param name="document">MindManager document</param>
        /// <returns>True if its SlideDeck or SlideDeckTemplate</returns>
        internal static bool IsSlideDeckDocument(Document document)
        {
            // Only slide decks and slide deck templates count; every other document type is
            // treated as a map.
            bool result = false;
            MmDocumentType type = document.Type;
            if (type == MmDocumentType.mmDocumentTypeSlideDeck || type == MmDocumentType.mmDocumentTypeSlideDeckTemplate)
            {
                result = true;
            }

            return result;

        }

        /// <summary>
        /// Get the Feedback Export Category according to the Type of document.
        /// </summary>
        /// <param name="document">MindManager document</param>
        /// <returns>Feedback category type</returns>
        internal static MmFeedbackCategories GetDocumentExportCategory(Document document)
        {
            // The category and action helpers below must agree on the document type, so all of
            // them branch on this same test.
            if (MmUtils.IsSlideDeckDocument(document) == false)
            {
                return MmFeedbackCategories.MmFeedbackCategoryMapExports;
            }
            else
            {
                return MmFeedbackCategories.MmFeedbackCategoryDeckExports;
            }
        }

        /// <summary>
        /// Get the Feedback Action Export Selected according to the Type of document.
        /// </summary>
        /// <param name="document">MindManager document</param>
        /// <returns>Feedback action type</returns>
        internal static MmFeedbackActions GetDocumentExportSelectedAction(Document document)
        {
            if (MmUtils.IsSlideDeckDocument(document) == false)
            {
                return MmFeedbackActions.MmFeedbackActionMapExportSelected;
            }
            else
            {
                return MmFeedbackActions.MmFeedbackActionDeckExportSelected;
            }
        }

        /// <summary>
        /// Get the Feedback Action Export Succeeded according to the Type of document.
        /// </summary>
        /// <param name="document">MindManager document</param>
        /// <returns>Feedback action type</returns>
        internal static MmFeedbackActions GetDocumentExportSucceededAction(Document document)
        {
            if (MmUtils.IsSlideDeckDocument(document) == false)
            {
                return MmFeedbackActions.MmFeedbackActionMapExportSucceeded;
            }
            else
            {
                return MmFeedbackActions.MmFeedbackActionDeckExportSucceeded;
            }
        }

        /// <summary>
        /// Get the Feedback Action Export Failed according to the Type of document.
        /// </summary>
        /// <param name="document">MindManager document</param>
        /// <returns>Feedback action type</returns>
        internal static MmFeedbackActions GetDocumentExportFailedAction(Document document)
        {
            if (MmUtils.IsSlideDeckDocument(document) == false)
            {
                return MmFeedbackActions.MmFeedbackActionMapExportFailed;
            }
            else
            {
                return MmFeedbackActions.MmFeedbackActionDeckExportFailed;
            }
        }
    }
}
