/*
 * Refreshes or imports the topics under a map-part topic from either a SharePoint list's items or
 * a site search's results, with the mode set by which constructor was used. Execute finds the map
 * part by the refresh context's target GUID and builds the grouping target topics. It then walks
 * the items, moving or reusing topics that already carry an item's ID or URL and creating topics
 * for the rest. Each reused topic's GUID is removed from the context's OriginalTopicSet, and topic
 * events stay disabled for the whole run and for each topic while it is edited. COM topic
 * references are released in finally blocks, and the map part itself is released only on dispose.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using O365Comm;
using System.IO;
using MMSharePointConnector.MMHelpers;
using Elnerex;
using Elnerex.MindManager.Interop;
using System.Windows.Forms;
using MMSharePointConnector.Utilities;
using O365Comm.Connectors;
using System.Collections;
using MMSharePointConnector.Data;
using O365Comm.Columns;
namespace MMSharePointConnector.Commands
{
	/// <summary>
	/// A command class which updates MM Topics given a list's items.
	/// </summary>
	public class TopicSetUpdater : SPCommand
	{

		/// <summary>
		/// Set only by the list constructor; Execute takes the list path when this is non-null and
		/// the query path otherwise.
		/// </summary>
		private List _spList;

		/// <summary>
		/// Cached list type; a folder item gets a thumbnail only when this is DocumentLibrary.
		/// </summary>
		private List.ListTypes _spListType;

		/// <summary>
		/// Set only by the search constructor, so it stays null in list mode.
		/// </summary>
		private List<QueryResultItem> _queryResultItems;

		/// <summary>
		/// A List<SPFieldMapping> that describes the field mapping.
		/// </summary>
		private List<SPFieldMapping> _fieldMapping;

		/// <summary>
		/// Items from the list to add as Topics
		/// </summary>
		private List<Item> _items;

		/// <summary>
		/// The map part topic being updated.
		/// </summary>
		private Topic _spaiMapPart;


		/// <summary>
		/// A context used for refreshing topics.
		/// </summary>
		private MMRefreshContext _refreshContext;

		/// <summary>
		/// Replaced by a new instance for each non-folder list item, just before that item's field
		/// update is timed.
		/// </summary>
		Metrics _metrics;

		/// <summary>
		/// List mode: stores the list, its items and the field mapping, and builds a context from
		/// the list. An exception while wiring these is passed to handleError instead of
		/// propagating, so the object can exist with some fields unset.
		/// </summary>
		internal TopicSetUpdater(List spList, List<Item> items, List<SPFieldMapping> mapping,
									MMRefreshContext refreshContext, string reporterKeyPath, ref CommandErrors errors)
			: base(reporterKeyPath, ref errors)
		{
			try
			{

				_logCmdNamd = "TOPUP";
				_commandName = Utils.StringFormat(Properties.Resources.Operation_UpdateTopic, spList.DisplayName);
				_refreshContext = refreshContext;
				_spList = spList;
				_spListType = SPUtils.GetListType(spList);
				// Attaches the sub-reporter, when there is one, so the list's own activity is
				// reported under this command.
				if (_twssSubReporter != null)
				{
					_spList.ActivityReporter = _twssSubReporter;
				}
				_spContext = new SharePointContext(spList);
				_items = items;
				_fieldMapping = mapping;
				_operation = CommandErrors.SPOperation.UpdateMapPartListTopics;
			}
			catch (Exception e)
			{

				this.handleError(Properties.Resources.ErrMsg_UpdatingTopicsFromSP + "  " + e.Message, _spContext, true, false);
			}
		}

		/// <summary>
		/// Search mode: keeps the result rows and a context built from the search results; _spList
		/// stays null, which later selects the query path.
		/// </summary>
		internal TopicSetUpdater(SPSiteSearchResults searchResults, List<SPFieldMapping> mapping,
									MMRefreshContext refreshContext, string reporterKeyPath, ref CommandErrors errors)
			: base(reporterKeyPath, ref errors)
		{
			try
			{

				_commandName = Properties.Resources.Operation_UpdateTopicsFromQuery;
				_refreshContext = refreshContext;
				_spContext = new SharePointContext(searchResults);
				_queryResultItems = searchResults.Results;
				_fieldMapping = mapping;
				this.reportCommandCreation();
			}
			catch (Exception e)
			{
				handleError(Properties.Resources.ErrMsg_UpdatingTopicsFromSP + "  " + e.Message, _spContext, true, false);
			}
		}


		/// <summary>
		/// Exists for SharePoint command interface compatibility.
		/// </summary>
		public void Execute(IDocument doc)
		{
			bool success = true;
			bool cancelled = false;

			try
			{
				// When the map cannot be edited the method returns at once, but the finally block
				// still runs and ends the command as Successful.
				if (!MMUtils.IsMapEditableFor(doc))
				{
					return;
				}
				// All map events stay disabled under _key until endExecution restores them.
				MMAppContext.Instance.EventHandlers.ChangeAllEventsEnabledState(false, _key);

				// Calls SPCommand's implementation directly, not the override below. A false
				// result only presets success, which a later list or query sync result overwrites.
				if (!base.startExecution())
				{
					success = false;
				}
				reportMessage("Executing topic updater");

				reportMessage("getSPAIMapPart", "Finding map Part", true);
				// Searches every topic in the document for the refresh target's GUID; a null
				// result means the map part is gone and nothing is synced.
				this._spaiMapPart = (Topic)doc.Range(MmRange.mmRangeAllTopics).FindByGuid(_refreshContext.TargetTopic.Guid);

				if (_spaiMapPart == null)
				{
					success = false;
					updateMessage("getSPAIMapPart", "Finding map Part - Unsuccessful", true);
				}
				else
				{
					updateMessage("getSPAIMapPart", "Finding map Part - Successful", true);

					// Group target topics are built before any item is placed, so later
					// GetTargetTopic calls can find them.
					GroupingManager.CreateFilterTargetTopics(_spaiMapPart, _refreshContext.SyncGroupings, _spContext, _refreshContext.OriginalTopicSet);

					if (_spList != null)
					{
						success = this.updateTopicsFromList();
					}
					else if (_queryResultItems != null)
					{
						success = this.updateTopicsFromQueryResults();
					}

					if (_refreshContext.CollapseTopics)
					{
						_spaiMapPart.Collapsed = true;
					}
				}
			}
			catch (OperationCanceledException)
			{
				// Cancellation ranks above success: the finally block reports Cancelled even if
				// success is still true.
				cancelled = true;
			}
			catch (Exception e)
			{
				success = false;
				handleError(Properties.Resources.ErrMsg_UpdatingTopicsFromSP + " " + e.Message, _spContext, true, false);
			}
			finally
			{
				// Result precedence: cancelled gives Cancelled, otherwise success picks Successful
				// or Failed.
				this.endExecution(cancelled ? CommandResult.Cancelled : success ? CommandResult.Successful : CommandResult.Failed);
			}

		}
		/// <summary>
		/// Always false; Execute calls base.startExecution and so does not use this.
		/// </summary>
		protected override bool startExecution()
		{
			return false;
		}

		/// <summary>
		/// Runs the base cleanup, then releases the map part's COM reference and drops the item
		/// collections; disposeSpaiMapPart nulls the field, so a second call does not release it
		/// again.
		/// </summary>
		protected override void dispose()
		{
			base.dispose();
			disposeSpaiMapPart();
			_spList = null;
			_queryResultItems = null;
		}

		/// <summary>
		/// Restores the event state saved under _key before the base class finishes the command.
		/// </summary>
		protected override void endExecution(CommandResult result)
		{
			MMAppContext.Instance.EventHandlers.RestoreAllEventsEnabledState(_key);
			base.endExecution(result);
		}

		#region List Item Methods

		/// <summary>
		/// Chooses the parent topic, syncs all list items under it and returns false only when an
		/// exception other than cancellation escapes.
		/// </summary>
		private bool updateTopicsFromList()
		{
			bool success = true;

			Topic parentTopic = null;

			try
			{
				reportMessage("update topics");
				Utils.DebugWriteLine("UpdateTopics");
				bool lookForGrouping = false;

				IReadOnlyDictionary<string, BaseColumn> schema = _spList.Schema;

				// With item-based grouping each item picks its own group topic later, so the map
				// part is the parent; otherwise a single target topic, found with a null item,
				// receives every item.
				lookForGrouping = GroupingManager.HasItemBasedGrouping(_refreshContext.SyncGroupings);
				if (!lookForGrouping)
				{
					reportMessage("partopic", "Getting Parent Map Part", true);
					parentTopic = GroupingManager.GetTargetTopic(_spaiMapPart, _refreshContext.SyncGroupings, null, _spContext, _refreshContext.OriginalTopicSet);

					updateMessage("partopic", "Getting Parent Map Part - Successful", true);
				}
				else
				{
					parentTopic = _spaiMapPart;
				}
				if (MMUtils.IsMapEditableFor(parentTopic))
				{
					// Starts at the list's root with empty template and folder paths; folder items
					// recurse with longer folder paths.
					syncSPListItems(parentTopic, lookForGrouping, _items, schema, _refreshContext.IsImport, String.Empty, String.Empty);
				}
				else
				{
					reportMessage("Error encounter in 'updateTopicsFromList'.  The map part doc is not editable.", ReporterMessageType.Error);
					UIMessaging.ShowErrorMsg(Utils.StringFormat("Unable to finish the refresh of the {0} map part.  You no longer have access to the map.", Utils.GetAppName()));
				}
			}
			catch (OperationCanceledException)
			{
				// Rethrown so that Execute ends the command as Cancelled instead of Failed.
				throw;
			}
			catch (Exception e)
			{
				success = false;
				handleError(Properties.Resources.ErrMsg_UpdatingTopicsFromSP + "  " + e.Message, _spContext, true, false);
			}
			finally
			{
				// The parent is released here unless it is _spaiMapPart itself, which is
				// released by disposeSpaiMapPart.
				if (!ReferenceEquals(parentTopic, _spaiMapPart))
				{
					ComUtilities.Release(parentTopic);
				}

			}
			return success;
		}

		/// <summary>
		/// Sync map topic structure with list items.
		/// </summary>
		/// <param name="parentTopic">MM Topic to base the mapping on.</param>
		/// <param name="lookForGrouping">If true, checks to see if we have to determine a new parent topic.</param>
		/// <param name="spItems">list of List items</param>
		/// <param name="schema"></param>
		/// <param name="import"></param>
		/// <param name="topicTemplatePath"></param>
		/// <param name="spFolderPath"></param>
		/// <returns></returns>
		private bool syncSPListItems(Topic parentTopic, bool lookForGrouping, List<Item> spItems, IReadOnlyDictionary<string, BaseColumn> schema,
			bool import, string topicTemplatePath, string spFolderPath)
		{
			// Saves the reporter key so the key extended for nested messages, including in
			// recursive calls, is restored in finally.
			string origKey = _fullReporterKey;
			int itemsCount = 0;
			Utils.DebugWriteLine("syncSPListItems" + itemsCount.ToString());
			bool success = true;
			reportMessage("syncitems", "Iterating through SP Items", true);
			try
			{
				itemsCount = spItems.Count;
				_fullReporterKey = NestedActivityReporter.AppendKey(_fullReporterKey, "syncitems");
				if (!_fatalError)
				{
					// An import matches no item to an existing topic, so the topics of the last
					// import go first; a refresh keeps its topics (the map part's topic deletion
					// handles those whose items went away).
					if (import && (_refreshContext.SyncGroupings == null || _refreshContext.SyncGroupings.Count == 0
						|| _refreshContext.SyncGroupings.Groupings[0].Criteria == null))
					{
						// The orphan set's keys are used as topic GUID strings and looked up under
						// the target topic; keys whose topic is no longer found are skipped.
						IDictionaryEnumerator en = _refreshContext.OrphanedTopicSet.GetEnumerator();
						while (en.MoveNext())
						{
							DictionaryEntry de = (DictionaryEntry)en.Current;
							Topic orphanedTopic = MMUtils.FindTopicByGuid(this._refreshContext.TargetTopic, de.Key as string);
							if (orphanedTopic != null)
							{
								MMUtils.DeleteTopic(orphanedTopic);
								ComUtilities.Release(orphanedTopic);
							}
						}
					}
				}

				// Each item's result overwrites success, so the method returns the last handled
				// item's result, or the failing one's when a fatal error stops the loop; non-fatal
				// failures let the loop go on.
				foreach (Item item in spItems)
				{

					success = this.syncSPListItem(parentTopic, lookForGrouping, item, schema, import, topicTemplatePath, spFolderPath);

					reportMessage("removeitem" + item.ID, "Removing item from list.", true);
					updateMessage("removeitem" + item.ID, "Removing item from list - Successful", ReporterMessageType.Standard, true, false);

					if (!success && _fatalError)
					{
						break;
					}
				}
			}
			catch (OperationCanceledException)
			{
				throw;
			}
			catch (Exception e)
			{
				this.handleError(Properties.Resources.ErrMsg_UpdatingTopicsFromSP + "  " + e.Message, _spContext, true, false);
				success = false;
			}
			finally
			{
				_fullReporterKey = origKey;
				updateMessage("syncitems", "Iterating through SP Items - Finishde", true);
				Utils.DebugWriteLine("END syncSPListItems " + itemsCount.ToString());
			}

			return success;
		}
		/// <summary>
		/// Before calling this method you need to set the context to the spItem.
		/// </summary>
		/// <param name="parentTopic"></param>
		/// <param name="lookForGrouping"></param>
		/// <param name="spItem"></param>
		/// <param name="schema"></param>
		/// <param name="import"></param>
		/// <param name="topicTemplatePath"></param>
		/// <param name="spFolderPath"></param>
		/// <returns></returns>
		private bool syncSPListItem(Topic parentTopic, bool lookForGrouping, Item spItem, IReadOnlyDictionary<string, BaseColumn> schema,
			 bool import, string topicTemplatePath, string spFolderPath)
		{

			// Checked once per item, nested folder items included, so cancellation takes effect
			// between items and passes through every catch here up to Execute.
			CancellationToken.ThrowIfCancellationRequested();
			string origKey = _fullReporterKey;
			string itemKey = "syncSPListItem" + spItem.ID;
			bool success = true;
			Topic itemTopic = null;
			Topic targetTopic = null;
			Topic spChangedItemTopic = null;
			bool topicNotifBlocked = false;
			string blockedTopic = string.Empty;
			string serverPath = string.Empty;
			reportMessage(itemKey, "Syncing SP Item " + spItem.DisplayName, true);
			serverPath = string.Empty;
			try
			{
				_fullReporterKey = NestedActivityReporter.AppendKey(_fullReporterKey, itemKey);
				// The qualified ID built from the list ID and the item is used to find an existing
				// topic and is also stored on folder topics.
				serverPath = SPUtils.CreateQualifiedServerID(_spList.ID, spItem);
				targetTopic = getTargetTopic(parentTopic, lookForGrouping, spItem);
				// In a refresh the topic is searched under the whole map part, not just the
				// target, so an item whose group changed is moved to its new group topic; one
				// already in place is only marked refreshed.
				if (!import)
				{
					itemTopic = MMUtils.FindTopicByValue(_spaiMapPart, serverPath, MMHelpers.MMTopic.GetTopicQualifiedSPID, true);
					if (itemTopic != null)
					{
						spChangedItemTopic = itemTopic.ParentTopic;
						if (spChangedItemTopic.Guid != targetTopic.Guid)
						{
							MMUtils.EnsureNotFlowchart(targetTopic);
							MMUtils.InsertTopicAsChild(targetTopic, itemTopic);
						}
						else
						{
							_refreshContext.TopicRefreshed(itemTopic.Guid);
						}
						// Removing the GUID from OriginalTopicSet marks the topic as still backed
						// by an item.
						Utils.RemoveTableItem(_refreshContext.OriginalTopicSet, itemTopic.Guid);
					}

				}
				// On import, or when no topic matched, a new topic is added under the target from
				// the template path.
				if (itemTopic == null)
				{
					MMUtils.EnsureNotFlowchart(targetTopic);
					itemTopic = MMUtils.AddTopic(targetTopic.AllSubTopics, topicTemplatePath);
				}

				// Events for this one topic stay off until the finally block turns them back on,
				// even after an error.
				topicNotifBlocked = true;
				blockedTopic = itemTopic.Guid;
				MMAppContext.Instance.EventHandlers.DisableTopicEvents(blockedTopic);

				string reporterMsg = string.Empty;

				// A folder gets a folder-style topic, and the context's FolderPath points at the
				// folder while its sub-items are synced as children with grouping off, then is set
				// back. The recursive result is not used; success comes from updateSPFolderTopic.
				if (spItem.CanContainSubItems)
				{
					string prevSPItemFolder = _spContext.FolderPath;

					success = updateSPFolderTopic(itemTopic, spItem);
					_spContext.FolderPath = SPUtils.GetSPFolderPath(spItem);
					this.syncSPListItems(itemTopic, false, spItem.SubItems, schema, import, topicTemplatePath, spFolderPath + "\\" + spItem.DisplayName);
					TopicUpdater.SetTopicSPProperties(itemTopic, _spList, spItem, _spaiMapPart.Guid, serverPath,
										spFolderPath, true);
					_spContext.FolderPath = prevSPItemFolder;

					if (_spListType == List.ListTypes.DocumentLibrary)
					{
						TopicUpdater.AssignThumbnailToTopic(_spList, spItem, itemTopic, handleItemError);
					}
				}
				else
				{
					_metrics = new Metrics();
					// A non-folder item has its fields applied through the mapping; a partial
					// failure still leaves the topic in place.
					success = TopicUpdater.UpdateTopicFromSP(itemTopic, _spList, spItem, spFolderPath, _fieldMapping,
						_spaiMapPart.Guid, _spContext, reportMessage, handleItemError, true, ref _errors);
					// A partial update still keeps the topic but marks it with the Error
					// variation instead of removing it.
					TopicVariation.SetVariation(itemTopic, success ? MMUtils.SPMapPartVariation.Normal : MMUtils.SPMapPartVariation.Error);
					_metrics.reportElapsed("UpdateTopicFromSP");
				}

				_fullReporterKey = origKey;
				updateMessage(itemKey, reporterMsg, ReporterMessageType.Standard, true, false);

				// Collapses the group or parent topic the item was placed under when the refresh
				// asks for collapsed topics.
				if (targetTopic != null && _refreshContext.CollapseTopics)
				{
					targetTopic.Collapsed = true;
				}

				reporterMsg = "Syncing SP Item " + spItem.DisplayName + " - Successful";
				_fullReporterKey = origKey;
				updateMessage(itemKey, reporterMsg, ReporterMessageType.Standard, true, false);

			}
			catch (OperationCanceledException)
			{
				throw;

			}
			catch (Exception e)
			{
				// Reported as an item error so the caller's loop can go on to the next item unless
				// the error was fatal.
				handleItemError(spItem, Properties.Resources.ErrMsg_UpdatingTopicFromSP + "  " + e.Message);
				success = false;
			}
			finally
			{
				// targetTopic is released only when it is a different topic from parentTopic
				// (compared by GUID), since the caller releases the parent; with grouping off they
				// are the same topic.
				ComUtilities.Release(spChangedItemTopic);
				ComUtilities.Release(itemTopic);
				if (targetTopic != null && targetTopic.Guid != parentTopic.Guid)
				{
					ComUtilities.Release(targetTopic);
				}
				_fullReporterKey = origKey;
				if (topicNotifBlocked)
				{
					MMAppContext.Instance.EventHandlers.EnableTopicEvents(blockedTopic);
				}
			}
			return success;
		}
		#endregion

		#region Query Item Methods

		/// <summary>
		/// Always false, so every query result topic is marked read.
		/// </summary>
		private bool isQueryItemUnread(QueryResultItem spQueryItem)
		{
			return false;
		}

		/// <summary>
		/// The result of syncSPQueryItems is not used; only an exception that escapes it makes this
		/// return false.
		/// </summary>
		private bool updateTopicsFromQueryResults()
		{
			Boolean success = true;
			Utils.DebugWriteLine("updateTopicsWithQueryResults");
			try
			{
				syncSPQueryItems(_spaiMapPart, _queryResultItems, _refreshContext.IsImport);

			}
			catch (System.Exception e)
			{
				// An exception here marks the update as failed.
				success = false;

				this.handleError(Properties.Resources.ErrMsg_UpdatingTopicsFromSP + "  " + e.Message, _spContext, true, false);
			}
			return success;
		}
		private bool syncSPQueryItems(Topic parentTopic, List<QueryResultItem> queryResultItems, bool import)
		{
			Boolean success = true;
			try
			{
				int itemCount = 0;

				string itemTopicPath = string.Empty;

				// itemCount counts the items handled before any fatal break; if the first item
				// fails fatally the count stays 0 and ContentSearchFoundItems is not set.
				foreach (QueryResultItem spItem in queryResultItems)
				{
					success = this.syncQueryItem(parentTopic, spItem, import, itemTopicPath);
					if (!success && _fatalError)
					{
						break;
					}
					++itemCount;
				}
				if (itemCount > 0)
				{
					_refreshContext.ContentSearchFoundItems = true;
				}
			}
			catch (Exception e)
			{
				this.handleError(Properties.Resources.ErrMsg_UpdatingTopicsFromSP + "  " + e.Message, _spContext, true, false);
				success = false;
			}
			return success;
		}

		/// <summary>
		/// Creates or updates the topic for a single query result item.
		/// </summary>
		private bool syncQueryItem(Topic parentTopic, QueryResultItem queryResultItem, bool import, string topicTemplatePath)
		{
			bool topicNotifBlocked = false;
			string blockedTopic = string.Empty;
			Topic itemTopic = null;
			Topic targetTopic;
			Topic spChangedItemTopic = null;
			// Every query result goes to the same group target, found with a null item; this runs
			// outside the try, so a failure here reaches syncSPQueryItems' catch.
			targetTopic = GroupingManager.GetTargetTopic(_spaiMapPart, _refreshContext.SyncGroupings, null, _spContext, _refreshContext.OriginalTopicSet);
			Utils.RemoveTableItem(_refreshContext.OriginalTopicSet, targetTopic.Guid);
			bool success = true;

			try
			{
				if (!import)
				{
					// In a refresh an existing topic is matched by the result's URL and moved if
					// it sits under a different target.
					itemTopic = MMUtils.FindTopicByValue(_spaiMapPart, queryResultItem.Url, MMHelpers.MMTopic.GetSPItemURL, true);
					if (itemTopic != null)
					{
						spChangedItemTopic = itemTopic.ParentTopic;
						if (spChangedItemTopic.Guid != targetTopic.Guid)
						{
							MMUtils.EnsureNotFlowchart(targetTopic);
							MMUtils.InsertTopicAsChild(targetTopic, itemTopic);
						}
						Utils.RemoveTableItem(_refreshContext.OriginalTopicSet, itemTopic.Guid);
					}
				}
				if (itemTopic == null)
				{
					itemTopic = MMUtils.AddTopic(targetTopic.AllSubTopics, topicTemplatePath);
				}

				blockedTopic = itemTopic.Guid;
				topicNotifBlocked = true;
				MMAppContext.Instance.EventHandlers.DisableTopicEvents(blockedTopic);

				MMHelpers.MMTopic.SetTopicTitle(itemTopic, queryResultItem.DisplayName);

				string extension;
				Utils.DebugWriteLine("List type is documents");
				// Adds a file-type image when an image file exists for the extension; a null
				// FileExtension throws and lands in the catch below.
				extension = queryResultItem.FileExtension.Trim();
				if (!string.IsNullOrEmpty(extension))
				{
					String imagePath = MMUtils.GetFileTypeImagePath(extension);
					if (!string.IsNullOrEmpty(imagePath) && File.Exists(imagePath))
					{
						itemTopic.CreateImage(imagePath);
					}
				}
				if (!Utils.IsBlank(queryResultItem.Url))
				{
					// Normalized through Uri; a URL that Uri rejects is linked exactly as given.
					String path = queryResultItem.Url;
					try
					{
						Uri uri = new Uri(path);
						path = uri.AbsoluteUri;
					}
					catch { }

					itemTopic.CreateHyperlink(path);
				}

				if (isQueryItemUnread(queryResultItem))
				{
					MMHelpers.MMTopic.MarkUnread(itemTopic);
				}
				else
				{
					MMHelpers.MMTopic.MarkRead(itemTopic);
				}
				// The result's URL is stored as an attribute on the topic.
				MMHelpers.MMTopic.SetTopicAttrVal(itemTopic, MMHelpers.MMTopic.TopicAttrs.ItemURL, queryResultItem.Url);
			}
			catch (System.Exception e)
			{
				// A cloned context carries this item's name into the error report without changing
				// the shared _spContext.
				SharePointContext itemContext = (SharePointContext)_spContext.Clone();
				if (queryResultItem != null)
				{
					itemContext.ItemName = queryResultItem.DisplayName;
				}
				handleError(Properties.Resources.ErrMsg_UpdatingTopicFromSP + "  " + e.Message, itemContext, true, false);
				success = false;
			}
			finally
			{
				ComUtilities.Release(spChangedItemTopic);
				ComUtilities.Release(itemTopic);
				if (targetTopic != null && targetTopic.Guid != parentTopic.Guid)
				{
					ComUtilities.Release(targetTopic);
				}
				if (topicNotifBlocked)
				{

					MMAppContext.Instance.EventHandlers.EnableTopicEvents(blockedTopic);
				}
			}
			return success;
		}


		#endregion
		/// <summary>
		/// Returns parentTopic unless grouping is on, in which case the group topic for the item is
		/// returned; if the grouping lookup throws, the error is reported and parentTopic is
		/// returned unchanged.
		/// </summary>
		private Topic getTargetTopic(Topic parentTopic, Boolean lookForGrouping, Item groupableItem)
		{
			Topic targetTopic = null;
			try
			{
				targetTopic = parentTopic;

				if (lookForGrouping)
				{
					targetTopic = GroupingManager.GetTargetTopic(parentTopic, _refreshContext.SyncGroupings, groupableItem, _spContext, _refreshContext.OriginalTopicSet);
				}

			}
			catch (System.Exception e)
			{
				handleError(Properties.Resources.ErrMsg_CreatingTopicGrouping + "  " + e.Message, _spContext, false, false);
			}
			return targetTopic;
		}

		/// <summary>
		/// Gives a folder item's topic its title, folder image, enabled states, hyperlink and
		/// control strip; any failure is reported as an item error and returns false.
		/// </summary>
		private bool updateSPFolderTopic(Topic aTopic, Item spItem)
		{
			bool success = true;
			try
			{
				MMHelpers.MMTopic.SetTopicTitle(aTopic, spItem.DisplayName);
				string path = MMUtils.GetFolderImagePath(spItem.FileExtension);
				if (!Utils.IsBlank(path) && File.Exists(path))
				{
					aTopic.CreateImage(path);
				}

				MMUtils.SetFolderTopicEnabledStates(aTopic);

				MMHelpers.MMTopic.SetTopicHyperlink(aTopic, spItem, _spListType);

				aTopic.AddControlStripType(MMHelpers.SPAIControlStrips.GetExternalSPControlStripUri());
			}
			catch (System.Exception e)
			{
				handleItemError(spItem, Properties.Resources.ErrMsg_UpdatingTopicFromSP + "  " + e.Message);
				success = false;
			}
			return success;
		}

		/// <summary>
		/// Nulls the field after release so that later calls skip it.
		/// </summary>
		private void disposeSpaiMapPart()
		{
			if (_spaiMapPart != null)
			{
				ComUtilities.Release(_spaiMapPart);
				_spaiMapPart = null;
			}
		}
	}
}
