/*
 * Sets and reads the variation of a connector map part's business topic: normal, busy, waiting,
 * error, cancelled or deleted. A variation is stored as a URI made of the base add-in URI, the
 * topic's business type URI and a qualifier suffix, and is read back by rebuilding those URIs and
 * comparing; Normal and None are stored as an empty URI. setTopicVariation writes that URI and,
 * for normal and failure states, an icon qualifier that depends on whether the map part belongs to
 * a document library. RevertVariations resets to Normal only the topics whose guid is in a shared
 * static set. GetSPAIMapPartIconPath picks an icon file for a state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Elnerex;
using Elnerex.RemoteData;
using Elnerex.MindManager.Interop;
using MMSharePointConnector.Data;
using O365Comm;
using static O365Comm.Connectors.List;
using O365Comm.Connectors;

namespace MMSharePointConnector.MMHelpers {
	internal partial class TopicVariation {
		/// <summary>
		/// Suffixes appended to the business type URI; Busy and Waiting are read back by exact
		/// match, the other three by containment.
		/// </summary>
		public const string BusTopicBusyQualifier = "//SPConnectorBusy";
		public const string BusTopicWaitingQualifier = "//SPConnectorWaiting";
		public const string BusTopicBrokenQualifier = "//SPConnectorError";
		public const string BusTopicCancelledQualifier = "//SPConnectorCancelled";
		public const string BusTopicDeletedQualifier = "//SPDeleted";

		/// <summary>
		/// Icon qualifiers; the empty one selects the standard icon and SPDocuments the
		/// document-library icon.
		/// </summary>
		public const string BusTopicStandardIconQualifier = "";
		public const string BusTopicDocumentsListIconQualifier = "SPDocuments";

		/// <summary>
		/// A guid that matches no topic leaves the result true; only an exception, logged here, or
		/// the delegated call can make it false. The looked-up topic is released in the finally
		/// block.
		/// </summary>
		public static bool SetVariation(string mapIdentifier, string topicGuid, MMUtils.SPMapPartVariation variation,
			bool useTransaction = true)
		{
			bool result = true;
			Topic topic = null;
			try
			{
				topic = MMUtils.FindTopicByGuid(mapIdentifier, topicGuid);
				if (topic != null)
					result = SetVariation(topic, variation, string.Empty, useTransaction, false);
			}
			catch (Exception ex)
			{
				Logging.LogException(ex, "Error setting topic variation");
				result = false;
			}
			finally
			{
				ComUtilities.Release(topic);
			}

			return result;
		}

		/// <summary>
		/// Uses the same defaults as the lookup overload when that overload is called with default
		/// arguments.
		/// </summary>
		public static bool SetVariation(Topic aTopic, MMUtils.SPMapPartVariation variation)
		{
			return SetVariation(aTopic, variation, string.Empty, true, false);
		}

		/// <summary>
		/// Floating topics are checked only at their own level; only the central topic's subtree is
		/// walked recursively.
		/// </summary>
		public static void RevertVariations(IDocument map)
		{
			if (map != null)
			{
				// Revert floating topics
				foreach (Topic item in map.AllFloatingTopics)
				{
					if (sTopicVariationsChanged.Contains(item.Guid))
						SetVariation(item, MMUtils.SPMapPartVariation.Normal, string.Empty, false, true);
				}

				// Recursively report on the central topic
				RevertVariations(map.CentralTopic);
			}
		}

		public static void RevertVariations(Topic topic)
		{
			if (topic != null)
			{
				if (sTopicVariationsChanged.Contains(topic.Guid))
					SetVariation(topic, MMUtils.SPMapPartVariation.Normal, string.Empty, false, true);

				foreach (Topic item in topic.SubTopics[false])
				{
					RevertVariations(item);
				}
			}
		}

		public static MMUtils.SPMapPartVariation GetVariation(Topic aTopic)
		{
			return SPConnectorBusinessTopic.GetTopicVariation(aTopic);
		}

		/// <summary>
		/// Get the path to an Add-In map part icon
		/// </summary>
		/// <param name="variationType">Map part variation type</param>
		/// <param name="isQuery">true when the map part is a SharePoint Query folder</param>
		/// <returns>The path to the requested map part icon</returns>
		public static string GetSPAIMapPartIconPath(MMUtils.SPMapPartVariation variationType, bool isQuery, bool isDocumentsList)
		{
			// File names are appended to this directory path with no separator added. Normal,
			// Error and Cancel depend on both flags, Busy and Waiting share one icon, and Deleted
			// ignores isQuery. None returns the directory path alone. Example: Error for a
			// document library that is not a query gives SP_AddIn_Disconnected_32.png.
			string path = MMUtils.GetPath(MMUtils.SPAIDirectory.AppResources, false);
			switch (variationType)
			{
				case MMUtils.SPMapPartVariation.Normal:
					path += isDocumentsList ? (isQuery ? "SP_AddIn_Query.png" : "SP_AddIn_Sharepoint_32.png") : (isQuery ? "MS_AddIn_Query.png" : "SP_AddIn_MicrosoftLists_32.png");
					break;
				case MMUtils.SPMapPartVariation.Cancel:
				case MMUtils.SPMapPartVariation.Error:
					path += isDocumentsList ? (isQuery ? "SP_AddIn_Disconnected_Query_32.png" : "SP_AddIn_Disconnected_32.png") : (isQuery ? "MS_AddIn_Disconnected_Query.png" : "MS_AddIn_Disconnected.png");
					break;
				case MMUtils.SPMapPartVariation.Waiting:
				case MMUtils.SPMapPartVariation.Busy:
					path += "BusTopicBusy.png";
					break;
				case MMUtils.SPMapPartVariation.Deleted:
					path += isDocumentsList ? "SP_AddIn_Deleted_32.png" : "MS_AddIn_Deleted.png";
					break;
			}
			return path;
		}

		/// <summary>
		/// Example: Busy with business type URI X gives BaseAddInUri + X + "//SPConnectorBusy";
		/// Normal, None and any unlisted value give an empty string, which clears the variation.
		/// </summary>
		public static string GetVariationUri(string busTopicUri, MMUtils.SPMapPartVariation state)
		{
			string busTopicQualifier = string.Empty;
			switch (state)
			{
				case MMUtils.SPMapPartVariation.Busy:
					busTopicQualifier = MMUtils.BaseAddInUri + busTopicUri + BusTopicBusyQualifier;
					break;
				case MMUtils.SPMapPartVariation.Waiting:
					busTopicQualifier = MMUtils.BaseAddInUri + busTopicUri + BusTopicWaitingQualifier;
					break;
				case MMUtils.SPMapPartVariation.Normal:
				case MMUtils.SPMapPartVariation.None:
					busTopicQualifier = string.Empty;
					break;
				case MMUtils.SPMapPartVariation.Error:
					busTopicQualifier = MMUtils.BaseAddInUri + busTopicUri + BusTopicBrokenQualifier;
					break;
				case MMUtils.SPMapPartVariation.Cancel:
					busTopicQualifier = MMUtils.BaseAddInUri + busTopicUri + BusTopicCancelledQualifier;
					break;
				case MMUtils.SPMapPartVariation.Deleted:
					busTopicQualifier = MMUtils.BaseAddInUri + busTopicUri + BusTopicDeletedQualifier;
					break;
				default:
					break;
			}

			return busTopicQualifier;
		}

		/// <summary>
		/// Anything unmatched, including an empty URI, is Normal. variationUri must not be null:
		/// the equality tests accept null but Contains is then called on it.
		/// </summary>
		public static MMUtils.SPMapPartVariation GetVariationFromUri(string busTopicUriQualifier, string variationUri)
		{
			MMUtils.SPMapPartVariation variation = MMUtils.SPMapPartVariation.Normal;
			if (variationUri == GetVariationUri(busTopicUriQualifier, MMUtils.SPMapPartVariation.Busy))
			{
				variation = MMUtils.SPMapPartVariation.Busy;
			}
			else if (variationUri == GetVariationUri(busTopicUriQualifier, MMUtils.SPMapPartVariation.Waiting))
			{
				variation = MMUtils.SPMapPartVariation.Waiting;
			}
			else if (variationUri.Contains(GetVariationUri(busTopicUriQualifier, MMUtils.SPMapPartVariation.Error)))
			{
				variation = MMUtils.SPMapPartVariation.Error;
			}
			else if (variationUri.Contains(GetVariationUri(busTopicUriQualifier, MMUtils.SPMapPartVariation.Cancel)))
			{
				variation = MMUtils.SPMapPartVariation.Cancel;
			}
			else if (variationUri.Contains(GetVariationUri(busTopicUriQualifier, MMUtils.SPMapPartVariation.Deleted)))
			{
				variation = MMUtils.SPMapPartVariation.Deleted;
			}

			return variation;
		}

		/// <summary>
		/// Guids of topics that RevertVariations resets to Normal.
		/// </summary>
		private static HashSet<string> sTopicVariationsChanged = [];

		/// <summary>
		/// Writes only when the map allows editing at view permission or force is set. Normal sets
		/// AlternativeIconUri; Error, Cancel and Deleted set AlternativeVariationIconUri; Busy and
		/// Waiting change only the variation URI. Exceptions are logged and not rethrown.
		/// </summary>
		private static void setTopicVariation(Topic aTopic, MMUtils.SPMapPartVariation variation, string variationText, bool force = false)
		{
			if (MMUtils.IsMapEditableFor(aTopic, MmContributorPermissions.mmContributorPermissionsView) || force)
			{
				try
				{
					using(var wrapper = ComUtilities.CreateComObjectWrapper(aTopic.BusinessTopic))
					{
						Logging.Log("Setting topic variation to " + variation.ToString());
						// Built from the topic's own business type URI, so GetVariationFromUri can
						// decode it with that same URI.
						string variationUri = GetVariationUri(wrapper.Item.BusinessTypeUri, variation);

						wrapper.Item.BusinessTypeVariationUri = variationUri;

						switch (variation)
						{
							case MMUtils.SPMapPartVariation.Normal:
								wrapper.Item.AlternativeIconUri = IsDocumentsListTopic(aTopic) ? BusTopicDocumentsListIconQualifier : BusTopicStandardIconQualifier;
								break;
							case MMUtils.SPMapPartVariation.Cancel:
							case MMUtils.SPMapPartVariation.Error:
							case MMUtils.SPMapPartVariation.Deleted:
								wrapper.Item.AlternativeVariationIconUri = IsDocumentsListTopic(aTopic) ? BusTopicDocumentsListIconQualifier : BusTopicStandardIconQualifier;
								break;
							default:
								break;
						}
					}
				}
				catch (Exception ex)
				{
					Logging.LogException(ex, "Error setting topic variation");
				}
			}
		}

		/// <summary>
		/// Uses the topic's own sync definition when it is a map part, otherwise that of its
		/// nearest parent map part; only with no such part does it fall back to the topic's list
		/// type. A missing sync definition or an exception gives false. Example: filter All with
		/// object types DocumentLibrary and another list type gives false.
		/// </summary>
		private static bool IsDocumentsListTopic(Topic topic)
		{
			bool result = false;
			bool isQuery = MMTopic.IsSPAIMapPart(topic);
			var folder = isQuery ? topic : MMUtils.GetParentSPAIMapPart(topic);

			if (folder != null)
			{
				try
				{
					SyncDefinition syncDef = MMUtils.GetSyncDefinition(folder, false);
					if (syncDef != null)
					{
						switch (syncDef.QueryFilterType)
						{
							case MMSharePointConnector.UI_Components.View_Models.QueryFilterType.All:
								// NOTE: ...currently sigh, GUI control for Document Library selector leaves this in a state where
								// even when only "All" is checked it retains the other object types making them selected in addition to ...ALL.
								result = syncDef.ObjectTypes.Any() && syncDef.ObjectTypes.All(t => t == ListTypes.DocumentLibrary);
								break;
							case MMSharePointConnector.UI_Components.View_Models.QueryFilterType.Documents:
								result = true;
								break;
							default:
								break;
						}
					}
				}
				catch (Exception ex)
				{
					Logging.LogException(ex, nameof(IsDocumentsListTopic));
				}
				finally
				{
					// Only a parent fetched here is released; the caller's topic is left alone.
					if (!isQuery)
						ComUtilities.Release(folder);
				}
			}
			else
			{
				result = MMTopic.GetListType(topic) == ListTypes.DocumentLibrary;
			}

			return result;
		}
	}
}
