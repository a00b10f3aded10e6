// Stand-in for O365Comm: the stand-in's SharePoint, a folder of JSON files (see Settings).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace O365Comm.Connectors
{
    internal class MemberData
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Email { get; set; }
        public string Login { get; set; }
    }

    internal class SiteData
    {
        /// <summary>
        /// A site.json without an Id gets a fresh GUID each time it is read, so the ID that
        /// GetInformationAsync or GetSubSitesAsync reports changes from call to call; a real
        /// SharePoint site keeps one ID.
        /// </summary>
        public string Id { get; set; } = Guid.NewGuid().ToString("B");
        public string Title { get; set; }
        public string Description { get; set; }
        /// <summary>True: the site refuses every sign-in (401).</summary>
        public bool Refuse { get; set; }
        /// <summary>True: the user may read the site but not write to it (item writes and creates get 403).</summary>
        public bool RefuseWrites { get; set; }
        public List<MemberData> Members { get; set; } = new List<MemberData>();
        public List<MemberData> Groups { get; set; } = new List<MemberData>();
    }

    internal class ColumnData
    {
        public string Name { get; set; }
        public string DisplayName { get; set; }
        public string Type { get; set; } = "Text";
        public bool ReadOnly { get; set; }
        public bool Hidden { get; set; }
        public bool Required { get; set; }
        public List<string> Choices { get; set; } = new List<string>();
        public bool FillIn { get; set; }
        public bool Multi { get; set; }
        public int Decimals { get; set; } = -1;
        public bool Percentage { get; set; }
        public double? Min { get; set; }
        public double? Max { get; set; }
        public string TextType { get; set; }
        public string ResultType { get; set; }
        public string Format { get; set; }
        public int MaxLength { get; set; } = 255;
        public int LCID { get; set; } = 1033;
        public string CurrencySymbol { get; set; }
        public string SourceField { get; set; }
        public bool AllowGroups { get; set; } = true;
    }

    internal class ViewData
    {
        /// <summary>A view written without an id gets one from its list and title (ListData.Complete).</summary>
        public string Id { get; set; }
        public string Title { get; set; }
        public bool Default { get; set; }
        public List<string> Fields { get; set; } = new List<string>();
    }

    internal class ListData
    {
        /// <summary>A list written without an id gets one from its title (Complete).</summary>
        public string Id { get; set; }
        public string Title { get; set; }
        public string Type { get; set; } = "Generic";
        public bool Hidden { get; set; }
        public List<ColumnData> Columns { get; set; } = new List<ColumnData>();
        public List<ViewData> Views { get; set; } = new List<ViewData>();
        public List<Dictionary<string, string>> Items { get; set; } = new List<Dictionary<string, string>>();
        public int NextId { get; set; } = 1;

        /// <summary>Gives a list and views written without ids lasting ones (the same on every read).</summary>
        internal ListData Complete()
        {
            Id = Id ?? StableId(Title);
            foreach (ViewData view in Views)
                view.Id = view.Id ?? StableId(Id + "/" + view.Title);
            return this;
        }

        private static string StableId(string name)
        {
            using (var md5 = System.Security.Cryptography.MD5.Create())
                return new Guid(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(name ?? string.Empty))).ToString("D");
        }
    }

    /// <summary>Reads and writes a site's folder. All file access goes through one lock.</summary>
    internal static class SiteStore
    {
        internal const string SiteFile = "site.json";
        internal const string ListsFolder = "lists";
        internal static readonly object Sync = new object();

        internal static string SiteFolder(Uri siteUri)
        {
            string path = siteUri.AbsolutePath.Trim('/').ToLowerInvariant();
            string folder = Path.Combine(Settings.SitesFolder, siteUri.Host.ToLowerInvariant());
            foreach (string part in path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
                folder = Path.Combine(folder, Uri.UnescapeDataString(part));
            return folder;
        }

        internal static bool Exists(Uri siteUri)
        {
            return File.Exists(Path.Combine(SiteFolder(siteUri), SiteFile));
        }

        internal static SiteData ReadSite(Uri siteUri)
        {
            lock (Sync)
            {
                string file = Path.Combine(SiteFolder(siteUri), SiteFile);
                return File.Exists(file) ? JsonConvert.DeserializeObject<SiteData>(File.ReadAllText(file)) : null;
            }
        }

        internal static IEnumerable<Uri> SubSites(Uri siteUri)
        {
            lock (Sync)
            {
                string folder = SiteFolder(siteUri);
                if (!Directory.Exists(folder))
                    return Enumerable.Empty<Uri>();
                return Directory.GetDirectories(folder)
                    .Where(d => !string.Equals(Path.GetFileName(d), ListsFolder, StringComparison.OrdinalIgnoreCase)
                                && File.Exists(Path.Combine(d, SiteFile)))
                    .OrderBy(d => d, StringComparer.OrdinalIgnoreCase)
                    .Select(d => new Uri(siteUri, Uri.EscapeDataString(Path.GetFileName(d)) + "/"))
                    .ToList();
            }
        }

        internal static IEnumerable<string> ListFiles(Uri siteUri)
        {
            lock (Sync)
            {
                string folder = Path.Combine(SiteFolder(siteUri), ListsFolder);
                return Directory.Exists(folder)
                    ? Directory.GetFiles(folder, "*.json").OrderBy(f => f, StringComparer.OrdinalIgnoreCase).ToList()
                    : new List<string>();
            }
        }

        internal static ListData ReadList(string file)
        {
            lock (Sync)
            {
                return File.Exists(file) ? JsonConvert.DeserializeObject<ListData>(File.ReadAllText(file)).Complete() : null;
            }
        }

        /// <summary>Reads the list file, lets change alter it, and writes it back, all under the lock.</summary>
        internal static T UpdateList<T>(string file, Func<ListData, T> change)
        {
            lock (Sync)
            {
                ListData data = ReadList(file);
                if (data == null)
                    throw new REST.SPException("List does not exist.", 404);
                T result = change(data);
                File.WriteAllText(file, JsonConvert.SerializeObject(data, Formatting.Indented));
                return result;
            }
        }
    }
}
