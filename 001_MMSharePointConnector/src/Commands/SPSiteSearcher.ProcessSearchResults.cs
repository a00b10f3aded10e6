/*
 * Feeds one site's search results into the map part's topics through a TopicSetUpdater with an
 * empty field mapping list, run in one undoable map transaction. It then ends this search command
 * as cancelled, successful or failed.
 */
using System.Collections.Generic;
using Elnerex;
using MMSharePointConnector.Data;
using MMSharePointConnector.Properties;

namespace MMSharePointConnector.Commands
{
    public partial class SPSiteSearcher
    {
        /// <summary>
        /// Brings the search results into the map part's topics (TopicSetUpdater) in one map
        /// transaction, and ends the search with that outcome.
        /// </summary>
        private void processSearchResults(SPSiteSearchResults searchResults)
        {
            string mapIdentifier = MMUtils.GetMapIdentifierFromTopic(_refreshContext.TargetTopic);
            // Once any site returns results the flag stays true for the whole refresh; null
            // Results leaves it unchanged, since a null count compared with 0 is false.
            _refreshContext.ContentSearchFoundItems |= searchResults.Results?.Count > 0;
            string reporterKeyPath = NestedActivityReporter.AppendKey(_parentReporterKeyPath, _reporterKey);
            var updater = new TopicSetUpdater(searchResults, new List<SPFieldMapping>(), _refreshContext, reporterKeyPath, ref _errors)
            {
                Key = _key + "~update"
            };
            _subCommands.TryAdd(updater, 0);
            bool success = performTransaction(mapIdentifier, updater.Execute, Resources.UndoCaption_RefreshMapPart) && updater.Success;
            endExecution(updater.Cancelled ? CommandResult.Cancelled : success ? CommandResult.Successful : CommandResult.Failed);
        }
    }
}
