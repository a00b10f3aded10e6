// Stand-in for O365Comm (the SharePoint client library 001 calls): an item (or file, or folder) of a list,
// read from and written to the list's file in the stand-in's site folder (see Settings).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using O365Comm.Columns;

namespace O365Comm.Connectors
{
    public class Item : BaseConnector
    {
        private Dictionary<string, string> _values;

        /// <summary>A new item of the list, not yet stored: CreateAsync stores it.</summary>
        public Item(IActivityReporter activityReporter, List list) : base(activityReporter, null)
        {
            ContainingList = list;
            Container = list;
            _values = new Dictionary<string, string>();
        }

        internal Item(List list, Dictionary<string, string> values) : base(list.ActivityReporter, null)
        {
            ContainingList = list;
            Container = list;
            setValues(values);
        }

        public List ContainingList { get; }
        public IReadOnlyDictionary<string, BaseColumn> Schema { get { return ContainingList.Schema; } }
        /// <summary>The caller keeps the item's description as read-only (a custom description was shown).</summary>
        public bool ReadOnlyDescription { get; set; }
        /// <summary>Comma-separated internal names of the fields a read must return.</summary>
        public string RequiredFields { get; set; }

        /// <summary>Server-relative path of the file or folder ("/sites/team/Shared Documents/a.docx").</summary>
        public string FileReference { get { return value("FileRef") ?? string.Empty; } }
        public string FileExtension
        {
            get
            {
                string name = value("FileLeafRef") ?? string.Empty;
                int dot = name.LastIndexOf('.');
                return dot >= 0 ? name.Substring(dot + 1) : string.Empty;
            }
        }
        public bool CanContainSubItems { get { return value("FSObjType") == "1"; } }
        public List<Item> SubItems { get; internal set; } = new List<Item>();

        public Uri DisplayUri { get { return formUri("DispForm.aspx"); } }
        public Uri EditUri { get { return formUri("EditForm.aspx"); } }
        public Uri FileUri
        {
            get
            {
                string fileRef = value("FileRef");
                return string.IsNullOrEmpty(fileRef) ? null : new Uri(ContainingList.Uri, Uri.EscapeUriString(fileRef));
            }
        }

        /// <summary>The stored text of a field; with displayValue, lookups and people give their names only.</summary>
        public string GetAttributeValue(string fieldName, bool displayValue = false)
        {
            string raw = value(fieldName);
            if (!displayValue || raw == null || !raw.Contains(";#"))
                return raw;
            string[] parts = raw.Split(new[] { ";#" }, StringSplitOptions.None);
            // "id;#name;#id;#name" (people, lookups) or ";#a;#b;#" (several choices)
            bool idPairs = parts.Length > 1 && parts.Length % 2 == 0 && parts.Where((p, i) => i % 2 == 0).All(p => p.Length > 0 && p.All(char.IsDigit));
            return string.Join("; ", (idPairs ? parts.Where((p, i) => i % 2 == 1) : parts).Where(p => p.Length > 0));
        }

        public string GetAttributeValue(BaseColumn column, bool displayValue = false)
        {
            return column == null ? null : GetAttributeValue(column.Name, displayValue);
        }

        /// <summary>Stores this new item with the values; the returned item has its ID.</summary>
        public Task<Item> CreateAsync(IDictionary<BaseColumn, object> values, CancellationToken cancellationToken)
        {
            return store(null, values, cancellationToken);
        }

        /// <summary>Writes the values into this stored item; returns the item as stored.</summary>
        public Task<Item> WriteAsync(IDictionary<BaseColumn, object> values, CancellationToken cancellationToken)
        {
            return store(ID, values, cancellationToken);
        }

        private Task<Item> store(string itemId, IDictionary<BaseColumn, object> values, CancellationToken cancellationToken)
        {
            return Task.Run(() =>
            {
                Cancelled = cancellationToken.IsCancellationRequested;
                cancellationToken.ThrowIfCancellationRequested();
                Report((itemId == null ? "Creating item in " : "Writing item " + itemId + " of ") + ContainingList.DisplayName);
                try
                {
                    if (!((Site)ContainingList.Container).IsAuthorized)
                        throw new REST.SPException("401 Unauthorized: sign in first.", 401);
                    if (SiteStore.ReadSite(ContainingList.Site.Uri)?.RefuseWrites == true)
                        throw new REST.SPException("403 Forbidden: no permission to change items of " + ContainingList.DisplayName + ".", 403);
                    var text = values.ToDictionary(v => v.Key.Name, v => ToSPValue(v.Value));
                    var stored = new Item(ContainingList, ContainingList.StoreItem(itemId, text));
                    if (itemId != null)
                        setValues(stored._values);
                    Done(null);
                    return stored;
                }
                catch (REST.SPException ex)
                {
                    Done(ex);
                    ContainingList.Fail(ex);
                    return null;
                }
            }, cancellationToken);
        }

        /// <summary>The text SharePoint keeps for a value: ISO dates, invariant numbers, 1/0, ";#"-joined lists.</summary>
        internal static string ToSPValue(object value)
        {
            switch (value)
            {
                case null: return string.Empty;
                case DateTime d when d == DateTime.MaxValue: return string.Empty; // the library's empty date
                case string s: return s;
                case DateTime d: return (d.Kind == DateTimeKind.Local ? d.ToUniversalTime() : d).ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
                case bool b: return b ? "1" : "0";
                case IFormattable f: return f.ToString(null, CultureInfo.InvariantCulture);
                case IEnumerable e: return ";#" + string.Join(";#", e.Cast<object>().Select(ToSPValue)) + ";#";
                default: return value.ToString();
            }
        }

        private void setValues(Dictionary<string, string> values)
        {
            _values = new Dictionary<string, string>(values);
            ID = value("ID") ?? string.Empty;
            DisplayName = value("Title") ?? value("FileLeafRef") ?? string.Empty;
            Uri = string.IsNullOrEmpty(ID) ? null : DisplayUri;
        }

        private string value(string name)
        {
            string v;
            return name != null && _values.TryGetValue(name, out v) ? v : null;
        }

        private Uri formUri(string form)
        {
            return string.IsNullOrEmpty(ID) ? null : new Uri(ContainingList.Uri, form + "?ID=" + ID);
        }
    }
}
