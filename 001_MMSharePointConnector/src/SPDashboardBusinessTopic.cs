/*
 * Handles the dashboard business topic type in the mind-map host. The host's refresh of such a
 * topic raises TopicRefreshed with the map identifier, topic guid and title, then releases the COM
 * objects passed in. Registration uses the base add-in URI plus a qualifier. If the registry
 * reports the type is already registered, it unregisters it and registers once more. A multi-line
 * text property for site connections is then added, and each variation kind is mapped to an icon
 * path. The edit command edits the selected topic, and SPAIEdit looks its topic up by guid in a
 * given document.
 */
using O365Comm;
using O365Comm.REST;
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Elnerex;
using Elnerex.MindManager;
using Elnerex.MindManager.Interop;


namespace MMSharePointConnector
{
	public partial class SPDashboardBusinessTopic
	{
		public SPDashboardBusinessTopic()
		{
		}
		/// <summary>
		/// Raised only from the refresh handler. Subscribers receive the map identifier, the topic
		/// guid and the topic title.
		/// </summary>
		public event TopicRefreshedEventHandler TopicRefreshed;
		public delegate void TopicRefreshedEventHandler(string mapIdentifier, string topicGuid, string topicTitle);

		/// <summary>
		/// Appended to MMUtils.BaseAddInUri to form the URI used for registration, unregistration
		/// and lookups.
		/// </summary>
		public const string BusTopicUriQualifier = "//BusinessTopics//DashBoard";
		private BusinessType _spaiDashBizType;
		private BusinessTypeRegistry _busTypeRegistry;
		private CustomPropertiesDefinition _custPropsDefinition;
		private DataContainerDefinition _dataContainerDefinition;
		private Command _command;
		
		/// <summary>
		/// The document and topic are released in finally even when a subscriber throws, so neither
		/// may be kept or used after this handler returns.
		/// </summary>
		private void m_SPConnectorType_Refresh(Document pDocument, Topic pTopic)
		{
			try
			{
				fireTopicRefreshed(pTopic);
			}
			finally
			{
				ComUtilities.Release(pDocument);
				ComUtilities.Release(pTopic);
			}
		}

		/// <summary>
		/// Reads the connections and include-subsites flag from the dashboard topic. It then writes
		/// both to each map part whose guid GetSPAIMapPartGuids returns for the same document. The
		/// document wrapper is released when the using block ends.
		/// </summary>
		private void applySiteConnectionsToChildTopics(Topic dashTopic)
		{
			SiteConnections.SPSiteConnections storedConnectedSites = MMUtils.GetSPConnections(dashTopic);
			bool storedIncludeSubSites = MMUtils.GetIncludeSubSites(dashTopic);

			using (ComObjectWrapper<Document> docWrap = ComUtilities.CreateComObjectWrapper(dashTopic.Document))
			{
				List<string> spMapPartGuids = MMUtils.GetSPAIMapPartGuids(docWrap.Item);
				MMUtils.UpdateStoredConnections(docWrap.Item, spMapPartGuids, storedConnectedSites);
				MMUtils.UpdateIncludeSubSites(docWrap.Item, spMapPartGuids, storedIncludeSubSites);
			}
		}

		public enum DashboardTopicVariation
		{
			None,
			Normal,
			Cancel,
			Error,
			Waiting,
			Busy
		}

		public enum DashboardPart
		{
			MyTasks,
			MyIssues,
			ThisWeek,
			ThisMonth
		}

		/// <summary>
		/// Stores only the topic guid and resolves the topic in the document passed to Execute, so
		/// no COM topic is held between creation and execution.
		/// </summary>
		class SPAIEdit
		{
			public SPAIEdit(string topicGuid, bool isFirstEdit)
			{
				_topicGuid = topicGuid;
				_isFirstEdit = isFirstEdit;
			}

			private bool _isFirstEdit;
			private string _topicGuid = "";
			private bool _cancelled;
			public bool Cancelled
			{
				get { return _cancelled; }
			}
			public void Execute(IDocument doc)
			{
				Topic aTopic = null;
				string topicTitle = string.Empty;
				try
				{
					aTopic = MMUtils.FindTopicByGuid(doc, _topicGuid);
					topicTitle = MMSharePointConnector.MMHelpers.MMTopic.GetTopicTitle(aTopic);
					bool editResult = MMUtils.EditSPAIMapPart(aTopic, _isFirstEdit);
					// Cancelled becomes true when the edit returns false. If an exception is
					// thrown first, it keeps its previous value.
					_cancelled = !editResult;
				}
				catch (Exception ex)
				{
					// topicTitle is still empty here if the lookup or the title read failed.
					UIMessaging.ShowErrorMsg(Utils.StringFormat(Properties.Resources.ErrMsg_EditMapPart, topicTitle, ex.Message));
				}
				finally
				{
					ComUtilities.Release(aTopic);
				}
			}
		}

		/// <summary>
		/// The command is always enabled, whatever is selected.
		/// </summary>
		void _command_UpdateState(ref bool pEnabled, ref bool pChecked)
		{
			pEnabled = true;
		}

		void _command_UpdateCommand()
		{
		}

		void _command_Click()
		{
			Topic topic = MMUtils.GetSelectedTopic();
			try
			{
				editMapPart(topic);
			}
			finally
			{
				// The selected topic is released even if the edit throws.
				ComUtilities.Release(topic);
			}
		}

		public static string GetSPAIDashBusinessTopicUri()
		{
			return MMUtils.BaseAddInUri + BusTopicUriQualifier;
		}

		private void fireTopicRefreshed(Topic aTopic)
		{
			// With no subscribers, nothing is raised and the topic is not read.
			if (TopicRefreshed != null)
			{
				TopicRefreshed(MMUtils.GetMapIdentifierFromTopic(aTopic), aTopic.Guid, MMSharePointConnector.MMHelpers.MMTopic.GetTopicTitle(aTopic));
			}
		}

		private void removeAllVariations()
		{
			try
			{
				// Failures are logged under the unregistering message and not rethrown.
				_spaiDashBizType.Variations.RemoveAll();
			}
			catch (Exception ex)
			{
				Logging.LogException(ex, "Unregistering business topic");
			}
		}

		private void unregisterSPAIBusinessType()
		{
			try
			{
				// Uses the application's registry from MMAppContext, not the cached
				// _busTypeRegistry.
				MMSharePointConnector.MMAppContext.Instance.MMApp.BusinessTypeRegistry.UnRegisterBusinessType(
					SPDashboardBusinessTopic.GetSPAIDashBusinessTopicUri());
			}
			catch (Exception ex)
			{
				Logging.LogException(ex, "Unregistering business topic");
			}
		}

		private void registerSPAIBusinessType()
		{
			try
			{
				_spaiDashBizType = _busTypeRegistry.RegisterBusinessType(GetSPAIDashBusinessTopicUri(), "");
			}
			catch (Exception ex)
			{
				// Only this message triggers one unregister and retry. Any other failure leaves
				// _spaiDashBizType as it was.
				if (ex.Message.IndexOf("Business type already registered") > 0)
				{
					_busTypeRegistry.UnRegisterBusinessType(GetSPAIDashBusinessTopicUri());
					_spaiDashBizType = _busTypeRegistry.RegisterBusinessType(GetSPAIDashBusinessTopicUri(), "");
				}
			}
		}
		private void addCustomProperties()
		{
			CustomPropertiesDefinition custPropDef = null;
			try
			{
				// Needs a registered _spaiDashBizType, so this runs after registerSPAIBusinessType
				// has succeeded.
				custPropDef = _spaiDashBizType.DataContainerDefinition.CustomPropertiesDefinition;

				// The sites from which the user can choose topics
				CustomPropertyDefinition siteConnectionsProp =
					custPropDef.CustomPropertyDefinitionCollection.AddCustomPropertyDefinition("SPSiteConnections", Properties.Resources.MapPart_PropertyNameSC);
				siteConnectionsProp.Format.FormatType = MmCustomPropertyFormatType.mmCustomPropertyFormatTypeMultiLineText;
				siteConnectionsProp.ReadOnly = false;
				siteConnectionsProp.Basic = true;
			}
			finally
			{
				// Only the definitions collection is released here. The field is cleared so the
				// released object is not used again.
				ComUtilities.Release(custPropDef);
				custPropDef = null;
			}
		}
		/// <summary>
		/// Normal, Busy, Waiting and Cancel share the dashboard icon, and Error uses the
		/// disconnected icon. None and any other value return the resource directory path with no
		/// file name appended.
		/// </summary>
		private static string getSPAIDashboardIconPath(DashboardTopicVariation variationType)
		{
			string path = MMUtils.GetPath(MMUtils.SPAIDirectory.AppResources, false);

			switch (variationType)
			{
				case (DashboardTopicVariation.Normal):
					{
						path = path + "SP_AddIn_Dashboard_16.png";
						break;
					}
				case (DashboardTopicVariation.Error):
					{
						path = path + "SP_AddIn_Disconnected_16.png";
						break;
					}
				case (DashboardTopicVariation.Busy):
					{
						path = path + "SP_AddIn_Dashboard_16.png";
						break;
					}
				case (DashboardTopicVariation.Waiting):
					{
						path = path + "SP_AddIn_Dashboard_16.png";
						break;
					}
				case (DashboardTopicVariation.Cancel):
					{
						path = path + "SP_AddIn_Dashboard_16.png";
						break;
					}
				default:
					{
						break;
					}
			}

			return path;
		}
	}
}
