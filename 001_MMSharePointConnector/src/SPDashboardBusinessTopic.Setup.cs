using System;
using Elnerex;
using Elnerex.MindManager.Interop;
using MMSharePointConnector.MMHelpers;

namespace MMSharePointConnector
{
	public partial class SPDashboardBusinessTopic
	{
		/// <summary>
		/// Registers the dashboard business type with its site connections property and hooks the
		/// host's refresh of a dashboard topic.
		/// </summary>
		public void Connect(Application app)
		{
			_busTypeRegistry = app.BusinessTypeRegistry;
			registerSPAIBusinessType();
			if (_spaiDashBizType == null)
				return;
			addCustomProperties();
			((IBusinessTypeEvents_Event)_spaiDashBizType).Refresh += m_SPConnectorType_Refresh;
			_command = app.Commands.Add(SPConnectorAddIn.AddInProgId, MMUtils.GetInternalCommandName(BusTopicUriQualifier));
			_command.Caption = Properties.Resources.DashboardMapPartEditCaption;
			var events = (ICommandEvents_Event)_command;
			events.Click += _command_Click;
			events.UpdateState += _command_UpdateState;
			events.UpdateCommand += _command_UpdateCommand;
		}

		public void Disconnect(Application app)
		{
			try
			{
				if (_spaiDashBizType != null)
				{
					((IBusinessTypeEvents_Event)_spaiDashBizType).Refresh -= m_SPConnectorType_Refresh;
					removeAllVariations();
					unregisterSPAIBusinessType();
				}
			}
			finally
			{
				_command?.Delete();
				ComUtilities.Release(_command);
				_command = null;
				ComUtilities.Release(_spaiDashBizType);
				_spaiDashBizType = null;
				_busTypeRegistry = null;
			}
		}

		/// <summary>
		/// Edits the dashboard's query in one undoable map transaction; a confirmed edit hands its site
		/// connections on to the map parts of the map.
		/// </summary>
		private void editMapPart(Topic topic)
		{
			if (topic == null)
				return;
			var edit = new SPAIEdit(topic.Guid, false);
			TransactionManager.Instance.PerformTransaction(MMUtils.GetMapIdentifierFromTopic(topic), edit.Execute,
				Properties.Resources.DashboardMapPartEditCaption, true);
			if (!edit.Cancelled)
				applySiteConnectionsToChildTopics(topic);
		}
	}
}
