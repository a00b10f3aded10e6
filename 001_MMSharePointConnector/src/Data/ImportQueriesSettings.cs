/*
 * Keeps the user's saved import queries as one JSON string in the registry and rebuilds them as
 * view models on load. Save turns each QueryViewModel into an ImportQueryInfo, which holds
 * ListViewInfo and FilterInfo entries, and writes the whole list. Read does the reverse: it links
 * each saved list view to a matching site connection, or makes a new connection for it, and
 * rebuilds the filters as a Query. Both catch and log every exception. A failed save writes
 * nothing, and a failed read returns the queries rebuilt before the error.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using Microsoft.Win32;
using Elnerex.IO.Utilities;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.SiteConnections;
using MMSharePointConnector.UI_Components.View_Models;
using Newtonsoft.Json;
using O365Comm.Connectors;

namespace MMSharePointConnector.Data
{
    static class ImportQueriesSettings
    {
        /// <summary>
        /// The key path includes the assembly's major version, so each major version reads and
        /// writes its own saved queries.
        /// </summary>
        private static readonly string SettingsRegKey = 
            $@"{MmRegistryUtilities.MmRegistryLocation}\AddIns\Elnerex.MmSharePointConnector.{MmRegistryUtilities.AssemblyMajorVersion}\Settings";
        private const string QueriesValueName = "SavedQueries";

        internal static void Save(IEnumerable<QueryViewModel> queries)
        {
            try
            {
                // The view models are converted to the plain data classes below first, so the JSON
                // only holds the members marked with DataMember.
                string queriesString = JsonConvert.SerializeObject(queries.Select(q => new ImportQueryInfo(q)).ToList());
                Registry.SetValue(SettingsRegKey, QueriesValueName, queriesString);
            }
            catch(Exception ex)
            {
                Logging.LogException(ex, "Cannot serialize queries.");
            }
        }

        internal static IEnumerable<QueryViewModel> Read(IEnumerable<SPSiteConnection> existingConnections)
        {
            var queries = new List<QueryViewModel>();
            try
            {
                // Registry.GetValue returns null when the key or value is missing, or when the
                // value is not a string; the as-cast turns any non-string into null. Both cases
                // leave the result empty.
                string queriesString = Registry.GetValue(SettingsRegKey, QueriesValueName, null) as string;
                if (!string.IsNullOrEmpty(queriesString))
                {
                    var queryInfos = JsonConvert.DeserializeObject<List<ImportQueryInfo>>(queriesString);
                    // This catches both a JSON "null" and an empty array.
                    if (queryInfos?.Any() != true)
                    {
                        return queries;
                    }

                    foreach (var info in queryInfos)
                    {
                        var listViews = GetListViews(info.ListViews, existingConnections);
                        // A saved query whose list views all lack a site URL yields no list views,
                        // and the query is dropped rather than loaded.
                        if (listViews.Any())
                        {
                            var query = new QueryViewModel(info.Name, listViews, GetO365Query(info.Filters), info.FilterType);
                            queries.Add(query);
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                Logging.LogException(ex, "Can not read saved queries.");
            }
            return queries;
        }

        /// <summary>
        /// Builds the list-view models for one query. A site URL is matched against the existing
        /// connections with Utils.AreSiteUrlsEqual. When none matches, a new connection is made
        /// from the saved name and URL.
        /// </summary>
        private static List<SPSiteListView> GetListViews(IEnumerable<ListViewInfo> listViews,
                                                         IEnumerable<SPSiteConnection> existingConnections)
        {
            List<SPSiteListView> result = new List<SPSiteListView>();
            // The caller's connections are copied into a local list, so new connections are added
            // to the copy only. Because the copy is rebuilt on every call, two list views in the
            // same query that share an unknown URL share one new connection, but two separate
            // queries each get their own.
            List<SPSiteConnection> connections = new List<SPSiteConnection>(existingConnections);
            foreach(var lvi in listViews ?? Enumerable.Empty<ListViewInfo>())
            {
                // Entries with no site URL are skipped, because they can't be matched to a
                // connection.
                if (!string.IsNullOrEmpty(lvi.SiteUrl)) // sanity check
                {
                    var connection = connections.FirstOrDefault(c => Utils.AreSiteUrlsEqual(c.SiteUrl, lvi.SiteUrl));
                    if (connection == null)
                    {
                        // Example: two list views in one query both point to an unknown site. The
                        // first creates a connection here and adds it to the list. The second then
                        // finds that connection through FirstOrDefault and reuses it.
                        connection = new SPSiteConnection(lvi.ConnectionName, lvi.SiteUrl);
                        connections.Add(connection);
                    }

                    var lv = new SPSiteListView(lvi.ListId, lvi.ListName, lvi.ViewId, lvi.ViewName)
                    {
                        SiteConnection = connection,
                        FieldMappings = lvi.FieldMappings
                    };
                    result.Add(lv);
                }
            }
            return result;
        }

        /// <summary>
        /// Rebuilds the filter as a Query. A null filter list gives an empty Query rather than
        /// null.
        /// </summary>
        private static Query GetO365Query(IEnumerable<FilterInfo> filters)
        {
            var query = new Query();
            foreach (var filter in filters ?? Enumerable.Empty<FilterInfo>())
            {
                // Each predicate is appended with its own saved conjunction, in the order stored,
                // so the order of the filters in the JSON decides how they are combined.
                var predicate = new Predicate(filter.ColumnName, filter.ColumnType, filter.Comparison, filter.Value, true);
                query.AddPredicate(filter.Conjunction, predicate);
            }
            return query;
        }
    }

    /// <summary>
    /// Top-level JSON record for one saved query. Because the class is a DataContract, Json.NET
    /// writes only the members marked with DataMember, under the names given there.
    /// </summary>
    [DataContract]
    public class ImportQueryInfo
    {
        /// <summary>
        /// Parameterless constructor used when deserializing.
        /// </summary>
        public ImportQueryInfo() { }

        /// <summary>
        /// Flattens a view model into its name, filter type, list views and conditions.
        /// QueryListViews and Conditions must not be null, because Select would throw on them.
        /// </summary>
        public ImportQueryInfo(QueryViewModel query)
        {
            Name = query.Name;
            FilterType = query.FilterType;
            ListViews = query.QueryListViews.Select(lv => new ListViewInfo(lv)).ToList();
            Filters = query.Conditions.Select(c => new FilterInfo(c)).ToList();
        }

        [DataMember(Name = "name")]
        public string Name { get; set; }

        /// <summary>
        /// The filter type is written through a custom string-enum converter instead of as a
        /// number.
        /// </summary>
        [DataMember(Name = "filterType")]
        [JsonConverter(typeof(StringEnumConverterWithDefault<QueryFilterType>))]
        public QueryFilterType FilterType { get; set; }

        [DataMember(Name = "listViews")]
        public List<ListViewInfo> ListViews { get; set; }

        [DataMember(Name = "filters")]
        public List<FilterInfo> Filters { get; set; }
    }

    /// <summary>
    /// JSON form of one list view and its site. The string members default to empty, so a key
    /// missing from older JSON leaves an empty string instead of null.
    /// </summary>
    [DataContract]
    public class ListViewInfo
    {
        [DataMember(Name = "siteName")]
        public string ConnectionName { get; set; } = string.Empty;

        [DataMember(Name = "siteUrl")]
        public string SiteUrl { get; set; } = string.Empty;

        [DataMember(Name = "listId")]
        public string ListId { get; set; } = string.Empty;

        [DataMember(Name = "listName")]
        public string ListName { get; set; } = string.Empty;

        [DataMember(Name = "viewId")]
        public string ViewId { get; set; } = string.Empty;

        [DataMember(Name = "viewName")]
        public string ViewName { get; set; } = string.Empty;

        internal ListViewInfo() { }

        internal ListViewInfo(SPSiteListView listView)
        {
            ConnectionName = listView.SiteConnection.DisplayName;
            SiteUrl = listView.SiteConnection.SiteUrl;
            ListId = listView.ListID;
            ListName = listView.ListDisplayName;
            ViewId = listView.ViewID;
            ViewName = listView.ViewDisplayName;
            FieldMappings = listView.FieldMappings.ToList();
        }

        /// <summary>
        /// This member has no initializer, so it stays null when the key is missing from the JSON.
        /// </summary>
        [DataMember(Name = "mappings")]
        public List<SPFieldMapping> FieldMappings { get; set; }
    }

    /// <summary>
    /// JSON form of one filter condition. It holds the predicate's fields together with the
    /// conjunction that joins it to the filters before it.
    /// </summary>
    [DataContract]
    public class FilterInfo
    {
        [DataMember(Name = "columnName")]
        public string ColumnName { get; set; } = string.Empty;

        [DataMember(Name = "columnType")]
        public string ColumnType { get; set; } = string.Empty;

        /// <summary>
        /// Both enums are written through the custom string-enum converter.
        /// </summary>
        [DataMember(Name = "conjunction"), JsonConverter(typeof(StringEnumConverterWithDefault<Query.Conjunctions>))]
        public Query.Conjunctions Conjunction { get; set; }

        [DataMember(Name = "comparison"), JsonConverter(typeof(StringEnumConverterWithDefault<Predicate.Comparisons>))]
        public Predicate.Comparisons Comparison { get; set; }

        [DataMember(Name = "value")]
        public string Value { get; set; } = string.Empty;

        public FilterInfo() { }

        /// <summary>
        /// Copies the condition's conjunction and its predicate's name, type, comparison and value.
        /// This is the reverse of the Predicate constructor call in GetO365Query.
        /// </summary>
        public FilterInfo(Condition condition)
        {
            Conjunction = condition.Conjunction;
            Predicate predicate = condition.Predicate;
            ColumnName = predicate.Name;
            ColumnType = predicate.Type;
            Comparison = predicate.Comparison;
            Value = predicate.Value;
        }
    }
}
