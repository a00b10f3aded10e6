using System;
using System.Web;
using MMSharePointConnector.MMHelpers;
using Elnerex;
using Elnerex.MindManager;
using Elnerex.MindManager.Interop;


namespace MMSharePointConnector
{
	/// <summary>
	/// This class registers and control behavior of business type and variations.
	/// </summary>
	public class SPLinkedBusinessTopic
	{
		private const string BusTopicUriQualifier = "//BusinessTopics//SPResult";
		private BusinessType _spaiLinkedBizType;
		private BusinessTypeRegistry _busTypeRegistry;
		private CustomPropertiesDefinition _custPropsDefinition;
		private DataContainerDefinition _dataContainerDefinition;
		private Command _commandDisconnectFromSP;
		private Command _commandGetErrorDetails;
		private BusinessTypeVariation _waitingVariation;
		private BusinessTypeVariation _busyVariation;
		private BusinessTypeVariation _cancelVariation;
		private BusinessTypeVariation _errorVariation;
		private BusinessTypeVariation _deletedVariation;
		private Control _disconnectButton;


		/// <summary>
		/// Called each time a document is opened, or another document becomes the "active" document.
		/// </summary>
		/// <param name="pDocument">The map hosting the business topic.</param>
		/// <param name="pTopic">The business topic the Refresh event is associated with.</param>
		private void _spResultType_Refresh(Document pDocument, Topic pTopic)
		{
			// While the add-in is disabled, refresh events are ignored entirely.
			if (!MMAppContext.Instance.AddInEnabled)
				return;

			try
			{
				if (TopicVariation.GetVariation(pTopic) != MMUtils.SPMapPartVariation.Deleted)
				{
					MMUtils.AddSpListsToRefreshSchemaList(pTopic);
					MMSharePointConnector.Commands.SyncManager.Instance.RefreshTopic(pTopic);
				}
			}
			catch (Exception ex)
			{
				UIMessaging.ShowEx(ex, MMSharePointConnector.Properties.Resources.ErrMsg_RefreshingSelected);
			}
		}


		/// <summary>
		/// Gets the URI of the business topic type.
		/// </summary>
		/// <returns>The URI value that should be used to register this business type.</returns>
		public static string GetSPAIResultBusinessTopicUri()
		{
			return MMUtils.BaseAddInUri + BusTopicUriQualifier;
		}

		/// <summary>
		/// Registers the business type of synchronized topics with its variations and hooks the host's
		/// refresh of such a topic.
		/// </summary>
		/// <param name="app">Elnerex Application object</param>
		public void Connect(Application app)
		{
			_busTypeRegistry = app.BusinessTypeRegistry;
			registerSPAIBusinessType();
			if (_spaiLinkedBizType == null)
				return;
			addCustomProperties();
			_waitingVariation = AddVariation(MMUtils.SPMapPartVariation.Waiting, MMSharePointConnector.Properties.Resources.VariationToolTip_Waiting);
			_busyVariation = AddVariation(MMUtils.SPMapPartVariation.Busy, MMSharePointConnector.Properties.Resources.VariationToolTip_Busy);
			_cancelVariation = AddVariation(MMUtils.SPMapPartVariation.Cancel, MMSharePointConnector.Properties.Resources.VariationToolTip_Cancelled);
			_errorVariation = AddVariation(MMUtils.SPMapPartVariation.Error, MMSharePointConnector.Properties.Resources.VariationResultToolTip_Error);
			_deletedVariation = AddVariation(MMUtils.SPMapPartVariation.Deleted, MMSharePointConnector.Properties.Resources.VariationToolTip_Deleted);
			((IBusinessTypeEvents_Event)_spaiLinkedBizType).Refresh += _spResultType_Refresh;
		}

		/// <summary>
		/// Unregisters the business type.
		/// </summary>
		/// <param name="app">Elnerex Application object</param>
		public void Disconnect(Application app)
		{
			try
			{
				this.unregisterBusinessType(app);
			}
			finally
			{
				ComUtilities.Release(this._commandDisconnectFromSP);
				this._commandDisconnectFromSP = null;

				ComUtilities.Release(this._disconnectButton);
				this._disconnectButton = null;

				ComUtilities.Release(this._spaiLinkedBizType);
				this._spaiLinkedBizType = null;

				ComUtilities.Release(this._commandGetErrorDetails);
				this._commandGetErrorDetails = null;

				ComUtilities.Release(this._custPropsDefinition);
				this._custPropsDefinition = null;

				ComUtilities.Release(this._dataContainerDefinition);
				this._dataContainerDefinition = null;

				ComUtilities.Release(this._busTypeRegistry);
				this._busTypeRegistry = null;

				ComUtilities.Release(this._busyVariation);
				this._busyVariation = null;

				ComUtilities.Release(this._deletedVariation);
				this._deletedVariation = null;

				ComUtilities.Release(this._waitingVariation);
				this._waitingVariation = null;

				ComUtilities.Release(this._errorVariation);
				this._errorVariation = null;

				ComUtilities.Release(this._cancelVariation);
				this._cancelVariation = null;
			}
		}

		#region Variations

		/// <summary>
		/// Adds a variation with its icon and tooltip to the linked business type and returns it;
		/// the caller owns the returned COM object.
		/// </summary>
		private BusinessTypeVariation AddVariation(MMUtils.SPMapPartVariation variation, string tooltip)
		{
			string iconPath = TopicVariation.GetSPAIMapPartIconPath(variation, false, true);
			BusinessTypeVariation variationCust = _spaiLinkedBizType.Variations.AddVariation(
				TopicVariation.GetVariationUri(SPLinkedBusinessTopic.GetSPAIResultBusinessTopicUri(), variation),
				iconPath);
			variationCust.ToolTip = tooltip;

			string largeIconPath = TopicVariation.GetSPAIMapPartIconPath(variation, false, true);
			// Both paths come from identical calls, so they are equal and this branch never runs
			// as written.
			if (largeIconPath != iconPath)
			{
				// If it returns a 'large' icon then we need to associate it otherwise the default icon will be blurry
				using (ComObjectWrapper<BusinessIcons> icons = ComUtilities.CreateComObjectWrapper(variationCust.BusinessIcons))
				{
					using (var icon = ComUtilities.CreateComObjectWrapper(icons.Item.AddIcon("SPDocuments", largeIconPath, tooltip)))
					{ 
					}
				}
			}

			return variationCust;
		}

		#endregion

		/// <summary>
		/// Event called when user right clicks on topic and the Disconnect menu item is about to display.
		/// </summary>
		/// <param name="pEnabled">true to show menu item enabled; false to show it disabled (but visible).</param>
		/// <param name="pChecked">true to show menu item checked in the associated command bars; false to show
		/// it unchecked.</param>
		private void _disconnectCommand_UpdateState(ref bool pEnabled, ref bool pChecked)
		{
			Topic aTopic = MMUtils.GetSelectedTopic();
			try
			{
				// Disabled when nothing is selected, when the map cannot be edited, or when the
				// topic is locked.
				pEnabled = (aTopic != null && MMUtils.IsMapEditable(aTopic) && !aTopic.IsLocked);
			}
			finally
			{
				ComUtilities.Release(aTopic);
			}
		}

		/// <summary>
		/// Event called when user performs the Disconnect menu item on the selected topic.
		/// </summary>
		private void _disconnectCommand_Click()
		{
			Topic aTopic = MMUtils.GetSelectedTopic();
			try
			{
				MMSharePointConnector.MMHelpers.MMTopic.DisconnectFromSP(aTopic);
			}
			finally 
			{
				ComUtilities.Release(aTopic);
			}
		}

		private void _command_UpdateState(ref bool pEnabled, ref bool pChecked)
		{
			pEnabled = true;
		}

		private void _command_UpdateCommand()
		{
		}

		private void _command_Click()
		{
			Topic topic = null;
			try
			{
				topic = MMUtils.GetSelectedTopic();
				MMUtils.SPMapPartVariation variation = TopicVariation.GetVariation(topic);

				// Busy and Waiting topics ignore the click; only Error topics show their stored
				// details, and only when those details are not blank.
				if (variation == MMUtils.SPMapPartVariation.Busy ||
					variation == MMUtils.SPMapPartVariation.Waiting)
				{
					//Do nothing
				}
				else if (variation == MMUtils.SPMapPartVariation.Error)
				{
					string errMsg = MMUtils.GetErrorDetailsForSelectedTopic();
					if (!Utils.IsBlank(errMsg))
						UIMessaging.ShowErrorMsg(errMsg);
				}
			}
			finally
			{
				ComUtilities.Release(topic);
			}
		}

		private void unregisterBusinessType(Application app)
		{
			try
			{
				app.BusinessTypeRegistry.UnRegisterBusinessType(
					SPLinkedBusinessTopic.GetSPAIResultBusinessTopicUri());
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
				_spaiLinkedBizType = _busTypeRegistry.RegisterBusinessType(GetSPAIResultBusinessTopicUri(), "");
			}
			catch (Exception ex)
			{
				// Same duplicate handling as the dashboard type: only a message containing the
				// text after position zero triggers unregister and re-register.
				if (ex.Message.IndexOf("Business type already registered") > 0)
				{
					_busTypeRegistry.UnRegisterBusinessType(GetSPAIResultBusinessTopicUri());
					_spaiLinkedBizType = _busTypeRegistry.RegisterBusinessType(GetSPAIResultBusinessTopicUri(), "");
				}
			}
		}
		private void addCustomProperties()
		{
		}
	}


}
