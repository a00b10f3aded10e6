/*
 * Creates the add-in's main SharePoint ribbon command and tears the add-in's commands down again.
 * initializeUICommands registers the command with the host, sets caption, tooltip and images,
 * hooks its state and update events, places it in a ribbon group and builds its drop-down. CleanUp
 * undoes this, deleting each UI command and then the main one. CleanUp unhooks the same two
 * handlers, so the two methods must change together.
 */
using Elnerex;
using Elnerex.MindManager.Interop;
using MMSharePointConnector.Properties;

namespace MMSharePointConnector
{
    internal partial class MMUICommands
    {
        /// <summary>
        /// Puts the SharePoint button into the map data group of the ribbon (or, when the host has no
        /// such group, into the add-in's queries group on the Home tab) and builds its drop-down.
        /// </summary>
        private void initializeUICommands()
        {
            Application app = MMAppContext.Instance.MMApp;
            string title = Resources.Cmd_Sharepoint_Documents_MainButton_Title;

            _mainSPDocumentListsCommand = app.Commands.Add(SPConnectorAddIn.AddInProgId, MMUtils.GetInternalCommandName(title));
            _mainSPDocumentListsCommand.Caption = title;
            _mainSPDocumentListsCommand.ToolTip = Resources.Cmd_Sharepoint_Documents_MainButton_ToolTip;
            string smallImage = MMUtils.GetCmdImagePath(title, false);
            string largeImage = MMUtils.GetCmdImagePath(title, true);
            // Each image is set only when its file exists, so a missing icon leaves that image
            // unset rather than pointing at an absent file.
            if (System.IO.File.Exists(smallImage))
                _mainSPDocumentListsCommand.ImagePath = smallImage;
            if (System.IO.File.Exists(largeImage))
                _mainSPDocumentListsCommand.LargeImagePath = largeImage;

            ICommandEvents_Event evt = (ICommandEvents_Event)_mainSPDocumentListsCommand;
            evt.UpdateState += _SPDocumentCommand_UpdateState;
            evt.UpdateCommand += _SPCommand_UpdateCommand;

            RibbonGroup ribbonGroup = app.Ribbon.FindGroup(MMUtils.RibbonTabUri)
                ?? app.Ribbon.Tabs[MmRibbonTab.mmRibbonTabHome].Groups.Add(ribbonQueriesGroupUri, Resources.RibbonGroupQueriesName);
            removeSpRibbonCommands(ribbonGroup);
            _mainSPDocumentListsDropdown = addButtonToRibbon(ribbonGroup);
        }

        /// <summary>Unhooks and removes every command the add-in made, the SharePoint button last.</summary>
        public void CleanUp()
        {
            foreach (MMUICommand command in _uiCommands)
            {
                command.MmCommand?.Delete();
                command.CleanUp();
            }
            _uiCommands.Clear();

            if (_mainSPDocumentListsCommand != null)
            {
                // Handlers are removed through the same COM event interface they were added on,
                // before the command is deleted and its COM reference released. The field is then
                // nulled so a second CleanUp skips this block.
                ICommandEvents_Event evt = (ICommandEvents_Event)_mainSPDocumentListsCommand;
                evt.UpdateState -= _SPDocumentCommand_UpdateState;
                evt.UpdateCommand -= _SPCommand_UpdateCommand;
                _mainSPDocumentListsCommand.Delete();
                _mainSPDocumentListsCommand.Release();
                _mainSPDocumentListsCommand = null;
            }
            _mainSPDocumentListsDropdown = null;
        }
    }
}
