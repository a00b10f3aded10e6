using System;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.Utilities;
using Elnerex;
using Elnerex.MindManager.Interop;
using MMTopic = MMSharePointConnector.MMHelpers.MMTopic;

namespace MMSharePointConnector
{
    /// <summary>
    /// This file wraps the command class into something more compatible, adding events and
    /// properties.  If we think we will be writing add-ins in the future, we should move
    /// this logic into the api eventually.
    /// </summary>
    internal class MMUICommand
	{
        /// <summary>
        /// Namespace URI for business-type core custom properties.
        /// </summary>
        public const string MMCoreCustomPropsBusTypeUri = "http://www.elnerex.com/MindManager/BusinessTypeCoreCustomProperties";    

        /// <summary>
        /// Signature of the method run when a command is clicked.
        /// </summary>
        public delegate void commandCallback();
        
		/// <summary>
		/// Decides which selection a command is enabled for. DoesContextFitCommandScope holds the
		/// rules; ReadTopics and UnreadTopics have no case there and fall back to the default
		/// state.
		/// </summary>
		public enum CommandScope
		{
			/// <summary>
			/// Not used
			/// </summary>
			None = 0,
			/// <summary>
			/// Behavior for edit commands that should not be enabled for spai map parts (core)
			/// </summary>
					SPAIMapParts,
			/// <summary>
			/// Behavior for commands only applicable to synced topics.  Disable command if the
			/// selected topic is not synced.
			/// </summary>
					SyncedTopics,
			/// <summary>
			/// Behavior for commands only applicable to site myjets.  Disable command if the
			/// selected topic is not a site myjet.
			/// </summary>
					SiteTopics,
			/// <summary>
			/// Behavior for commands only applicable to topics that follow a list.  Disable command 
			/// if the selected topic is not a list topic.
			/// </summary>
					ListTopics,
			/// <summary>
			/// Behavior for refresh command. Enables/disables command based on if topic is synced or follows a list. 
			/// </summary>
					ReadTopics,
			/// <summary>
			/// Behavior for refresh command.  Enables/disables command based on if topic is synced or follows a list.
			/// </summary>
					UnreadTopics,
			/// <summary>
			/// Behavior for commands that are valid for any topic that can display metadata information -- i.e.
			/// list myjet, org myjet, or site myjet.  Disable the command if the topic selection doesn't fit one
			/// of those categories. Added for SharePoint Connector 2.0 commands. (core)
			/// </summary>
					AllSPContainerTopics,
			/// <summary>
			/// Behavior for commands that are valid for any topic with SPC metadata.  Primarily used where a command 
			/// can do something valid for any of the types of SPC topics (site, list or map part)
			/// </summary>
					AllSPCTopics,
			/// <summary>
			/// Behavior for commands that should only be valid if the topic does NOT contain SharePoint metadata.
			/// </summary>
					AllNonSPCTopics,
			/// <summary>
			/// Behavior for commands that should only be valid if the topic does NOT contain Business Topic 
			/// metadata.  Since all SharePoint connector topics will contain business topic metadata, this 
			/// is also a check to determine if it is a local topic.
			/// </summary>
			AllNonBusinessTopics,
			/// <summary>
			/// Behavior for commands that will always be valid as long as a topic is selected -- i.e. it is
			/// not dependent on the type of topic selected.
			/// </summary>
			AllTopics,
			/// <summary>
			/// Behavior for commands that will always be valid as long as ANY object is selected (in particular useful 
			/// when clicking on a shape, like the formatting branch lines command)
			/// </summary>
			AllObject,
			/// <summary>
			/// Behavior for commands based on whether a MindManager map contains any spai map parts, despite whether the activeTopic is spai mappart, 
			/// synced topic, or has any other metadata or 
			/// no metadata...
			/// </summary>
			MapHasSPTopics,
			/// <summary>
			/// Behavior for commands that are always enabled, regardless of the selection; 
			/// full handling is done by the command code.
			/// </summary>
			Universal,
		}

        private ICommandEvents_ClickEventHandler m_Click;
        private ICommandEvents_UpdateStateEventHandler m_UpdateState;
        private ICommandEvents_UpdateCommandEventHandler m_UpdateCommand;

        private Command _mmCommand;
        private string _commandName;
        private string _internalCommandName;
        private CommandScope _cmdScope;
        private bool _useAllSelectedToDetermineState;

        /// <summary>
        /// Creates the host command (caption, tooltip, images), hooks its Click, UpdateState and
        /// UpdateCommand events, and puts it into the given controls (and dynamic menu).
        /// </summary>
        public MMUICommand(string internalCommandName, string commandName, string toolTipShort, string toolTipLong,
                           string accelerator, CommandScope scope, commandCallback callback, Controls ctrls,
                           MmDynamicMenu dynamicMenu)
        {
            _internalCommandName = internalCommandName;
            _commandName = commandName;
            _cmdScope = scope;

            _mmCommand = MMAppContext.Instance.MMApp.Commands.Add(SPConnectorAddIn.AddInProgId, internalCommandName);
            _mmCommand.Caption = commandName;
            _mmCommand.ToolTip = Utils.IsBlank(toolTipLong) ? toolTipShort : toolTipLong;

            ICommandEvents_Event evt = (ICommandEvents_Event)_mmCommand;
            m_Click = new ICommandEvents_ClickEventHandler(callback);
            evt.Click += m_Click;
            m_UpdateState = new ICommandEvents_UpdateStateEventHandler(cmd_UpdateState);
            evt.UpdateState += m_UpdateState;
            m_UpdateCommand = new ICommandEvents_UpdateCommandEventHandler(_mmCommand_UpdateCommand);
            evt.UpdateCommand += m_UpdateCommand;

            addToUI(ctrls, MMUtils.GetCmdImagePath(commandName, false), MMUtils.GetCmdImagePath(commandName, true), dynamicMenu);
        }

        public bool UseAllSelectedToDetermineState
        {
            get { return _useAllSelectedToDetermineState; }
            set { _useAllSelectedToDetermineState = value; }
        }

        public string InternalCommandName
        {
            get { return _internalCommandName; }
            set { _internalCommandName = value; }
        }

        public string CommandName
        {
            get { return _commandName; }
            set { _commandName = value; }
        }

        public Command MmCommand
        {
            get { return _mmCommand; }
            set { _mmCommand = value; }
        }

        /// <summary>
        /// Checks only the primary selected topic, passing true as the default state. That default
        /// only matters for scopes without an explicit case.
        /// </summary>
        private bool isSelectedTopicInCommandScope(bool defaultState)
        {
            bool isEnabled = defaultState;
            Topic topicSelected = MMUtils.GetSelectedTopic();
            try
            {
                isEnabled = DoesContextFitCommandScope(_cmdScope, topicSelected,
                                                       true);
            }
            finally
            {
                // The selected topic is released even when the scope check throws.
                topicSelected.Release();
            }

            return isEnabled;
        }

        /// <summary>
        /// Enabled if any selected topic fits the scope. The loop stops at the first match. If
        /// nothing matches, including when nothing is selected, the check is repeated with a null
        /// topic, so Universal, None and MapHasSPTopics can still enable the command.
        /// </summary>
        private bool areAnySelectedTopicsInCommandScope(bool defaultState)
        {
            bool isEnabled = defaultState;
            var topicsSelected = MMUtils.GetSelectedTopics();
            try
            {
                foreach (Topic selectedTopic in topicsSelected)
                {
                    isEnabled = DoesContextFitCommandScope(_cmdScope, selectedTopic,
                                                           defaultState);
                    if (isEnabled)
                        break;
                }
                if (!isEnabled)
                {
                    //Check if the document metadata scope matches
                    isEnabled = DoesContextFitCommandScope(_cmdScope, null, defaultState);
                }
            }
            finally
            {
                topicsSelected.ForEach(selTopic => selTopic.Release());
            }

            return isEnabled;
        }

        //Note: This function logic may seem unintuitive from boolean logic perspective but it's done that way to support multiselection 
        //      We want to enable the run button if at least of the topics selected is valid for the command
        public static bool DoesContextFitCommandScope(CommandScope cmdScope, Topic selectedTopic, bool defaultState)
        {
            bool fitsScope = false;
            if (selectedTopic == null && cmdScope != CommandScope.MapHasSPTopics)
            {
                //Universal command scope should always enable regardless
                //None meaning no check, always enable (when document is editable)
                if (cmdScope == CommandScope.Universal || cmdScope == CommandScope.None)
                    fitsScope = true;
                else
                    fitsScope = false;
            }
            else
            {
                //Check scope of active topic to see if command can be run
                switch (cmdScope)
                {
                    //Document scope
                    case CommandScope.MapHasSPTopics:
                        // The document reference is released after the check, even if the check
                        // throws.
                        Document activeDoc = MMAppContext.Instance.MMApp.ActiveDocument;
                        try
                        {
                            fitsScope = MMUtils.MapContainsSPMapParts(activeDoc);
                        }
                        finally
                        {
                            activeDoc.Release();
                        }
                        break;

                    //
                    //--------------Topic Scopes------------------------//
                    //

                    case CommandScope.AllTopics:
                        fitsScope = true;
                        break;
                    case CommandScope.AllSPCTopics:
                        fitsScope = selectedTopic.IsSynchronizedTopic() || selectedTopic.IsSPAIMapPart();
                        break;
                    case CommandScope.SyncedTopics:
                        fitsScope = selectedTopic.IsSynchronizedTopic();
                        break;
                    case CommandScope.SiteTopics:
                        fitsScope = selectedTopic.IsSiteTopic();
                        break;
                    case CommandScope.ListTopics:
                        fitsScope = selectedTopic.IsListTopic();
                        break;
                    case CommandScope.AllSPContainerTopics:
                        fitsScope = selectedTopic.IsSPContainerTopic();
                        break;
                    case CommandScope.SPAIMapParts:
                        fitsScope = selectedTopic.IsSPAIMapPart();
                        break;
                    case CommandScope.AllNonSPCTopics:
                        fitsScope = !(selectedTopic.IsSynchronizedTopic() || selectedTopic.IsSPAIMapPart());
                        break;
                    case CommandScope.AllNonBusinessTopics:
                        fitsScope = !selectedTopic.IsBusinessTopic();
                        break;
                    case CommandScope.AllObject:
                        fitsScope = true;
                        break;
                    case CommandScope.Universal:
                        fitsScope = true;
                        break;
                    case CommandScope.None:
                        fitsScope = true;
                        break;
                    // Reached for ReadTopics and UnreadTopics, which have no case above.
                    default:
                        fitsScope = defaultState;
                        break;
                }
            }

            return fitsScope;
        }

		/// <summary>
		/// Detaches each event handler that was attached, releases the COM command and clears the
		/// references, so a second call does nothing. Errors are logged instead of being thrown,
		/// which lets shutdown continue.
		/// </summary>
		public void CleanUp()
		{
			try
			{
				if (_mmCommand != null)
				{
					if (m_UpdateState != null)
					{
						ICommandEvents_Event evt = (ICommandEvents_Event)_mmCommand;
						evt.UpdateState -= m_UpdateState;
						m_UpdateState = null;
					}

					if (m_UpdateCommand != null)
					{
						ICommandEvents_Event evt = (ICommandEvents_Event)_mmCommand;
						evt.UpdateCommand -= m_UpdateCommand;
						m_UpdateCommand = null;
					}

					if (m_Click != null)
					{
						ICommandEvents_Event evt = (ICommandEvents_Event)_mmCommand;
						evt.Click -= m_Click;
						m_Click = null;
					}

					_mmCommand.Release();
					_mmCommand = null;
				}
			}
			catch (Exception ex)
			{
				string msg = "Unable to cleanup UI command";
				if (_mmCommand != null)
				{
					msg += " " + _mmCommand.Caption;
				}
				Logging.LogException(ex, msg);
			}
		}

        /// <summary>
        /// An image is assigned only if its path is non-blank and the file exists. A missing large
        /// image is not logged, but a missing small image is.
        /// </summary>
        private void addToUI(Controls ctrls, string smallImagePath, string largeImagePath, MmDynamicMenu dynamicMenu)
        {
            if (!Utils.IsBlank(largeImagePath) && System.IO.File.Exists(largeImagePath))
            {
                _mmCommand.LargeImagePath = largeImagePath;
            }
            if (!Utils.IsBlank(smallImagePath) && System.IO.File.Exists(smallImagePath))
            {
                _mmCommand.ImagePath = smallImagePath;
            }
            else
            {
                Logging.LogError("Unable to find command images");
            }

            // A null control collection leaves the command unplaced, but any dynamic menu is still
            // set.
            if (ctrls != null)
            {
                ctrls.AddButton(_mmCommand);
            }
            if (dynamicMenu != MmDynamicMenu.mmDynamicMenuNone)
            {
                _mmCommand.SetDynamicMenu(dynamicMenu, true);
            }
        }

        /// <summary>
        /// Checks in order: add-in disabled or product expired, then Universal scope (always
        /// enabled), then no active document or a read-only map, and only after that the selection
        /// scope. For example, a Universal command stays enabled on a read-only map.
        /// </summary>
        private void cmd_UpdateState(ref bool pEnabled, ref bool pChecked)
        {
            if (!MMAppContext.Instance.AddInEnabled || MMAppContext.Instance.MMApp.GetProductExpired())
            {
                pEnabled = false;
                return;
            }

            if (_cmdScope == CommandScope.Universal)
            {
                //No further checks (full handling done by command code)
                pEnabled = true;
                return;
            }

            //Check if command is on a topic that is valid
            Document activeDoc = MMAppContext.Instance.MMApp.ActiveDocument;

            if (activeDoc == null)
            {
                pEnabled = false;
                return;
            }

            if (!MMUtils.IsMapEditable(activeDoc))
            {
                pEnabled = false;
                return;
            }

            if (_useAllSelectedToDetermineState)
                pEnabled = areAnySelectedTopicsInCommandScope(false);
            else
                pEnabled = isSelectedTopicInCommandScope(false);
        }

        /// <summary>
        /// Dynamic-menu visibility follows the edition check every time the host asks for an
        /// update.
        /// </summary>
        private void _mmCommand_UpdateCommand()
        {
            //Disable the button in non-Enterprise editions of MindManager
            _mmCommand.VisibleInDynamicMenu =
                MMUtils.IsSPEnabledByEdition(MMAppContext.Instance.MMApp); 
        }
	}
}
