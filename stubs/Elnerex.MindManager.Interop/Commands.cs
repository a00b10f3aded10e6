// Stand-in for the host's command and ribbon UI: commands that add-ins create (with their Click,
// UpdateState and UpdateCommand events), ribbon tabs, groups and controls, and dynamic menus. The host's
// side (the runner, tests) fires the events with FireClick/FireUpdateState/FireUpdateCommand.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.MindManager.Interop
{
    public class Command : ICommand, ICommandEvents_Event
    {
        private readonly Commands _owner;

        internal Command(Commands owner, string progId, string name)
        {
            _owner = owner;
            ProgId = progId;
            Name = name;
            Caption = name;
        }

        public string ProgId { get; }
        public string Name { get; }
        public string Caption { get; set; }
        public string ToolTip { get; set; } = string.Empty;
        public string ImagePath { get; set; } = string.Empty;
        public string LargeImagePath { get; set; } = string.Empty;
        public bool VisibleInRibbon { get; set; } = true;
        public bool VisibleInDynamicMenu { get; set; } = true;
        public string FeedbackName { get; set; } = string.Empty;
        public string FeedbackLabel { get; set; } = string.Empty;
        public MmDynamicMenu DynamicMenu { get; private set; }
        public bool IsDeleted { get; private set; }

        public event ICommandEvents_ClickEventHandler Click;
        public event ICommandEvents_UpdateStateEventHandler UpdateState;
        public event ICommandEvents_UpdateCommandEventHandler UpdateCommand;

        public void SetDynamicMenu(MmDynamicMenu newMenu, bool isMutable = false)
        {
            DynamicMenu = newMenu;
        }

        /// <summary>The host asks whether the command is enabled/checked (disabled when nobody answers).</summary>
        public void FireUpdateState(out bool enabled, out bool isChecked)
        {
            enabled = false;
            isChecked = false;
            UpdateState?.Invoke(ref enabled, ref isChecked);
        }

        public void FireClick()
        {
            Click?.Invoke();
        }

        public void FireUpdateCommand()
        {
            UpdateCommand?.Invoke();
        }

        /// <summary>Removes the command and every control that shows it.</summary>
        public void Delete()
        {
            IsDeleted = true;
            _owner.Items.Remove(this);
            _owner.Application.Ribbon.RemoveControlsOf(this);
        }
    }

    public class Commands : IEnumerable
    {
        internal readonly List<Command> Items = new List<Command>();
        internal Commands(Application application) { Application = application; }
        internal Application Application { get; }

        public int Count { get { return Items.Count; } }
        public Command this[int index] { get { return Items[index - 1]; } }

        /// <summary>Creates a command owned by the add-in with the given ProgId.</summary>
        public Command Add(string progId, string name)
        {
            Command command = new Command(this, progId, name);
            Items.Add(command);
            return command;
        }

        /// <summary>Finds a command that a user sees by its caption, ignoring the '&amp;' accelerator marks and case
        /// (a command hidden from its dynamic menu is not shown there).</summary>
        public Command FindByCaption(string caption)
        {
            Func<string, string> plain = s => (s ?? string.Empty).Replace("&", string.Empty).Trim().TrimEnd('.');
            return Items.FirstOrDefault(c => (c.DynamicMenu == MmDynamicMenu.mmDynamicMenuNone || c.VisibleInDynamicMenu)
                && string.Equals(plain(c.Caption), plain(caption), StringComparison.OrdinalIgnoreCase));
        }

        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class Control
    {
        private readonly Controls _owner;
        internal Control(Controls owner, Command command)
        {
            _owner = owner;
            Command = command;
            Controls = new Controls();
        }

        public Command Command { get; }
        public bool IsSeparator { get { return Command == null; } }
        public string Caption
        {
            get { return Command != null ? Command.Caption : "-"; }
            set { if (Command != null) Command.Caption = value; }
        }
        /// <summary>The controls of this control's drop-down (a split button).</summary>
        public Controls Controls { get; }

        public void Delete() { _owner.Items.Remove(this); }
    }

    public class Controls : IControls
    {
        internal readonly List<Control> Items = new List<Control>();

        public int Count { get { return Items.Count; } }
        public Control this[int index] { get { return Items[index - 1]; } }

        /// <summary>Adds a button for the command, at the 1-based index, or at the end for 0.</summary>
        public Control AddButton(Command pCommand, int index = 0)
        {
            Control control = new Control(this, pCommand);
            Insert(control, index);
            return control;
        }

        public void AddSeparator(int index = 0)
        {
            Insert(new Control(this, null), index);
        }

        private void Insert(Control control, int index)
        {
            if (index <= 0 || index > Items.Count) Items.Add(control);
            else Items.Insert(index - 1, control);
        }

        internal void RemoveControlsOf(Command command)
        {
            Items.RemoveAll(c => c.Command == command);
            foreach (Control c in Items) c.Controls.RemoveControlsOf(command);
        }

        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class RibbonGroup
    {
        internal RibbonGroup(string uri, string caption) { Uri = uri; Caption = caption; }
        public string Uri { get; }
        public string Caption { get; set; }
        public Controls GroupControls { get; } = new Controls();
    }

    public class RibbonGroups : IEnumerable
    {
        internal readonly List<RibbonGroup> Items = new List<RibbonGroup>();
        public int Count { get { return Items.Count; } }
        public RibbonGroup this[int index] { get { return Items[index - 1]; } }

        /// <summary>Adds a group, or answers the group already there with that URI.</summary>
        public RibbonGroup Add(string uri, string caption)
        {
            RibbonGroup group = Find(uri);
            if (group == null)
            {
                group = new RibbonGroup(uri, caption);
                Items.Add(group);
            }
            return group;
        }

        public RibbonGroup Find(string uri) { return Items.FirstOrDefault(g => g.Uri == uri); }
        public void Remove(RibbonGroup group) { Items.Remove(group); }
        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class RibbonTab
    {
        internal RibbonTab(string uri, string caption) { Uri = uri; Caption = caption; }
        public string Uri { get; }
        public string Caption { get; set; }
        public RibbonGroups Groups { get; } = new RibbonGroups();
    }

    public class RibbonTabs : IEnumerable
    {
        internal readonly List<RibbonTab> Items = new List<RibbonTab>();

        internal RibbonTabs()
        {
            // By name: the enum's bound members alias Home and Design, so their values name no tab of their own.
            foreach (string name in Enum.GetNames(typeof(MmRibbonTab)))
            {
                if (name.StartsWith("mmRibbonTab")) Items.Add(new RibbonTab(name, name.Substring("mmRibbonTab".Length)));
            }
        }

        public int Count { get { return Items.Count; } }
        /// <summary>One of the host's own tabs.</summary>
        public RibbonTab this[MmRibbonTab tab]
        {
            get { return Items.FirstOrDefault(t => t.Uri.StartsWith("mmRibbonTab") && (MmRibbonTab)Enum.Parse(typeof(MmRibbonTab), t.Uri) == tab); }
        }

        /// <summary>Adds an add-in's own tab, or answers the tab already there with that URI.</summary>
        public RibbonTab Add(string uri, string caption)
        {
            RibbonTab tab = Find(uri);
            if (tab == null)
            {
                tab = new RibbonTab(uri, caption);
                Items.Add(tab);
            }
            return tab;
        }

        public RibbonTab Find(string uri) { return Items.FirstOrDefault(t => t.Uri == uri); }
        public void Remove(RibbonTab tab) { Items.Remove(tab); }
        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class Ribbon
    {
        public RibbonTabs Tabs { get; } = new RibbonTabs();

        /// <summary>Finds a group by its URI on any tab.</summary>
        public RibbonGroup FindGroup(string uri)
        {
            return Tabs.Items.Select(t => t.Groups.Find(uri)).FirstOrDefault(g => g != null);
        }

        internal void RemoveControlsOf(Command command)
        {
            foreach (RibbonTab tab in Tabs.Items)
                foreach (RibbonGroup group in tab.Groups.Items) group.GroupControls.RemoveControlsOf(command);
        }
    }
}
