#region Namespaces
using System;
using Elnerex.MindManager.Interop;
using Application = Elnerex.MindManager.Interop.Application;
#endregion

namespace Elnerex.MmOpml
{
    /// <summary>
    /// Creates the Export and Send commands in the host and hooks their events; Dispose removes them again.
    /// </summary>
    public partial class OpmlExportCommand
    {
        /// <summary>
        /// The add-in's ribbon group on the host's Export tab.
        /// </summary>
        private const string RibbonGroupUri = "http://www.elnerex.com/MindManager/Ribbon/2007/OpmlGroup";

        /// <summary>
        /// Creates the Export command (ribbon) and the Send command (Send To menu).
        /// </summary>
        /// <param name="addIn">The connected add-in.</param>
        public OpmlExportCommand(OpmlAddIn addIn)
        {
            _addIn = addIn;
            _application = addIn.Application;
            _fileExtension = "opml";
            _internalNameExport = "ExportOpml";
            _internalNameSend = "SendToOpml";
            _smallImageFilename = "ExportOpml16.png";
            _largeImageFilename = "ExportOpml32.png";
            // The host install registers its OPML stylesheet under this key (see FindXslPath).
            _xslRegistryLocation = @"Export\OPML";
            _xslRegistryFileValue = "XslFile";
            _xslRegistryFolderValue = "XslFolder";

            _exportCommand = CreateCommand(_internalNameExport, MmOpml.ExportCaption, MmOpml.ExportTooltip);
            ((ICommandEvents_Event)_exportCommand).Click += OnExportClick;
            GetRibbonGroup(_application).GroupControls.AddButton(_exportCommand);

            _sendCommand = CreateCommand(_internalNameSend, MmOpml.SendCaption, MmOpml.SendCaption);
            ((ICommandEvents_Event)_sendCommand).Click += OnSendClick;
            _sendCommand.SetDynamicMenu(MmDynamicMenu.mmDynamicMenuSendTo);
        }

        private Command CreateCommand(string internalName, string caption, string toolTip)
        {
            Command command = _application.Commands.Add(_addIn.ProgramId, internalName);
            command.Caption = caption;
            command.ToolTip = toolTip;
            command.ImagePath = AddInUtilities.LocalizableImagePath(_smallImageFilename, _application.MindManagerLanguage);
            command.LargeImagePath = AddInUtilities.LocalizableImagePath(_largeImageFilename, _application.MindManagerLanguage);
            ((ICommandEvents_Event)command).UpdateState += OnUpdateState;
            return command;
        }

        /// <summary>
        /// Unhooks and deletes the Export and Send commands.
        /// </summary>
        public void Dispose()
        {
            if (_exportCommand != null)
            {
                ((ICommandEvents_Event)_exportCommand).Click -= OnExportClick;
                DeleteCommand(_exportCommand);
                _exportCommand = null;
            }
            if (_sendCommand != null)
            {
                ((ICommandEvents_Event)_sendCommand).Click -= OnSendClick;
                DeleteCommand(_sendCommand);
                _sendCommand = null;
            }
            RemoveRibbonGroupIfEmpty(_application);
        }

        private void DeleteCommand(Command command)
        {
            ((ICommandEvents_Event)command).UpdateState -= OnUpdateState;
            command.Delete();
            ComUtilities.Release(command);
        }

        /// <summary>
        /// Gets (or adds) the add-in's ribbon group that holds the Import and Export buttons.
        /// </summary>
        internal static RibbonGroup GetRibbonGroup(Application application)
        {
            return application.Ribbon.Tabs[MmRibbonTab.mmRibbonTabExport].Groups.Add(RibbonGroupUri, "OPML");
        }

        /// <summary>
        /// Removes the add-in's ribbon group once its last button is gone.
        /// </summary>
        internal static void RemoveRibbonGroupIfEmpty(Application application)
        {
            RibbonGroups groups = application.Ribbon.Tabs[MmRibbonTab.mmRibbonTabExport].Groups;
            RibbonGroup group = groups.Find(RibbonGroupUri);
            if (group != null && group.GroupControls.Count == 0)
            {
                groups.Remove(group);
            }
        }
    }
}
