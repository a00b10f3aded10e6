/*
 * Turns a retrieved SharePoint list and its items into map topics. It first picks the field
 * mappings: the view's, when this synchronizer has a view id whose view carries mappings, or else
 * the list's own, looked up or created against the open map document. It then gives those mappings
 * and the items to a TopicSetUpdater, registers it as a sub-command, and runs it in one undoable
 * map transaction.
 */
using System.Collections.Generic;
using System.Linq;
using Elnerex;
using MMSharePointConnector.Data;
using MMSharePointConnector.Properties;
using O365Comm.Connectors;

namespace MMSharePointConnector.Commands
{
    public partial class SPListSynchronizer
    {
        /// <summary>
        /// Brings the list's items into the map part's topics (TopicSetUpdater) in one map
        /// transaction, with the view's field mappings or else the list's.
        /// </summary>
        private bool processRetrievedList(List spList, List<Item> items)
        {
            string mapIdentifier = MMUtils.GetMapIdentifierFromTopic(_refreshContext.TargetTopic);
            List<SPFieldMapping> mapping;
            using (var document = ComUtilities.CreateComObjectWrapper(MMUtils.GetMap(mapIdentifier)))
            {
                var viewMappings = string.IsNullOrEmpty(ViewId) ? null
                    : _refreshContext.SyncDef.SiteListViews.FirstOrDefault(slv => slv.ViewID.AreIdsEqual(ViewId))?.FieldMappings;
                // An empty view mapping list counts as none, so the list's mappings are used
                // instead; the view's mappings are copied into a new list rather than passed on as
                // is.
                mapping = viewMappings != null && viewMappings.Any()
                    ? new List<SPFieldMapping>(viewMappings)
                    : MMUtils.GetOrCreateMappings(spList, _refreshContext.SyncDef, document.Item);
            }

            string reporterKeyPath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);
            var updater = new TopicSetUpdater(spList, items, mapping, _refreshContext, reporterKeyPath, ref _errors)
            {
                Key = _key + "~update"
            };
            _subCommands.TryAdd(updater, 0);
            // True only when the transaction ran and the updater reported success; a failed
            // transaction short-circuits, so updater.Success is not read.
            return performTransaction(mapIdentifier, updater.Execute, Resources.UndoCaption_RefreshList) && updater.Success;
        }
    }
}
