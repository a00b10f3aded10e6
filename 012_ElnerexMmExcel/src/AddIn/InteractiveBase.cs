using System;

using Elnerex.MindManager.Interop;
using Elnerex.MmExcel.Properties;
using Application = Elnerex.MindManager.Interop.Application;

namespace Elnerex.MmExcel.AddIn
{
    /// <summary>
    /// Base of the add-in's user-facing parts: each creates its commands in the host's Excel group
    /// of the Export tab and removes them again on Dispose.
    /// </summary>
    internal abstract class InteractiveBase : IDisposable
    {
        private const string c_ribbonGroupUri = "http://www.elnerex.com/MindManager/Ribbon/2007/ExcelGroup";

        protected InteractiveBase(Application application)
        {
            Application = application;
        }

        protected Application Application { get; private set; }

        public virtual void Dispose()
        {
            RibbonGroups groups = Application?.Ribbon.Tabs[MmRibbonTab.mmRibbonTabExport]?.Groups;
            RibbonGroup group = groups?.Find(c_ribbonGroupUri);
            if (group != null && group.GroupControls.Count == 0)
            {
                groups.Remove(group);
            }
            Application = null;
        }

        /// <summary>
        /// Creates a command with its button in the add-in's ribbon group; Click and UpdateState are
        /// hooked here and unhooked by DeleteCommand.
        /// </summary>
        protected Command CreateCommand(string name, string caption, ICommandEvents_ClickEventHandler onClick,
                                        ICommandEvents_UpdateStateEventHandler onUpdateState)
        {
            Command command = Application.Commands.Add(AddIn.ProgId, name);
            command.Caption = caption;
            command.ToolTip = caption;
            ((ICommandEvents_Event)command).Click += onClick;
            ((ICommandEvents_Event)command).UpdateState += onUpdateState;
            Application.Ribbon.Tabs[MmRibbonTab.mmRibbonTabExport].Groups.Add(c_ribbonGroupUri, Resources.ExcelDisplayName)
                .GroupControls.AddButton(command);
            return command;
        }

        protected static void DeleteCommand(Command command, ICommandEvents_ClickEventHandler onClick,
                                            ICommandEvents_UpdateStateEventHandler onUpdateState)
        {
            ((ICommandEvents_Event)command).Click -= onClick;
            ((ICommandEvents_Event)command).UpdateState -= onUpdateState;
            command.Delete();
            ComUtilities.Release(command);
        }

        /// <summary>
        /// Asks the host's file dialog for a file of the given filter; empty when cancelled.
        /// </summary>
        protected string ShowFileDialog(MmFileDialogType type, string title, string filterName, string filterExtensions)
        {
            FileDialog dialog = Application.GetFileDialog(type);
            while (dialog.Filters.Count > 0)
            {
                dialog.Filters.Delete(1);
            }
            dialog.Filters.Add(filterName, filterExtensions);
            dialog.Title = title;
            return dialog.Show() != 0 ? dialog.Item : string.Empty;
        }
    }
}
