/*
 * Creates the add-in's host commands and owns them until Dispose. Initalize must run before the
 * viewer hooks its handlers, because each Command property stays null until then. Every command
 * goes through CreateCommand, so Dispose can find, delete and release all of them from one list.
 * Dispose then removes the ribbon group. The auto-view properties read the user settings, and
 * their setters save right away.
 */
using System;
using System.Collections.Generic;
using Elnerex.MindManager.Interop;
using Settings = Mm8Browser.Properties.Settings;

namespace MindManagerViewer
{
    /// <summary>
    /// The viewer's commands: the two auto-view toggles in a group on the host's View tab, and the
    /// link menu entries that open a hyperlink in or outside the pane, or an attachment outside it.
    /// The toggles' states are kept in the user settings.
    /// </summary>
    public class RibbonBarManager : IDisposable
    {
        internal const string ProgId = "Elnerex.Mm8Browser.AddIn";
        private const string GroupUri = "http://www.elnerex.com/MindManager/Ribbon/2007/BrowserGroup";
        /// <summary>How many attachments of one topic get an "open externally" menu entry.</summary>
        private const int AttachmentCommandCount = 10;

        private ApplicationHelper _appHelper;
        private RibbonGroup _group;
        /// <summary>
        /// Every command CreateCommand made, including the attachment entries, so that Dispose
        /// deletes each one once.
        /// </summary>
        private readonly List<Command> _commands = new List<Command>();

        public RibbonBarManager(ApplicationHelper appHelper)
        {
            _appHelper = appHelper;
        }

        public Command CommandAutoViewHyperLinks { get; private set; }
        public Command CommandAutoViewAttachments { get; private set; }
        public Command CommandOpenHyperlinkExternally { get; private set; }
        public Command CommandOpenHyperlinkInBrowser { get; private set; }
        /// <summary>
        /// Initalize fills this with AttachmentCommandCount entries. The position of a command in
        /// this list is the attachment index its handler opens.
        /// </summary>
        public IList<Command> CommandsOpenAttachmentExternally { get; } = new List<Command>();

        /// <summary>
        /// The setter saves immediately, so the choice is still there in the next session.
        /// </summary>
        public bool AutoViewHyperlinks
        {
            get { return Settings.Default.AutoViewHyperlinks; }
            set
            {
                Settings.Default.AutoViewHyperlinks = value;
                Settings.Default.Save();
            }
        }

        public bool AutoViewAttachments
        {
            get { return Settings.Default.AutoViewAttachments; }
            set
            {
                Settings.Default.AutoViewAttachments = value;
                Settings.Default.Save();
            }
        }

        public void Initalize()
        {
            CommandAutoViewHyperLinks = CreateCommand("AutoViewHyperlinks");
            // The feedback label starts from the saved setting: "On" when it is true and "Off"
            // when it is false.
            CommandAutoViewHyperLinks.FeedbackLabel = AutoViewHyperlinks ? "On" : "Off";
            CommandAutoViewAttachments = CreateCommand("AutoViewAttachments");
            CommandAutoViewAttachments.FeedbackLabel = AutoViewAttachments ? "On" : "Off";

            // The group's caption comes from the string resources, and the group is kept so that
            // Dispose can remove it.
            _group = _appHelper.Application.Ribbon.Tabs[MmRibbonTab.mmRibbonTabView].Groups
                .Add(GroupUri, Utility.GetResourceString("RibbonGroupCaption"));
            _group.GroupControls.AddButton(CommandAutoViewHyperLinks);
            _group.GroupControls.AddButton(CommandAutoViewAttachments);

            CommandOpenHyperlinkInBrowser = CreateMenuCommand("OpenHyperlinkInBrowser", MmDynamicMenu.mmDynamicMenuHyperlink);
            CommandOpenHyperlinkExternally = CreateMenuCommand("OpenHyperlinkExternally", MmDynamicMenu.mmDynamicMenuHyperlink);
            // At start this entry is shown only while auto-view of hyperlinks is on.
            CommandOpenHyperlinkExternally.VisibleInDynamicMenu = AutoViewHyperlinks;
            // Their captions name the selected topic's attachments; they show when one is selected.
            for (int n = 0; n < AttachmentCommandCount; n++)
            {
                // All ten commands share one caption name. Only their position in
                // CommandsOpenAttachmentExternally tells them apart.
                Command command = CreateMenuCommand("OpenAttachmentOutsideMM", MmDynamicMenu.mmDynamicMenuAttachment);
                command.VisibleInDynamicMenu = false;
                CommandsOpenAttachmentExternally.Add(command);
            }
        }

        /// <summary>
        /// Takes the caption and tooltip from the resource string with the same name as the
        /// command. It also sets the browser icons and the feedback name. Each command is recorded
        /// in _commands, which Dispose later walks.
        /// </summary>
        private Command CreateCommand(string captionName)
        {
            Command command = _appHelper.Application.Commands.Add(ProgId, captionName);
            command.Caption = Utility.GetResourceString(captionName);
            command.ToolTip = command.Caption;
            command.ImagePath = AllForms.ICON_BROWSER_PATH;
            command.LargeImagePath = AllForms.ICON_BROWSER_PATH_32;
            command.FeedbackName = captionName;
            _commands.Add(command);
            return command;
        }

        /// <summary>
        /// A command of the host's hyperlink or attachment menu, not shown on the ribbon.
        /// </summary>
        private Command CreateMenuCommand(string captionName, MmDynamicMenu menu)
        {
            // Built through CreateCommand, so menu commands are also recorded in _commands and get
            // deleted in Dispose.
            Command command = CreateCommand(captionName);
            command.VisibleInRibbon = false;
            command.SetDynamicMenu(menu);
            return command;
        }

        /// <summary>
        /// Deletes each command from the host and releases its COM reference. A second call does
        /// nothing: the list is already empty and _group is already null.
        /// </summary>
        public void Dispose()
        {
            foreach (Command command in _commands)
            {
                command.Delete();
                Utility.Release(command);
            }
            _commands.Clear();
            // These commands were already deleted through _commands, so only the references are
            // dropped here.
            CommandsOpenAttachmentExternally.Clear();
            // _group is null if Initalize never ran or Dispose already removed it.
            if (_group != null)
            {
                _appHelper.Application.Ribbon.Tabs[MmRibbonTab.mmRibbonTabView].Groups.Remove(_group);
                Utility.Release(_group);
                _group = null;
            }
            _appHelper = null;
        }
    }
}
