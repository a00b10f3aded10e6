// Stand-in for the host's services that add-ins register with: business types (their variations, icons and
// custom property definitions, and the events the host raises for their topics), control strip types,
// custom resource lists (people and groups for task resources), and option panes (an add-in's page in the
// host's options dialog). Held in memory.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.MindManager.Interop
{
    /// <summary>
    /// Keeps every registration in plain in-memory collections: add-ins call the Register and Add
    /// methods, and the host side calls RaiseRefresh and OptionPane.Show. Business and control
    /// strip types are keyed by URI ignoring case; a repeated business type URI throws, while a
    /// repeated control strip URI replaces the entry. A variation or property definition with a
    /// repeated key replaces the old one at the end of its list, icons always append, and
    /// AddResource returns an existing resource unchanged; resource lists are keyed by
    /// case-sensitive URL. Every enumerator walks a copy, so a collection may change during a
    /// foreach. Show raises Initialize, keeps IsShown true only while ShowHandler runs, treats a
    /// missing handler as confirmed, and raises Submit only on confirmation.
    /// </summary>
    public class BusinessTypeRegistry
    {
        internal readonly Dictionary<string, BusinessType> Types = new Dictionary<string, BusinessType>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Registers a business type; a URI already registered throws, as the host does.</summary>
        public BusinessType RegisterBusinessType(string uri, string name)
        {
            if (Types.ContainsKey(uri))
                throw new InvalidOperationException("Business type already registered: " + uri);
            BusinessType type = new BusinessType(uri, name);
            Types[uri] = type;
            return type;
        }

        public void UnRegisterBusinessType(string uri)
        {
            Types.Remove(uri);
        }

        internal BusinessType Find(string uri)
        {
            BusinessType type;
            return uri != null && Types.TryGetValue(uri, out type) ? type : null;
        }
    }

    public class BusinessType : IBusinessTypeEvents_Event
    {
        internal BusinessType(string uri, string name)
        {
            Uri = uri;
            Name = name;
        }

        public string Uri { get; }
        public string Name { get; }
        public BusinessTypeVariations Variations { get; } = new BusinessTypeVariations();
        public DataContainerDefinition DataContainerDefinition { get; } = new DataContainerDefinition();

        public event IBusinessTypeEvents_BusinessTopicAddedEventHandler BusinessTopicAdded;
        public event IBusinessTypeEvents_RefreshEventHandler Refresh;

        internal void RaiseBusinessTopicAdded(Document document, Topic topic)
        {
            BusinessTopicAdded?.Invoke(document, topic);
        }

        /// <summary>The host's side: the user asks to refresh a topic of this type.</summary>
        public void RaiseRefresh(Document document, Topic topic)
        {
            Refresh?.Invoke(document, topic);
        }
    }

    public class BusinessTypeVariations : IEnumerable
    {
        internal readonly List<BusinessTypeVariation> Items = new List<BusinessTypeVariation>();
        public int Count { get { return Items.Count; } }

        public BusinessTypeVariation AddVariation(string uri, string iconPath)
        {
            BusinessTypeVariation variation = new BusinessTypeVariation(uri, iconPath);
            Items.RemoveAll(v => v.Uri == uri);
            Items.Add(variation);
            return variation;
        }

        public void RemoveAll() { Items.Clear(); }
        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class BusinessTypeVariation
    {
        internal BusinessTypeVariation(string uri, string iconPath)
        {
            Uri = uri;
            IconPath = iconPath;
        }

        public string Uri { get; }
        public string IconPath { get; }
        public string ToolTip { get; set; } = string.Empty;
        public BusinessIcons BusinessIcons { get; } = new BusinessIcons();
    }

    public class BusinessIcon
    {
        internal BusinessIcon(string name, string path, string toolTip)
        {
            Name = name;
            Path = path;
            ToolTip = toolTip;
        }

        public string Name { get; }
        public string Path { get; }
        public string ToolTip { get; }
    }

    public class BusinessIcons : IEnumerable
    {
        internal readonly List<BusinessIcon> Items = new List<BusinessIcon>();

        public BusinessIcon AddIcon(string name, string path, string toolTip)
        {
            BusinessIcon icon = new BusinessIcon(name, path, toolTip);
            Items.Add(icon);
            return icon;
        }

        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class DataContainerDefinition
    {
        public CustomPropertiesDefinition CustomPropertiesDefinition { get; } = new CustomPropertiesDefinition();
    }

    public class CustomPropertiesDefinition
    {
        public CustomPropertyDefinitionCollection CustomPropertyDefinitionCollection { get; } = new CustomPropertyDefinitionCollection();
    }

    public class CustomPropertyDefinitionCollection : IEnumerable
    {
        internal readonly List<CustomPropertyDefinition> Items = new List<CustomPropertyDefinition>();

        public CustomPropertyDefinition AddCustomPropertyDefinition(string name, string displayName)
        {
            CustomPropertyDefinition definition = new CustomPropertyDefinition(name, displayName);
            Items.RemoveAll(d => d.Name == name);
            Items.Add(definition);
            return definition;
        }

        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class CustomPropertyDefinition
    {
        internal CustomPropertyDefinition(string name, string displayName)
        {
            Name = name;
            DisplayName = displayName;
        }

        public string Name { get; }
        public string DisplayName { get; }
        public bool Basic { get; set; }
        public bool ReadOnly { get; set; }
        public CustomPropertyFormat Format { get; } = new CustomPropertyFormat();
    }

    public class ControlStripType
    {
        internal ControlStripType(string uri, string iconPath, bool showInContextMenu)
        {
            Uri = uri;
            IconPath = iconPath;
            ShowInContextMenu = showInContextMenu;
        }

        public string Uri { get; }
        public string IconPath { get; }
        public bool ShowInContextMenu { get; }
        public string FriendlyName { get; set; } = string.Empty;
    }

    public class ControlStripTypeRegistry
    {
        internal readonly Dictionary<string, ControlStripType> Types = new Dictionary<string, ControlStripType>(StringComparer.OrdinalIgnoreCase);

        public ControlStripType RegisterControlStripType(string uri, string iconPath, bool showInContextMenu)
        {
            ControlStripType type = new ControlStripType(uri, iconPath, showInContextMenu);
            Types[uri] = type;
            return type;
        }

        public void UnRegisterControlStripType(string uri)
        {
            Types.Remove(uri);
        }
    }

    public class CustomResource
    {
        internal CustomResource(string resourceId, string displayName)
        {
            ResourceId = resourceId;
            DisplayName = displayName;
        }

        public string ResourceId { get; }
        public string DisplayName { get; set; }
        public string Email { get; set; } = string.Empty;
    }

    /// <summary>A list of resources (people, groups) that task resources can be picked from.</summary>
    public class CustomResources : IEnumerable
    {
        private readonly List<CustomResource> _items = new List<CustomResource>();

        internal CustomResources(string url, string displayName)
        {
            Url = url;
            DisplayName = displayName;
        }

        public string Url { get; }
        public string DisplayName { get; set; }
        public string LoadStatus { get; set; } = string.Empty;
        public int Count { get { return _items.Count; } }

        public bool HasResource(string resourceId) { return _items.Any(r => r.ResourceId == resourceId); }
        public CustomResource GetResource(string resourceId) { return _items.FirstOrDefault(r => r.ResourceId == resourceId); }

        public CustomResource AddResource(string resourceId, string displayName)
        {
            CustomResource resource = GetResource(resourceId);
            if (resource == null)
            {
                resource = new CustomResource(resourceId, displayName);
                _items.Add(resource);
            }
            return resource;
        }

        public void RemoveResource(string resourceId) { _items.RemoveAll(r => r.ResourceId == resourceId); }
        public IEnumerator GetEnumerator() { return _items.ToList().GetEnumerator(); }
    }

    public class CustomResourcesManager
    {
        private readonly Dictionary<string, CustomResources> _lists = new Dictionary<string, CustomResources>(StringComparer.Ordinal);

        public bool IsResourceListRegistered(string url) { return url != null && _lists.ContainsKey(url); }

        public void RegisterResourceList(string url, string displayName)
        {
            if (!IsResourceListRegistered(url))
                _lists[url] = new CustomResources(url, displayName);
        }

        public void UnregisterResourceList(string url) { _lists.Remove(url); }

        public CustomResources GetResourceList(string url)
        {
            CustomResources list;
            if (url == null || !_lists.TryGetValue(url, out list))
                throw new ArgumentException("No resource list is registered for " + url);
            return list;
        }
    }

    public delegate void IOptionPaneEvents_InitializeEventHandler();
    public delegate void IOptionPaneEvents_SubmitEventHandler();

    /// <summary>
    /// An add-in's page in the host's options dialog: the add-in's window (by handle) under a caption. Show
    /// opens the dialog on that page: Initialize is raised first, Submit when the user confirms.
    /// </summary>
    public class OptionPane
    {
        private readonly OptionPanes _owner;

        internal OptionPane(OptionPanes owner, int hWnd, string caption)
        {
            _owner = owner;
            this.hWnd = hWnd;
            Caption = caption;
        }

        public int hWnd { get; }
        public string Caption { get; }
        public bool IsShown { get; private set; }

        public event IOptionPaneEvents_InitializeEventHandler Initialize;
        public event IOptionPaneEvents_SubmitEventHandler Submit;

        public void Show()
        {
            Initialize?.Invoke();
            IsShown = true;
            bool submitted;
            try
            {
                submitted = _owner.ShowHandler == null || _owner.ShowHandler(this);
            }
            finally
            {
                IsShown = false;
            }
            if (submitted)
                Submit?.Invoke();
        }

        public void Delete() { _owner.Items.Remove(this); }
    }

    public class OptionPanes : IEnumerable
    {
        internal readonly List<OptionPane> Items = new List<OptionPane>();

        /// <summary>
        /// Shows the options dialog with the pane and answers whether the user confirmed it (the runner's or
        /// a test's part). With no handler the dialog is confirmed as it is.
        /// </summary>
        public Func<OptionPane, bool> ShowHandler { get; set; }

        public int Count { get { return Items.Count; } }

        public OptionPane Add(int hWnd, string caption)
        {
            OptionPane pane = new OptionPane(this, hWnd, caption);
            Items.Add(pane);
            return pane;
        }

        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }
}
