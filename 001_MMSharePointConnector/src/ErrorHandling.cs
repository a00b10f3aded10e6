/*
 * Turns failures into user-facing messages and log entries, and builds readable summaries of
 * SharePoint command errors. HandleException shows an exception through UIMessaging and then
 * records it through Logging. GetErrorSummary reduces a command or its error collection to the
 * first CommandError, then joins a resource-based operation description, an error-code text, the
 * error's own details and the names of the site, list, view, item or property involved. The
 * operation and error-code helpers are also exposed so callers can build their own messages from
 * supplied data.
 */
using System;
using System.Text;
using MMSharePointConnector.Data;

namespace MMSharePointConnector
{
    /// <summary>
    /// This class manages error handling operations.
    /// </summary>
    internal static class ErrorHandling
    {
        #region :::::::::::::: Private Member Variables ::::::::::::::

        /// <summary>
        /// Suffix written after every context piece by createContextPiece; createContextDetails
        /// strips one trailing copy from the joined text, so the last name is not followed by a
        /// comma.
        /// </summary>
        private static readonly string _spContextDelimiter = ",";

        #endregion

        #region :::::::::::::: Methods :::::::::::::::::::::::::::::::

        /// <summary>
        /// Handle the specified exception.
        /// </summary>
        /// <param name="exception">The exception.</param>
        internal static void HandleException(Exception exception)
        {
            // If showing or logging throws, that secondary failure is logged with a fixed note
            // instead; when ShowEx itself throws, the original exception is not logged by this
            // block.
            try
            {
                // Display message to user.
                UIMessaging.ShowEx(exception);

                // Log error.
                Logging.LogException(exception);
            }
            catch (Exception logException)
            {
                // Log exception.
                Logging.LogException(logException, "Error handling exception.");
            }
        }

        /// <summary>
        /// Handle the specified exception.
        /// </summary>
        /// <param name="ex">The Exception</param>.
        /// <param name="message">The Message text</param>.
        internal static void HandleException(Exception ex, string message, bool displayMessage = true)
        {
            // When displayMessage is false the exception is only logged. There is no try block
            // here, so a failure in UIMessaging or Logging reaches the caller, unlike the
            // single-argument overload.
            if (displayMessage)
            {
                UIMessaging.ShowEx(ex, message);
            }

            Logging.LogException(ex, message);
        }

        /// <summary>
        /// Gets the error summary from the specified SP sync command.
        /// </summary>
        /// <param name="syncCommand">The sp sync command.</param>
        internal static string GetErrorSummary(Commands.ISPCommand syncCommand)
        {
            // Only the command's Errors collection is used; the result is whatever the collection
            // overload returns.
            return GetErrorSummary(syncCommand.Errors);
        }

        /// <summary>
        /// Generates a error summary string from the specified command errors.
        /// </summary>
        /// <param name="cmdErrors">The command errors.</param>
        internal static string GetErrorSummary(CommandErrors cmdErrors)
        {
            // A null or empty collection gives an empty string. With several errors only the first
            // (index 0) is summarized; the others do not appear in the text.
            if (cmdErrors != null && cmdErrors.Count > 0)
            {
                return GetErrorSummary(cmdErrors.Items[0]);
            }

            return string.Empty;
        }

        /// <summary>
        /// Returns true only for CreateItem, UpdateItem, RetrieveItem and UpdateOptins; every other
        /// operation falls through the switch and keeps false.
        /// </summary>
        internal static bool IsObjectTitleRequiredByOperationCode(CommandErrors.SPOperation operationCode)
        {
            bool bObjectTitleRequired = false;
            switch (operationCode)
            {
                case CommandErrors.SPOperation.CreateItem:
                case CommandErrors.SPOperation.UpdateItem:
                case CommandErrors.SPOperation.RetrieveItem:
                case CommandErrors.SPOperation.UpdateOptins:
                    bObjectTitleRequired = true;
                    break;
            }

            return bObjectTitleRequired;
        }

        /// <summary>
        /// Looks up the operation's resource text and, for SyncList, SyncOptins, RetrieveItem,
        /// CreateItem and UpdateOptins, treats it as a composite format string filled from
        /// errorData. Other operations get the text unformatted, and operations with no resource
        /// text give an empty string.
        /// </summary>
        internal static string GetErrorOperationMessage(CommandErrors.SPOperation operationCode, object[] errorData)
        {
            string formattedErrorOperationMessage = string.Empty;
            try
            {
                // The lookup must come first because the switch below formats this same string in
                // place.
                formattedErrorOperationMessage = getOperationDetail(operationCode);

                switch (operationCode)
                {
                    case CommandErrors.SPOperation.SyncList:
                    case CommandErrors.SPOperation.SyncOptins:
                    case CommandErrors.SPOperation.RetrieveItem:
                    case CommandErrors.SPOperation.CreateItem:
                    case CommandErrors.SPOperation.UpdateOptins:
                        formattedErrorOperationMessage = string.Format(formattedErrorOperationMessage, errorData);
                        break;
                }
            }
            catch (System.Exception)
            {
                // A format failure, for example errorData holding fewer values than the
                // placeholders in the resource text, is swallowed and yields an empty string
                // rather than a partly built one.
                formattedErrorOperationMessage = string.Empty;
            }
            return formattedErrorOperationMessage;
        }

        /// <summary>
        /// Only PriorityOutOfRange has a message; every other code returns an empty string. The
        /// resource is formatted with errorData, and a formatting exception also produces an empty
        /// string.
        /// </summary>
        internal static string GetErrorCodeMessage(CommandErrors.ErrorCode errCode, object[] errorData)
        {
            string errorCodeMessage = string.Empty;
            try
            {
                if (errCode == CommandErrors.ErrorCode.PriorityOutOfRange)
                {
                    errorCodeMessage = string.Format(Properties.Resources.SPModeless_ErrMsgPriorityOutOfRange, errorData);
                }
            }
            catch (Exception)
            {
                errorCodeMessage = string.Empty;
            }
            return errorCodeMessage;
        }

        /// <summary>
        /// Gets the error summary text from the specified error.
        /// </summary>
        /// <param name="cmdError">The error.</param>
        internal static string GetErrorSummary(CommandError cmdError)
        {
            // Sections are appended in a fixed order: operation text followed by a blank line,
            // then the error-code text and the error's Details each followed by two spaces, then a
            // blank line and the context names. Each section is skipped when blank after trimming,
            // so a summary holding only context begins with the blank-line separator.
            StringBuilder summary = new StringBuilder();
            string operationDetail = getOperationDetail(cmdError.Operation);
            string errorDetail = getErrorDetail(cmdError.Error);
            string details = cmdError.Details;
            // Which of the names in cmdError.SPContext appear depends on the operation;
            // getPertinentContext makes that choice.
            string spContextDetails = getPertinentContext(cmdError.Operation, cmdError.SPContext);

            if (!Utils.IsBlank(operationDetail.Trim()))
            {
                summary.Append(operationDetail);
                summary.Append(Environment.NewLine);
                summary.Append(Environment.NewLine);
            }

            if (!Utils.IsBlank(errorDetail.Trim()))
            {
                summary.Append(errorDetail + "  ");
            }

            if (!Utils.IsBlank(details.Trim()))
            {
                summary.Append(details + "  ");
            }

            if (!Utils.IsBlank(spContextDetails.Trim()))
            {
                summary.Append(Environment.NewLine + Environment.NewLine + spContextDetails);
            }

            return summary.ToString();
        }

        #endregion

        #region :::::::::::::: Helper Methods ::::::::::::::::::::::::

        /// <summary>
        /// Maps an operation to its resource text. GetLists and ReadList share one message, as do
        /// UpdateMapPartListTopics and UpdateMapPartTopics. Operations without a case, such as
        /// SyncOptins and UpdateOptins, give an empty string, which GetErrorSummary then leaves
        /// out.
        /// </summary>
        private static string getOperationDetail(CommandErrors.SPOperation operation)
        {
            string operationMessage = string.Empty;

            switch (operation)
            {
                case CommandErrors.SPOperation.CancelCommand:
                    operationMessage = Properties.Resources.ErrMsg_CancellingCommand;
                    break;

                case CommandErrors.SPOperation.DeleteTopics:
                    operationMessage = Properties.Resources.ErrMsg_DeleteSPTopics;
                    break;

                case CommandErrors.SPOperation.GetItemRTF:
                    operationMessage = Properties.Resources.ErrMsg_ConvertingToRTF;
                    break;

                case CommandErrors.SPOperation.GetLists:
                    operationMessage = Properties.Resources.ErrMsg_ReadingSPLists;
                    break;

                case CommandErrors.SPOperation.GetMembers:
                    operationMessage = Properties.Resources.ErrMsg_GettingMembers;
                    break;

                case CommandErrors.SPOperation.GetSubSites:
                    operationMessage = Properties.Resources.ErrMsg_RetrieveSubsites;
                    break;

                case CommandErrors.SPOperation.GetSiteInfo:
                    operationMessage = Properties.Resources.ErrMsg_GettingSiteInfo;
                    break;

                case CommandErrors.SPOperation.ReadList:
                    operationMessage = Properties.Resources.ErrMsg_ReadingSPLists;
                    break;

                case CommandErrors.SPOperation.ReadView:
                    operationMessage = Properties.Resources.ErrMsg_ReadingSPListView;
                    break;

                case CommandErrors.SPOperation.ReadViews:
                    operationMessage = Properties.Resources.ErrMsg_ReadingSPListViews;
                    break;

                case CommandErrors.SPOperation.RefreshMapPart:
                    operationMessage = Properties.Resources.ErrMsg_RefreshingMapPartGeneral;
                    break;

                case CommandErrors.SPOperation.RetrieveItem:
                    operationMessage = Properties.Resources.ErrMsg_RetrievingSPItem;
                    break;
                case CommandErrors.SPOperation.RetrieveItems:
                    operationMessage = Properties.Resources.ErrMsg_RetrievingSPItems;
                    break;

                case CommandErrors.SPOperation.SearchSite:
                    operationMessage = Properties.Resources.ErrMsg_PerformingContentSearch;
                    break;

                case CommandErrors.SPOperation.SyncList:
                    operationMessage = Properties.Resources.ErrMsg_ReadListItems;
                    break;

                case CommandErrors.SPOperation.SyncSite:
                    operationMessage = Properties.Resources.ErrMsg_SyncSite;
                    break;

                case CommandErrors.SPOperation.TestConnection:
                    operationMessage = Properties.Resources.ErrMsg_ConnectingToSP;
                    break;

                case CommandErrors.SPOperation.UpdateItem:
                    operationMessage = Properties.Resources.ErrMsg_UpdatingTopic;
                    break;

                case CommandErrors.SPOperation.UpdateMapPartListTopics:
                    operationMessage = Properties.Resources.ErrMsg_UpdatingMapPartFiles;
                    break;

                case CommandErrors.SPOperation.UpdateMapPartTopics:
                    operationMessage = Properties.Resources.ErrMsg_UpdatingMapPartFiles;
                    break;

                case CommandErrors.SPOperation.CreateItem:
                    operationMessage = Properties.Resources.ErrMsg_AddingItemToSP;
                    break;

                default:
                    operationMessage = string.Empty;
                    break;
            }

            return operationMessage;
        }

        /// <summary>
        /// Only CantGetSite produces text; every other error code yields an empty string, so that
        /// section is omitted from the summary.
        /// </summary>
        private static string getErrorDetail(CommandErrors.ErrorCode error)
        {
            string errorMessage = string.Empty;

            if (error == CommandErrors.ErrorCode.CantGetSite)
            {
                errorMessage = "Unable to get SharePoint site.";
            }
            else
            {
                errorMessage = string.Empty;
            }
            return errorMessage;
        }

        /// <summary>
        /// Chooses which context names identify the failing object, passed as site, list, view and
        /// item flags. Site is included for every operation. Only ReadView adds the view;
        /// GetItemRTF, UpdateItem and CreateItem add the item. Operations without a case, for
        /// example RetrieveItem or DeleteTopics, fall to the default, which includes site, list and
        /// item plus the property name.
        /// </summary>
        private static string getPertinentContext(CommandErrors.SPOperation operation, SharePointContext spContext)
        {
            string contextDetails = string.Empty;

            switch (operation)
            {
                case CommandErrors.SPOperation.GetItemRTF:
                    contextDetails = createContextDetails(spContext, true, true, false, true);
                    break;

                case CommandErrors.SPOperation.GetLists:
                    contextDetails = createContextDetails(spContext, true, false, false, false);
                    break;

                case CommandErrors.SPOperation.GetMembers:
                    contextDetails = createContextDetails(spContext, true, false, false, false);
                    break;

                case CommandErrors.SPOperation.GetSubSites:
                    contextDetails = createContextDetails(spContext, true, false, false, false);
                    break;

                case CommandErrors.SPOperation.ReadList:
                    contextDetails = createContextDetails(spContext, true, true, false, false);
                    break;

                case CommandErrors.SPOperation.ReadView:
                    contextDetails = createContextDetails(spContext, true, true, true, false);
                    break;

                case CommandErrors.SPOperation.ReadViews:
                    contextDetails = createContextDetails(spContext, true, true, false, false);
                    break;

                case CommandErrors.SPOperation.SearchSite:
                    contextDetails = createContextDetails(spContext, true, false, false, false);
                    break;

                case CommandErrors.SPOperation.SyncList:
                    contextDetails = createContextDetails(spContext, true, true, false, false);
                    break;

                case CommandErrors.SPOperation.SyncSite:
                    contextDetails = createContextDetails(spContext, true, false, false, false);
                    break;

                case CommandErrors.SPOperation.TestConnection:
                    contextDetails = createContextDetails(spContext, true, false, false, false);
                    break;

                case CommandErrors.SPOperation.UpdateItem:
                    contextDetails = createContextDetails(spContext, true, true, false, true);
                    break;

                case CommandErrors.SPOperation.CreateItem:
                    contextDetails = createContextDetails(spContext, true, true, false, true);
                    break;

                case CommandErrors.SPOperation.UpdateMapPartListTopics:
                    contextDetails = createContextDetails(spContext, true, true, false, false);
                    break;

                default:
                    contextDetails = createContextDetails(spContext, true, true, false, true, true);
                    break;
            }

            return contextDetails;
        }


        /// <summary>
        /// Same as the full overload with the property name always left out.
        /// </summary>
        private static string createContextDetails(SharePointContext spContext, bool includeSite, bool includeList, bool includeView, bool includeItem)
        {
            return createContextDetails(spContext, includeSite, includeList, includeView, includeItem, false);
        }

        /// <summary>
        /// Pieces are built in the order site, list, view, item, property, and pieces with blank
        /// names come back empty. Example: with labels A and B and names Team and Tasks, the
        /// builder holds "A: Team,  B: Tasks,  ".
        /// </summary>
        private static string createContextDetails(SharePointContext spContext, bool includeSite, bool includeList, bool includeView, bool includeItem,
            bool includeProperty)
        {
            string contextDetails = string.Empty;

            // Any exception while reading spContext, such as from a null context, is logged
            // instead of propagated, so GetErrorSummary still gets a result and simply omits the
            // context section.
            try
            {
                StringBuilder details = new StringBuilder();

                if (includeSite)
                    details.Append(createContextPiece(Properties.Resources.ItemType_Site, spContext.SiteName));

                if (includeList)
                    details.Append(createContextPiece(Properties.Resources.ItemType_List, spContext.ListName));

                if (includeView)
                    details.Append(createContextPiece(Properties.Resources.ItemType_View, spContext.ViewName));

                if (includeItem)
                    details.Append(createContextPiece(Properties.Resources.ItemType_Item, spContext.ItemName));

                if (includeProperty)
                    details.Append(createContextPiece(Properties.Resources.ItemType_Property, spContext.PropertyName));

                // Trim drops the two spaces after the last piece but leaves its comma; continuing
                // the example, "A: Team,  B: Tasks," becomes "A: Team,  B: Tasks" after the
                // removal below.
                contextDetails = details.ToString().Trim();

                // remove any trailing commas
                if (contextDetails.EndsWith(_spContextDelimiter.Trim()))
                {
                    contextDetails = contextDetails.Remove(contextDetails.Length - _spContextDelimiter.Length, _spContextDelimiter.Length);
                }
            }
            catch (Exception e)
            {
                // log exception
                Logging.Log("Error creating error context details.  " + e.Message);
            }

            return contextDetails;
        }

        /// <summary>
        /// Returns "type: name" followed by the delimiter and two spaces, or an empty string when
        /// the name is blank, so an absent name adds neither a label nor a comma.
        /// </summary>
        private static string createContextPiece(string itemType, string itemName)
        {
            string contextDetails = string.Empty;

            if (!Utils.IsBlank(itemName))
            {
                contextDetails = itemType + ": " + itemName + _spContextDelimiter + "  ";
            }

            return contextDetails;
        }
        #endregion
    }
}
