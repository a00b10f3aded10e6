using System;
using System.Collections.Generic;
using MM = Elnerex.MindManager.Interop;
using O365Comm.Connectors;
using System.Threading.Tasks;
using MMSharePointConnector.Data;
using MMSharePointConnector.Properties;
using MMSharePointConnector.MMHelpers;

using SyncDef = MMSharePointConnector.Data.SyncDefinition;

namespace MMSharePointConnector.Commands
{
	internal class TopicDeletor : SPCommand
	{
		#region member fields
		
		private string _siteUrl = string.Empty;
		private string _listID = string.Empty;
		private string _qualifiedID = string.Empty;
		private string _itemId = string.Empty;
        private string _parentTopicGuid;
        private string _spTopicGuid;
        private SortedList<string, List<string>> _listsSynchronized;
		private MM.Topic _topicDelCandidate;
		private MM.Topic _parentTopic;
        private bool _checkListSuccess = true;
        private List _spList;
		private MM.IDocument _map;

        private SyncDef _syncDef;
		#endregion

		/// <summary>
        /// whether to only mark item deleted or actually delete it
        /// </summary>
        public bool OnlyMarkAsDeleted { get; set; } = true;


		public TopicDeletor(SyncDef syncDef, MM.IDocument map, string parentTopicGuid, string spTopicGuid,
                            SortedList<string, List<string>> listsSynchronized, bool checkListSuccess,
                            string reporterKeyPath, ref CommandErrors errors)
				: base(reporterKeyPath, ref errors)
		{
            _map = map;

            _logCmdNamd = "TOPDEL";
            _parentTopicGuid = parentTopicGuid;
            _spTopicGuid = spTopicGuid;
            _listsSynchronized = listsSynchronized;
            _checkListSuccess = checkListSuccess;

            _syncDef = syncDef;

            // The topic guid serves as the queue key, so a queue can hold only one deletor per
            // topic.
            _key = spTopicGuid;
		}


		#region overriden base operations
		protected override bool startExecution()
		{
			bool result = true;
			try
			{
				string errorType = string.Empty;

				if (!base.startExecution())
				{
					return false;
				}

				_parentTopic = (MM.Topic)_map.Range(MM.MmRange.mmRangeAllTopics, true).FindByGuid(_parentTopicGuid);
				_topicDelCandidate = (MM.Topic)_map.Range(MM.MmRange.mmRangeAllTopics, true).FindByGuid(_spTopicGuid);

				// The topic is already gone from the map, so this counts as success and not as an
				// error.
				if (_topicDelCandidate == null)
				{
					// then there's nothing to delete so exit gracefully
					endExecution(CommandResult.Successful);
					return true;
				}

				// ------------------------
				// Verify list is valid
				// ------------------------
				if (!MMTopic.GetTopicSPIDProperties(_topicDelCandidate, out _siteUrl, out _listID, out _qualifiedID, out _, out errorType))
				{
					handleError(errorType);
					// Returns true even though an error was reported; handleError is expected to
					// deal with the command's result.
					return true;
				}

				// The item id is what remains of the qualified id once the list-id prefix (the list
				// id in braces, as CreateQualifiedServerID writes it; the stored list id is read
				// without them) is taken off; a shorter qualified id throws, and the catch below
				// handles that.
				_itemId = _qualifiedID.Remove(0, (_listID.StartsWith("{") ? _listID : "{" + _listID + "}").Length);

                checkForTopicDeletion(_syncDef, _listsSynchronized, _checkListSuccess);
			}
			catch (Exception ex)
			{
				result = false;
				handleError(Resources.ErrMsg_DeleteSPTopics + "  " + ex.Message, null, true);
                disposeParentTopic();
                disposeTopic();
			}

			return result;
		}

        /// <summary>
		/// 1. sync list successful, and not in list of list synchronized successfully - delete
		/// 2. sync not called at all - check to see if deleteing on sync needed
		/// 3. sync called for site but list error? - may want to check flag again but for now - delete
		/// </summary>
		/// <param name="syncDef"></param>
		/// <param name="listsSynchronized"></param>
		/// <param name="checkListSuccess"></param>
		private void checkForTopicDeletion(SyncDef syncDef, 
			                               SortedList<string, List<string>> listsSynchronized,
										   bool checkListSuccess)
		{
			List<string> siteionCollection = null;

			// Without the list-success check, deletion always goes ahead; otherwise only topics
			// whose list was synchronized for this site are handled, and all others are left alone
			// with success.
			if (!checkListSuccess)
			{
				getTopicItem();
				return;
			}

			if (listsSynchronized != null && listsSynchronized.ContainsKey(_siteUrl))
			{
				siteionCollection = listsSynchronized[_siteUrl];
				if (siteionCollection != null && siteionCollection.Contains(_listID))
				{
					getTopicItem();
				}
				else
				{
					endExecution(CommandResult.Successful);
				}
			}
			else
			{
				endExecution(CommandResult.Successful);
			}
		}

        private void getTopicItem()
		{
			// The item is read from SharePoint only when marking as deleted and an item id exists;
			// otherwise the topic is processed straight away with no item.
			_spList = OnlyMarkAsDeleted && !string.IsNullOrEmpty(_itemId) ? MMAppContext.Instance.SPCache.GetSPList(_siteUrl, _listID) : null;
			
            if (_spList != null)
			{
				StartAsyncExecution();
			}
			else
			{
				processTopicDeletion(null);
			}
		}


		private void processTopicDeletion(Item spItem)
		{
			// When the item is not found and only marking is requested, the topic gets the Deleted
			// variation; in every other case the topic is removed from the map.
			if (spItem == null && OnlyMarkAsDeleted)
				MMHelpers.TopicVariation.SetVariation(_topicDelCandidate, MMUtils.SPMapPartVariation.Deleted);
			else
				MMUtils.DeleteTopic(_topicDelCandidate);

            endExecution(CommandResult.Successful);
		}

		protected override async Task<bool> CommandExecutionAsync()
		{
            bool res = false;

			try
			{
                Item topicItem = await _spList.ReadItemAsync(CancellationToken, _itemId);

				processTopicDeletion(topicItem);
                res =  true;
			}
            catch (OperationCanceledException)
            {
                // Cancellation is rethrown so that the task ends as canceled, which
                // EndAsyncExecution maps to Cancelled rather than Failed.
                throw;
            }
			catch (Exception ex)
			{
				_spContext = new SharePointContext(_spList);
				handleError(CommandErrors.SPOperation.ReadList, CommandErrors.ErrorCode.Unknown, ex.Message, _spContext, null, true);
			}

			return res;
		}

        protected override void dispose()
        {
            base.dispose();
            // The COM topic references are released here and set to null, so a second dispose does
            // not release them twice.
            disposeParentTopic();
            disposeTopic();
            _spList = null;
        }

        private void disposeTopic()
		{
			Elnerex.ComUtilities.Release(_topicDelCandidate);
			_topicDelCandidate = null;
		}

		private void disposeParentTopic()
		{
			Elnerex.ComUtilities.Release(_parentTopic);
			_parentTopic = null;
		}

		#endregion
	}
}
