/*
 * Reads the items of one SharePoint list for a map part refresh, using the sync definition and
 * target topic held in a shared MMRefreshContext. CommandExecutionAsync builds a request from the
 * definition's query, a view id and field mappings, then awaits the item read. After the read, it
 * downloads thumbnails for image lists or builds categories for announcement lists that have a
 * categories column. It then hands the items to processRetrievedList. Cancellation propagates to
 * the caller, while other failures are recorded as ReadList errors and yield false.
 */
using MMSharePointConnector.Data;
using MMSharePointConnector.Properties;
using System;
using System.Linq;
using O365Comm.Connectors;
using System.Threading.Tasks;
using System.Collections.Generic;
using Elnerex;
using Elnerex.MindManager.Interop;
using Task = System.Threading.Tasks.Task;
using MMSharePointConnector.Utilities;

namespace MMSharePointConnector.Commands
{
    public partial class SPListSynchronizer : SPCommand
    {
        private List _spList;
        private List.ListTypes _spListType;
        /// <summary>
        /// This supplies the SyncDef for the query and mappings, and the TargetTopic whose document
        /// receives the categories.
        /// </summary>
        private MMRefreshContext _refreshContext;

        public SPListSynchronizer(List spList, MMRefreshContext refreshContext, string reporterKeyPath, ref CommandErrors errors)
            : base(reporterKeyPath, ref errors)
        {
            initialize(spList, refreshContext);
        }

        /// <summary>
        /// When set, this picks the field mappings of the matching SiteListViews entry and is also
        /// sent in the request.
        /// </summary>
        public string ViewId { get; set; }

        protected override async Task<bool> CommandExecutionAsync()
        {
            bool retVal = true;
            try
            {
                reportMessage("List type is " + _spListType);
                // get the syncDef
                reportMessage("Getting query from refreshContext syncdef.");
                // A null query is passed through in the request unchanged.
                Query query = _refreshContext.SyncDef.GetQuery(); // this may be null
                IEnumerable<SPFieldMapping> fieldMappings = null;

                if (!string.IsNullOrEmpty(this.ViewId))
                    fieldMappings =
                        _refreshContext.SyncDef.SiteListViews.FirstOrDefault(slv => slv.ViewID.AreIdsEqual(ViewId))?.FieldMappings;

                // This fallback applies when ViewId is empty, when no view id matches, or when the
                // matching view has no FieldMappings.
                if (fieldMappings == null)
                    fieldMappings = _refreshContext.SyncDef.GetFieldMappings(_spList, true);

                // The mappings become the CustomViewFields string sent with the request.
                string customViewFields = SPMappingUtilities.MappingToViewFields(fieldMappings);

                // BUG#1179: Field is missing when Map Part is refreshed after adding a new custom field
                if (SyncManager.Instance.SpListsToRefreshSchema.TryRemove(_spList.ID, out var x))
                    _spList.MakeSchemaAndViewsDirty();

                RequestParams request = new RequestParams()
                {
                    ViewId = ViewId,
                    CustomViewFields = customViewFields,
                    Query = query
                };

                // Cancellation through CancellationToken surfaces as OperationCanceledException,
                // which the first catch rethrows.
                var items = await _spList.ReadItemsAsync(CancellationToken, request);

                this.reportDetailsMsg("Read list items completed");

                // The image branch wins. An image list with zero items falls to the else-if, which
                // only matches announcement lists.
                if (_spListType == List.ListTypes.Images && items.Count > 0)
                {
                    reportMessage("List is type Image and items were returned.  Downloading thumbnails.");
                    await downloadThumbNailsAsync(items);
                }
                else if (_spList.ListType == List.ListTypes.Announcements &&
                         _spList.CategoriesColumn != null)
                {
                    // The wrapper is disposed by the using block. A missing topic or document, or
                    // an invalid one, skips category building.
                    using (var targetRef = ComUtilities.CreateComObjectWrapper<Document>(_refreshContext?.TargetTopic?.Document))
                    {
                        var target = targetRef.Item;
                        if (target?.IsValid ?? false)
                        {
                            var choices = DataUtils.GetChoices(items, _spList.CategoriesColumn);
                            MMUtils.BuildSPGeneralCategories(choices, target);
                        }
                    }
                }
                // This runs on every path that does not throw, including after a thumbnail
                // failure, because that failure is only reported.
                retVal = processRetrievedList(_spList, items);
            }
            //2024-02-09 structured this to seprate from generic Exception which is also handled in the base
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception ex)
            {
                handleError(CommandErrors.SPOperation.ReadList, CommandErrors.ErrorCode.Unknown, ex.Message,
                    _spContext);
                retVal = false;
            }
            return retVal;
        }

        /// <summary>
        /// The list's ActivityReporter is replaced only when a sub-reporter exists.
        /// </summary>
        private void initialize(List spList, MMRefreshContext refreshContext)
        {
            _logCmdNamd = "LISTSYNC";
            _spList = spList;
            _spListType = SPUtils.GetListType(_spList);
            if (_twssSubReporter != null)
                _spList.ActivityReporter = _twssSubReporter;
            _refreshContext = refreshContext;
            _spContext = new SharePointContext(_spList);
            _commandName = Utils.StringFormat(Resources.Operation_RefreshingListTopics, _spList.DisplayName);
            _operation = CommandErrors.SPOperation.SyncList;
            m_asyncExecution = true;
        }

        /// <summary>
        /// ConfigureAwait(false) means the code after the await may not return to the caller's
        /// context. A false result and an exception both report the same resource message, and the
        /// exception text is appended after two spaces.
        /// </summary>
        private async Task downloadThumbNailsAsync(IEnumerable<Item> items)
        {
            try
            {
                var dir = SPUtils.GetThumbnailDir(_spList);
                var retVal = await Imaging.DownloadImagesAsync(_spList.Uri, dir, items, CancellationToken)
                    .ConfigureAwait(false);
                if (retVal == false)
                {
                    Logging.Log("DownloadImages returned false");
                    handleError(Resources.ErrMsg_DownloadingThumbNails);
                }
            }
            //2024-02-09 structured this to seprate from generic Exception which is also handled in the base
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception ex)
            {
                handleError(Resources.ErrMsg_DownloadingThumbNails + "  " + ex.Message);
            }
        }        
    }
}
