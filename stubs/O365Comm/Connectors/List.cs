// Stand-in for O365Comm (the SharePoint client library 001 calls): a list or library of a site, kept as
// one JSON file in the site's lists folder (schema, views and items; see Settings).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using O365Comm.Columns;

namespace O365Comm.Connectors
{
    public class List : BaseConnector
    {
        /// <summary>
        /// SharePoint's list templates. The library's callers use several generations of names for one
        /// template; each such name has the template's value.
        /// </summary>
        public enum ListTypes
        {
            Undefined = 0, undefined = Undefined,
            Generic = 100, Custom = Generic, msListsList = Generic,
            DocumentLibrary = 101, Documents = DocumentLibrary, DocLibrary = DocumentLibrary, Document = DocumentLibrary,
            spDocumentLibrary = DocumentLibrary,
            Survey = 102,
            Links = 103, spLinks = Links,
            Announcements = 104, spAnnouncements = Announcements,
            ContactList = 105, spContacts = ContactList,
            Events = 106, Calendar = Events, spEvents = Events,
            Tasks = 107, TaskList = Tasks, msTasksList = Tasks,
            PictureLibrary = 109, Images = PictureLibrary, Pages = PictureLibrary,
            PromotedLinks = 170,
            Issues = 1100, spIssues = Issues,
            Issue = 1101,
            spDocumentList = 1102
        }

        private readonly string _file;
        private ListData _data;
        private Dictionary<string, BaseColumn> _schema;
        private List<View> _views = new List<View>();

        internal List(Site site, string file, ListData data) : base(site.ActivityReporter, null)
        {
            _file = file;
            _data = data;
            Container = site;
            ID = data.Id;
            DisplayName = data.Title;
            ListTypes type;
            ListType = Enum.TryParse(data.Type, true, out type) ? type : ListTypes.Generic;
            Hidden = data.Hidden;
            string folder = ListType == ListTypes.DocumentLibrary || ListType == ListTypes.PictureLibrary
                ? data.Title : "Lists/" + data.Title;
            Uri = new Uri(site.Uri, Uri.EscapeUriString(folder) + "/");
            FolderRelativeUrl = Uri.UnescapeDataString(Uri.AbsolutePath).TrimEnd('/');
        }

        internal Site Site { get { return (Site)Container; } }
        public ListTypes ListType { get; }
        public bool Hidden { get; }
        /// <summary>The list's root folder, server-relative ("/sites/team/Lists/Tasks").</summary>
        public string FolderRelativeUrl { get; }
        /// <summary>The page that makes a new item: a library's upload page, a list's new-item form.</summary>
        public Uri CreateUri
        {
            get { return new Uri(Uri, ListType == ListTypes.DocumentLibrary || ListType == ListTypes.PictureLibrary ? "Forms/Upload.aspx" : "NewForm.aspx"); }
        }

        public bool IsSchemaDirty { get; private set; } = true;
        public bool IsViewsDirty { get; private set; } = true;

        /// <summary>The columns by internal name; null until ReadSchemaAsync has run.</summary>
        public IReadOnlyDictionary<string, BaseColumn> Schema { get { return _schema; } }
        public IReadOnlyList<View> Views { get { return _views; } }
        public View DefaultView { get { return _views.FirstOrDefault(v => v.IsDefault); } }
        public View AllItemsView
        {
            get { return _views.FirstOrDefault(v => v.ServerRelativeUrl.EndsWith("/AllItems.aspx", StringComparison.OrdinalIgnoreCase)); }
        }

        /// <summary>Every column of the list as the default view sees it.</summary>
        public List<FieldSwitch> FieldSwitches
        {
            get
            {
                var inView = new HashSet<string>(DefaultView?.VisibleFieldNames ?? Enumerable.Empty<string>());
                return (_schema?.Values ?? Enumerable.Empty<BaseColumn>()).Where(c => !c.Hidden)
                    .Select(c => new FieldSwitch(c.Name, c.DisplayName, inView.Contains(c.Name), true)).ToList();
            }
        }

        public BaseColumn CategoriesColumn
        {
            get { return FindSchemaColumn("Categories", false) ?? FindSchemaColumn("Category", false); }
        }

        public string AssignedToColumnName { get { return FindSchemaColumn("AssignedTo", false)?.Name; } }

        public string DescriptionColumnName
        {
            get { return (FindSchemaColumn("Body", false) ?? FindSchemaColumn("Comments", false) ?? FindSchemaColumn("Description", false))?.Name; }
        }

        public bool IsCustomList { get { return IsCustomListType(ListType); } }
        public bool IsIssuesTaskList { get { return ListType == ListTypes.Issues; } }
        public bool IsExclusiveSupported { get { return false; } }
        public bool IsExternalListsSupported { get { return false; } }

        public static bool IsCustomListType(ListTypes listType)
        {
            return listType == ListTypes.Generic;
        }

        /// <summary>The column with this internal name or, when byDisplayName, this display name.</summary>
        public BaseColumn FindSchemaColumn(string name, bool byDisplayName)
        {
            if (_schema == null || name == null)
                return null;
            BaseColumn column;
            if (_schema.TryGetValue(name, out column))
                return column;
            return byDisplayName
                ? _schema.Values.FirstOrDefault(c => string.Equals(c.DisplayName, name, StringComparison.OrdinalIgnoreCase))
                : null;
        }

        public bool SchemaContainsColumn(string name, bool byDisplayName)
        {
            return FindSchemaColumn(name, byDisplayName) != null;
        }

        public void MakeSchemaAndViewsDirty()
        {
            IsSchemaDirty = true;
            IsViewsDirty = true;
        }

        /// <summary>ReadSchemaAsync, waited for.</summary>
        public bool ReadSchema()
        {
            return ReadSchemaAsync(CancellationToken.None).GetAwaiter().GetResult();
        }

        public Task<bool> ReadSchemaAsync(CancellationToken cancellationToken)
        {
            return run(cancellationToken, "Reading schema", data =>
            {
                _schema = data.Columns.ToDictionary(c => c.Name, BaseColumn.Create, StringComparer.Ordinal);
                IsSchemaDirty = false;
                return true;
            });
        }

        public Task<bool> ReadViewsAsync(CancellationToken cancellationToken)
        {
            return run(cancellationToken, "Reading views", data =>
            {
                _views = data.Views.Select(v => new View(this, v)).ToList();
                IsViewsDirty = false;
                return true;
            });
        }

        /// <summary>
        /// The list's items (folders hold theirs as sub-items) that the request's query lets through. A read that
        /// fails (the list or the view is gone, the query is bad) throws its SPException, which the caller reports.
        /// </summary>
        public async Task<List<Item>> ReadItemsAsync(CancellationToken cancellationToken, RequestParams requestParams)
        {
            List<Item> items = await readItemsAsync(cancellationToken, requestParams);
            if (items == null)
                throw LastException;
            return items;
        }

        private Task<List<Item>> readItemsAsync(CancellationToken cancellationToken, RequestParams requestParams)
        {
            return run(cancellationToken, "Reading items", data =>
            {
                ensureSchema(data);
                View view = string.IsNullOrEmpty(requestParams?.ViewId) ? null : _views.FirstOrDefault(v => Utilities.General.SameId(v.ID, requestParams.ViewId));
                if (!string.IsNullOrEmpty(requestParams?.ViewId) && view == null && !IsViewsDirty)
                    throw new REST.SPException("400 Bad Request: the list " + DisplayName + " has no view " + requestParams.ViewId + ".", 400);
                Query query = requestParams?.Query;
                var all = data.Items.Where(values => query == null || query.Matches(this, values)).ToList();
                return itemsIn(all, data, null);
            }, null);
        }

        public Task<Item> ReadItemAsync(CancellationToken cancellationToken, string itemId)
        {
            return ReadItemAsync(cancellationToken, itemId, null, null);
        }

        public Task<Item> ReadItemAsync(CancellationToken cancellationToken, string itemId, string viewId, string requiredFields)
        {
            return run(cancellationToken, "Reading item " + itemId, data =>
            {
                ensureSchema(data);
                Dictionary<string, string> values = data.Items.FirstOrDefault(i => i.ContainsKey("ID") && i["ID"] == itemId);
                if (values == null)
                    throw new REST.SPException("404 Not Found: the item " + itemId + " does not exist in " + DisplayName + ".", 404);
                return new Item(this, values);
            }, null);
        }

        /// <summary>Writes one item: a new one (no ID) gets the next ID. Returns the item as stored.</summary>
        internal Dictionary<string, string> StoreItem(string itemId, IDictionary<string, string> values)
        {
            return SiteStore.UpdateList(_file, data =>
            {
                Dictionary<string, string> stored;
                if (string.IsNullOrEmpty(itemId))
                {
                    stored = new Dictionary<string, string> { { "ID", data.NextId.ToString() } };
                    data.NextId++;
                    data.Items.Add(stored);
                    stored["Created"] = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ");
                }
                else
                {
                    stored = data.Items.FirstOrDefault(i => i.ContainsKey("ID") && i["ID"] == itemId);
                    if (stored == null)
                        throw new REST.SPException("404 Not Found: the item " + itemId + " does not exist in " + DisplayName + ".", 404);
                }
                foreach (var pair in values)
                {
                    ColumnData column = data.Columns.FirstOrDefault(c => c.Name == pair.Key);
                    if (column == null)
                        throw new REST.SPException("400 Bad Request: the list " + DisplayName + " has no column " + pair.Key + ".", 400);
                    if (column.ReadOnly)
                        throw new REST.SPException("400 Bad Request: the column " + pair.Key + " is read-only.", 400);
                    stored[pair.Key] = pair.Value;
                }
                stored["Modified"] = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ");
                _data = data;
                return new Dictionary<string, string>(stored);
            });
        }

        internal void Fail(Exception ex)
        {
            Done(ex);
        }

        // A read of items brings the schema and views along when they are not read yet or marked dirty.
        private void ensureSchema(ListData data)
        {
            if (_schema == null || IsSchemaDirty)
            {
                _schema = data.Columns.ToDictionary(c => c.Name, BaseColumn.Create, StringComparer.Ordinal);
                IsSchemaDirty = false;
            }
            if (IsViewsDirty)
            {
                _views = data.Views.Select(v => new View(this, v)).ToList();
                IsViewsDirty = false;
            }
        }

        // Items directly in the folder (null: the list's root), each folder with its own items below it.
        private List<Item> itemsIn(List<Dictionary<string, string>> all, ListData data, string folderRef)
        {
            var result = new List<Item>();
            foreach (var values in all)
            {
                string dir;
                values.TryGetValue("FileDirRef", out dir);
                bool inFolder = folderRef == null ? string.IsNullOrEmpty(dir) || dir.TrimEnd('/') == FolderRelativeUrl : dir == folderRef;
                if (!inFolder)
                    continue;
                var item = new Item(this, values);
                if (item.CanContainSubItems)
                    item.SubItems = itemsIn(all, data, item.FileReference);
                result.Add(item);
            }
            return result;
        }

        private Task<T> run<T>(CancellationToken cancellationToken, string activity, Func<ListData, T> call, T failed = default(T))
        {
            return Task.Run(() =>
            {
                cancellationToken.ThrowIfCancellationRequested();
                Report(activity + ": " + DisplayName);
                try
                {
                    if (!Site.IsAuthorized)
                        throw new REST.SPException("401 Unauthorized: sign in to " + Site.Uri.AbsoluteUri + " first.", 401);
                    ListData data = SiteStore.ReadList(_file);
                    if (data == null)
                        throw new REST.SPException("404 Not Found: the list " + DisplayName + " does not exist.", 404);
                    _data = data;
                    T result = call(data);
                    Done(null);
                    return result;
                }
                catch (REST.SPException ex)
                {
                    Done(ex);
                    return failed;
                }
            }, cancellationToken);
        }
    }

    /// <summary>A view of a list: its name and the columns it shows.</summary>
    public class View
    {
        private readonly List _list;
        private readonly ViewData _data;

        internal View(List list, ViewData data)
        {
            _list = list;
            _data = data;
        }

        public string ID { get { return _data.Id; } }
        public string DisplayName { get { return _data.Title; } }
        public bool IsDefault { get { return _data.Default; } }
        public IEnumerable<string> VisibleFieldNames { get { return _data.Fields; } }
        public string ServerRelativeUrl
        {
            get { return _list.FolderRelativeUrl + "/" + (_data.Title ?? string.Empty).Replace(" ", string.Empty) + ".aspx"; }
        }

        public List<FieldSwitch> FieldSwitches
        {
            get
            {
                var inView = new HashSet<string>(_data.Fields);
                return (_list.Schema?.Values ?? Enumerable.Empty<BaseColumn>()).Where(c => !c.Hidden)
                    .Select(c => new FieldSwitch(c.Name, c.DisplayName, inView.Contains(c.Name), true)).ToList();
            }
        }

        public override string ToString() { return DisplayName; }
    }
}
