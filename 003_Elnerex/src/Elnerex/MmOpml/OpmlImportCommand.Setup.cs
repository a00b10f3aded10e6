#region Namespaces
using System;
using Elnerex.MindManager.Interop;
#endregion

namespace Elnerex.MmOpml
{
    /// <summary>
    /// Creates the Import command in the host and hooks its events; Dispose removes it again.
    /// </summary>
    public partial class OpmlImportCommand
    {
        /// <summary>
        /// Creates the Import command and places it in the add-in's ribbon group.
        /// </summary>
        /// <param name="addIn">The connected add-in.</param>
        public OpmlImportCommand(OpmlAddIn addIn)
        {
            _addIn = addIn;
            _application = addIn.Application;
            _fileExtension = "opml";
            _internalName = "ImportOpml";
            _smallImageFilename = "ImportOpml16.png";
            _largeImageFilename = "ImportOpml32.png";

            _command = _application.Commands.Add(_addIn.ProgramId, _internalName);
            _command.Caption = MmOpml.ImportCaption;
            _command.ToolTip = MmOpml.ImportTooltip;
            _command.ImagePath = AddInUtilities.LocalizableImagePath(_smallImageFilename, _application.MindManagerLanguage);
            _command.LargeImagePath = AddInUtilities.LocalizableImagePath(_largeImageFilename, _application.MindManagerLanguage);
            ((ICommandEvents_Event)_command).Click += OnClick;
            ((ICommandEvents_Event)_command).UpdateState += OnUpdateState;
            OpmlExportCommand.GetRibbonGroup(_application).GroupControls.AddButton(_command);
        }

        /// <summary>
        /// Unhooks and deletes the Import command.
        /// </summary>
        public void Dispose()
        {
            if (_command != null)
            {
                ((ICommandEvents_Event)_command).Click -= OnClick;
                ((ICommandEvents_Event)_command).UpdateState -= OnUpdateState;
                _command.Delete();
                ComUtilities.Release(_command);
                _command = null;
                OpmlExportCommand.RemoveRibbonGroupIfEmpty(_application);
            }
        }
    }
}
