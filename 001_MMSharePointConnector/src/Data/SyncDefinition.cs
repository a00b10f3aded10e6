/*
 * Holds the settings of one SharePoint map part: its kind, name, filter XML, search flags, object
 * types, site connections and site list views. The settings are kept on a topic in two attributes.
 * One holds the whole object as XmlSerializer XML; the other holds each list view's field mappings
 * as JSON, keyed by list ID and view ID. ReadSyncDefinition loads the XML, then joins the mappings
 * back onto the list views by those IDs. StoreSyncDef writes both attributes, and StoreWithTopic
 * can wrap that in a map transaction. The validation methods keep SiteListViews and
 * SiteConnections in step by site URL.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;

using Elnerex.MindManager.Interop;
using Newtonsoft.Json;
using O365Comm.Connectors;

using MindManagerMap = Elnerex.MindManager.Interop.Map;
using MMSharePointConnector.MMHelpers;
using MMSharePointConnector.SiteConnections;
using static O365Comm.Connectors.List;
using Newtonsoft.Json.Converters;
using System.Xml.Serialization;
using System.Xml;
using System.Text;
using Elnerex.IO.Utilities;
using System.Collections;
using MMSharePointConnector.Properties;
using MMSharePointConnector.UI_Components.View_Models;

namespace MMSharePointConnector.Data
{
    [Serializable]
    public class SyncDefinition
    {
        private SyncDefinitionType _syncDefType;
        private string _displayName = string.Empty;
        private string _customFilterXML = string.Empty;
        private string _summary = string.Empty;
        private GroupingManager.PreDefinedGroupingSet _groupings;
        private List<ListTypes> _objectTypes = new List<ListTypes>();
        private SPSiteConnections _siteConnections = new SPSiteConnections();
        private List<SPSiteListView> _siteListViews = new List<SPSiteListView>();
        private bool _includeSubSites;
        private bool _useSQLSearch;
        /// <summary>
        /// A new definition searches the site only, unless this is changed.
        /// </summary>
        private bool _searchSiteOnly = true;
        private bool _searchAllDefinedSites = false;
        private bool _allowEditSiteConnections = true;

        /// <summary>
        /// Parameterless constructor, which XmlSerializer needs to build instances when loading.
        /// </summary>
        public SyncDefinition()
        {

        }

        /// <summary>
        /// Sets the default map part name and the default object types for the given kind.
        /// </summary>
        public SyncDefinition(SyncDefinitionType syncDefType)
        {
            _syncDefType = syncDefType;
            _displayName = getDefaultSyncDefDisplayName(_syncDefType);
            populateDefaultObjectTypes(_syncDefType);
        }

        // map name
        public string DisplayName
        {
            get
            {
                // A stored name takes precedence over the fallback below. Setting null or empty
                // brings the fallback back.
                if (!string.IsNullOrEmpty(_displayName))
                {
                    return _displayName;
                }
                else
                {
                    // The fallback applies only when there is exactly one object type. With zero
                    // types, several types, or a type with no case below, the name is an empty
                    // string.
                    if (ObjectTypes != null && ObjectTypes.Count == 1)
                    {
                        // populate from object type
                        switch (ObjectTypes[0])
                        {
                            case ListTypes.Calendar:
                                return Properties.Resources.Wiz_SelectListType_Calendar;
                            case ListTypes.Issues:
                                return Properties.Resources.Wiz_SelectListType_Tasks;
                            case ListTypes.Issue:
                                return Properties.Resources.Wiz_SelectListType_Issues;
                            case ListTypes.Documents:
                                return Properties.Resources.Wiz_SelectListType_Docs;
                            case ListTypes.PictureLibrary:
                                return Properties.Resources.Wiz_SelectListType_Images;
                            case ListTypes.Generic:
                                return Properties.Resources.Wiz_SelectListType_Custom;
                            case ListTypes.Announcements:
                                return Properties.Resources.Wiz_SelectListType_Announcements;
                            case ListTypes.Links:
                                return Properties.Resources.Wiz_SelectListType_Links;
                        }
                    }
                    return string.Empty;
                }
            }
            set
            {
                _displayName = value;
            }
        }

        // Simples properties
        public string Summary
        {
            get
            {
                return _summary;
            }
            set
            {
                _summary = value;
            }
        }

        public string CustomFilterXML
        {
            get
            {
                return _customFilterXML;
            }

            set
            {
                // A null value is stored as empty, so GetQuery only has to test for blank text.
                _customFilterXML = value != null ? value : string.Empty;
            }
        }

  
        public bool IncludeSubSites
        {
            get
            {
                return _includeSubSites;
            }
            set
            {
                _includeSubSites = value;
            }
        }

        public bool UseSQLSearch
        {
            get
            {
                return _useSQLSearch;
            }
            set
            {
                _useSQLSearch = value;
            }
        }

        public bool SearchSiteOnly
        {
            get
            {
                return _searchSiteOnly;
            }
            set
            {
                _searchSiteOnly = value;
            }
        }
        public bool SearchAllDefinedSites
        {
            get
            {
                return _searchAllDefinedSites;
            }
            set
            {
                _searchAllDefinedSites = value;
            }
        }

        public bool AllowEditSiteConnections
        {
            get
            {
                return _allowEditSiteConnections;
            }
            set
            {
                _allowEditSiteConnections = value;
            }
        }

        public SyncDefinitionType SyncDefType
        {
            get
            {
                return _syncDefType;
            }
            set
            {
                _syncDefType = value;
            }
        }

        public QueryFilterType QueryFilterType { get; set; }

        public GroupingManager.PreDefinedGroupingSet PreDefinedGrouping
        {
            get
            {
                return _groupings;
            }
            set
            {
                _groupings = value;
            }
        }

        // Complex pieces
        public List<ListTypes> ObjectTypes
        {
            get
            {
                return _objectTypes;
            }

            // A null value is replaced with an empty list, so IncludesObjectType never sees a null
            // list after this setter runs.
            set
            {
                _objectTypes = value != null ? value : new List<ListTypes>();
            }
        }

        public SPSiteConnections SiteConnections
        {
            get
            {
                return _siteConnections;
            }
            set
            {
                _siteConnections = value;
            }
        }

        /// <summary>
        /// Site-Views definitions.
        /// </summary>
        public List<SPSiteListView> SiteListViews
        {
            get { return _siteListViews; }
            set { _siteListViews = value; }
        }

        public bool IncludesObjectType(ListTypes type)
        {
            return _objectTypes.Contains(type);
        }

        #region Helpers

        /// <summary>
        /// Stores the definition with the map part topic: in its own undoable map transaction, or
        /// directly when the caller already runs one (useTransaction false).
        /// </summary>
        public static bool StoreWithTopic(Topic aTopic, SyncDefinition syncDef, bool useTransaction = true)
        {
            // The caller is already inside a transaction, so the write happens directly and its
            // result is returned as is.
            if (!useTransaction)
                return SyncDefStorage.StoreSyncDef(aTopic, syncDef);

            // The storage object holds the topic, the definition and the result, because the
            // transaction callback only takes a document.
            var storage = new SyncDefStorage(aTopic, syncDef);
            TransactionManager.Instance.PerformTransaction(MMUtils.GetMapIdentifierFromTopic(aTopic), storage.Execute,
                Resources.UndoCaption_StoreSharePointSettings, true);
            // StoreResult starts out false. It stays false if Execute never ran or the store
            // failed.
            return storage.StoreResult;
        }

        //
        // Read general sync def info, site connections info and field mappings
        //
        public static SyncDefinition ReadSyncDefinition(Topic spaiMapPart)
        {
            // Returns null when the topic has no definition attribute. Errors while parsing the
            // XML are not caught here and reach the caller.
            SyncDefinition syncDefinition = null;
            string syncDefinitionString = MMTopic.GetTopicAttrVal(spaiMapPart, MMTopic.TopicAttrs.SyncDefinition);
            if (!string.IsNullOrEmpty(syncDefinitionString))
            {
                syncDefinition = LoadXML(syncDefinitionString);
                // The topic's title replaces the name loaded from the XML, so renaming the topic
                // in the map renames the part.
                syncDefinition.DisplayName = spaiMapPart.Title.Text;

                string mappingsString = MMTopic.GetTopicAttrVal(spaiMapPart, MMTopic.TopicAttrs.Mappings);
                if (!string.IsNullOrEmpty(mappingsString))
                {
                    try
                    {
                        // Only Json.NET errors are caught here. When the mappings can't be read,
                        // the definition is still returned, just without field mappings.
                        var mappingsList = JsonConvert.DeserializeObject<List<MappingSettings>>(mappingsString);
                        foreach(var setting in mappingsList)
                        {
                            if (setting.HasInfo())
                            {
                                // The mappings go to the first list view whose list ID and view ID
                                // both match the entry. Entries that match no list view are
                                // ignored.
                                var slv = syncDefinition.SiteListViews.Find(v => SPUtils.AreIdsEqual(v.ListID, setting.ListID) && SPUtils.AreIdsEqual(v.ViewID, setting.ViewID));
                                if (slv != null)
                                {
                                    slv.FieldMappings = setting.FieldMappings;
                                }
                            }
                        }
                    }
                    catch(JsonException ex)
                    {
                        Logging.LogException(ex, "Error deserializing field mappings.");
                    }
                }
            }
            return syncDefinition;
        }

        /// <summary>
        /// JSON record linking one list view, by its IDs, to its field mappings. It is written and
        /// read in the Mappings topic attribute.
        /// </summary>
        [DataContract]
        private class MappingSettings
        {
            public MappingSettings()
            {
            }

            public MappingSettings(SPSiteListView slv)
            {
                ListID = slv.ListID;
                ViewID = slv.ViewID;
                FieldMappings = slv.FieldMappings;
            }

            [DataMember(Name = "listId")]
            public string ListID { get; set; }

            [DataMember(Name = "viewId")]
            public string ViewID { get; set; }

            [DataMember(Name = "mappings")]
            public List<SPFieldMapping> FieldMappings { get; set; }

            /// <summary>
            /// An entry is kept only when it has both IDs and at least one mapping. The same test
            /// filters entries when writing and when reading.
            /// </summary>
            internal bool HasInfo()
            {
                return !string.IsNullOrEmpty(ListID) && !string.IsNullOrEmpty(ViewID) && FieldMappings?.Any() == true;
            }
        }

        /// <summary>
        /// Runs StoreSyncDef as a transaction callback and keeps its result for StoreWithTopic to
        /// read.
        /// </summary>
        private class SyncDefStorage
        {
            //The topic on which we'll store the SyncDef.
            Topic _topicToUpdate = null;
            SyncDefinition _syncDef = null;

            internal bool StoreResult { get; private set; } = false;

            public SyncDefStorage(Topic topicToUpdate, SyncDefinition syncDef)
            {
                _topicToUpdate = topicToUpdate;
                _syncDef = syncDef;
            }

            /// <summary>
            /// The document argument is not used; the topic and definition come from the
            /// constructor.
            /// </summary>
            public void Execute(IDocument doc)
            {
                // Reset before each run, so a run that throws reports false and not an earlier
                // result.
                StoreResult = false;
                try
                {
                    StoreResult = StoreSyncDef(_topicToUpdate, _syncDef);
                }
                catch (Exception exception)
                {
                    ErrorHandling.HandleException(exception);
                }
            }

            //
            // Store general sync def info, site connections info and field mappings
            //
            public static bool StoreSyncDef(Topic aTopic, SyncDefinition syncDef)
            {
                // Start by reading the old title for error reporting.
                string oldDisplayName = MMTopic.GetTopicTitle(aTopic);
                // The title is read before the try block so the error message can name the part
                // even when a later step fails.
                bool success = true;
                try
                {
                    string syncDefinition = syncDef.GetXML();
                    MMTopic.SetTopicAttrVal(aTopic, MMTopic.TopicAttrs.SyncDefinition, syncDefinition);

                    var settings = new List<MappingSettings>();
                    foreach (var slv in syncDef.SiteListViews)
                    {
                        var ms = new MappingSettings(slv);
                        if (ms.HasInfo())
                        {
                            settings.Add(ms);
                        }
                    }

                    // When no list view has mappings, an empty string is written, which clears any
                    // mappings stored before.
                    string mappingsString = settings.Any() ? JsonConvert.SerializeObject(settings) : string.Empty;
                    MMTopic.SetTopicAttrVal(aTopic, MMTopic.TopicAttrs.Mappings, mappingsString);
                }
                catch (Exception exception)
                {
                    success = false;
                    ErrorHandling.HandleException(exception,
                                                  Utils.StringFormat(Resources.ErrMsg_EditMapPart, oldDisplayName, exception.Message),
                                                  true);
                }
                return success;
            }
        }

        /// <summary>
        /// Turns the topic's XML back into a definition. It then normalizes every list ID and view
        /// ID with SPUtils.NormalizeId, so the later SPUtils.AreIdsEqual lookups compare normalized
        /// forms.
        /// </summary>
        private static SyncDefinition LoadXML(string xmlRepresentation)
        {
            SyncDefinition syncDefinition = null;
            XmlSerializer serializer = new XmlSerializer(typeof(SyncDefinition));

            using (StringReader reader = new StringReader(xmlRepresentation))
            {
                syncDefinition = (SyncDefinition)serializer.Deserialize(reader);

                // definition types that are not known are treated as "SharePointList",
                // which keeps older serialized definitions working
                if (syncDefinition.SyncDefType != SyncDefinitionType.SharePointSearch &&
                    syncDefinition.SyncDefType != SyncDefinitionType.ImportCategories &&
                    syncDefinition.SyncDefType != SyncDefinitionType.ImportResources &&
                    syncDefinition.SyncDefType != SyncDefinitionType.SharePointList &&
                    syncDefinition.SyncDefType != SyncDefinitionType.SiteExplorer)
                {
                    syncDefinition.SyncDefType = SyncDefinitionType.SharePointList;
                }
                    
            }
            
            if (syncDefinition != null)
            {
                syncDefinition.SiteListViews?.ForEach(listView =>
                {
                    listView.ListID = SPUtils.NormalizeId(listView.ListID);
                    listView.ViewID = SPUtils.NormalizeId(listView.ViewID);
                });
            }
            else
            {
                // A null result becomes an empty definition, so this method never returns null.
                syncDefinition = new SyncDefinition();
            }
            
            return syncDefinition;
        }

        private string GetXML()
        {
            string xmlRepresentation = string.Empty;
            // UnicodeEncoding(false, false) writes little-endian UTF-16 with no byte order mark.
            // This matches Encoding.Unicode below, so the decoded string does not start with a BOM
            // character.
            XmlWriterSettings settings = new XmlWriterSettings()
            {
                Indent = false,
                Encoding = new UnicodeEncoding(false, false), //ie no byte order mark
                NewLineOnAttributes = false
            };

            using (MemoryStream memoryStream = new MemoryStream())
            using (XmlWriter writer = XmlWriter.Create(memoryStream, settings))
            {
                XmlSerializer serializer = new XmlSerializer(this.GetType());
                serializer.Serialize(writer, this);

                // The whole stream is decoded with the same encoding the writer used.
                xmlRepresentation = Encoding.Unicode.GetString(memoryStream.ToArray());
            }

            return xmlRepresentation;
        }

        /// <summary>
        /// Returns null when no custom filter is set. Malformed filter XML makes LoadXml throw to
        /// the caller.
        /// </summary>
        public Query GetQuery()
        {
            Query query = null;
            if (!Utils.IsBlank(CustomFilterXML))
            {
                // With a null XmlResolver, external resources such as DTDs are not fetched while
                // the filter is parsed.
                XmlDocument document = new XmlDocument { XmlResolver = null };
                document.LoadXml(CustomFilterXML);

                query = new Query(document.DocumentElement);
                // SearchSiteOnly is saved as a separate member of the definition, not inside the
                // filter XML, so it is copied onto the query here.
                query.SearchSiteOnly = this.SearchSiteOnly;
            }

            return query;
        }

        /// <summary>
        /// Writes the field directly, so a null query clears the filter. If ToXml fails, the error
        /// is logged and the filter is cleared.
        /// </summary>
        public void SetQuery(Query aQuery)
        {
            if (aQuery == null)
            {
                _customFilterXML = string.Empty;
                return;
            }

            try
            {
                _customFilterXML = aQuery.ToXml();
            }
            catch (Exception exception)
            {
                Logging.LogException(exception);
                _customFilterXML = string.Empty;
            }
        }

        /// <summary>
        /// This is an iterator: nothing runs until the caller enumerates it, and the schema is
        /// checked at that point.
        /// </summary>
        public IEnumerable<SPFieldMapping> GetFieldMappings(List spList, bool validateFields = true)
        {
            if (spList is null)
            {
                yield break;
            }
            // Only the first list view with a matching list ID is used; its view ID is not
            // checked.
            var allMappings = this.SiteListViews.FirstOrDefault(slv => SPUtils.AreIdsEqual(spList.ID, slv.ListID))?.FieldMappings;
            if (allMappings?.Any() == true)
            {
                bool dirtySchema = spList.IsSchemaDirty;
                foreach(var mapping in allMappings)
                {
                    // Every mapping is returned when validation is off or the list's schema is
                    // dirty. Otherwise only mappings whose InternalName is in the list's schema
                    // are returned. Example: mappings for columns A and B, where the schema has
                    // only A, gives just A.
                    if ((!validateFields) || dirtySchema || spList.SchemaContainsColumn(mapping.InternalName, true))
                    {
                        yield return mapping;
                    }
                }
            }
        }

        /// <summary>
        /// Finds the list view entry with the same list ID, then the list view in spList with that
        /// entry's view ID. Returns null when the list is null, no entry matches, the view ID is
        /// empty, or no view matches.
        /// </summary>
        public View FindView(List spList)
        {
            if (spList == null)
            {
                return null;
            }

            string viewId = SiteListViews.FirstOrDefault(slv => SPUtils.AreIdsEqual(spList.ID, slv.ListID))?.ViewID;
            if (string.IsNullOrEmpty(viewId))
            {
                return null;
            }

            return spList.Views.FirstOrDefault(v => SPUtils.AreIdsEqual(viewId, v.ID));
        }

        //
        // Check that all SiteListViews have associated SiteConnections. If we find this is true -> return true; if false -> param addNonExistentConnection decides whether to add/remove SPSiteListView
        //
        public bool ValidateSiteListViews(bool addNonExistentConnection)
        {
            // Returns true only when every list view's site URL is already among the connections.
            // Example: three views where the second view's site is missing and
            // addNonExistentConnection is false: that view is removed, two remain, and the method
            // returns false. With true, the view's own connection object is added instead, and the
            // result is still false.
            bool isValid = true;

            // iterate backwards in SiteListViews so that we don't run into problems deleting members while iterating
            for (int slvInd = _siteListViews.Count - 1; slvInd >= 0; slvInd--)
            {
                SPSiteListView siteListView = _siteListViews[slvInd];
                if (!_siteConnections.ContainsSiteConnectionUrl(siteListView.SiteConnection.SiteUrl, true))
                {
                    if (addNonExistentConnection)
                    { // SiteConnection not found -> if true then add 
                        _siteConnections.AddSiteConnection(siteListView.SiteConnection, false);
                        isValid = false;
                    }
                    else
                    {
                        _siteListViews.RemoveAt(slvInd);  
                        isValid = false;
                    }
                }
            }
            return isValid;
        }

        //
        // Check that all SiteConnections have associated SPSiteListViews.  If we find this is true -> return true; 
        // if false -> param isChanged is set to true, signifying that something has been deleted from the sync 
        // def, so it must be flagged for saving.
        //
        public bool ValidateSiteConnections(out bool isChanged)
        {
            // The lookup groups list views by their exact SiteUrl string. The checks below use
            // URL-aware comparisons instead.
            var siteUrlToListViews = SiteListViews.ToLookup(slv => slv.SiteConnection.SiteUrl);
            List<string> siteUrls = siteUrlToListViews.Select(u => u.Key).ToList();

            // isChanged starts from whether RemoveDuplicates removed anything.
            isChanged = _siteConnections.RemoveDuplicates();

            // remove sites (which must have no site list view) from the site connections
            // iterate backwards in SiteConnections so that we don't run into problems deleting members while iterating
            for (int conInd = _siteConnections.Items.Count - 1; conInd > -1; conInd--)
            {
                SPSiteConnection siteConnection = _siteConnections.Items[conInd];
                // Example: views on sites A and B, connections to A and C. C has no view and is
                // removed here. B is added by the loop below. isChanged becomes true, and the
                // method returns true.
                if (!siteUrls.Any(u => Utils.AreSiteUrlsEqual(u, siteConnection.SiteUrl)))
                { // this site connection has no associate list view, so remove
                    _siteConnections.Items.RemoveAt(conInd);
                    isChanged = true;
                }
            }

            // add any sites that do not have a site connection yet
            foreach(var site in siteUrlToListViews)
            {
                if (!_siteConnections.ContainsSiteConnectionUrl(site.Key, true))
                { // site connection not found -> add 
                    // The connection object of the first list view on that site is added.
                    _siteConnections.AddSiteConnection(site.First().SiteConnection, false);
                    isChanged = true;
                }
            }

            // The result only says whether both collections are non-empty after the cleanup. What
            // changed is reported through isChanged.
            return SiteListViews.Any() && _siteConnections.Items.Any();
        }

        /// <summary>
        /// Read-only check: it returns false when there are no list views, or when any view's site
        /// URL has no connection. Unlike the Validate methods, it changes nothing.
        /// </summary>
        public bool IsValid()
        {
            if (!SiteListViews.Any())
            {
                return false;
            }

            foreach (SPSiteListView siteListView in _siteListViews)
            {
                // just return false at the first problem if the Site Url doesn't appear in the SiteConnections list.
                if (!_siteConnections.ContainsSiteConnectionUrl(siteListView.SiteConnection.SiteUrl, true))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Kinds not listed, such as SiteExplorer, get an empty name, so DisplayName falls back to
        /// the name from the object type.
        /// </summary>
        private string getDefaultSyncDefDisplayName(SyncDefinitionType syncDefType)
        {
            string syncDefName = string.Empty;
            switch (syncDefType)
            {
                case SyncDefinitionType.SharePointList:
                    syncDefName = Resources.MapPartName_SPList;
                    break;
                case SyncDefinitionType.SharePointSearch:
                    syncDefName = Resources.MapPartName_SPSearch;
                    break;
                case SyncDefinitionType.ImportResources:
                    syncDefName = Resources.MapPartName_ImportResources;
                    break;
                case SyncDefinitionType.ImportCategories:
                    syncDefName = Resources.MapPartName_ImportCategories;
                    break;               

            }
            return syncDefName;
        }

        /// <summary>
        /// Only ImportCategories starts with an object type. Every other kind starts with an empty
        /// list.
        /// </summary>
        private void populateDefaultObjectTypes(SyncDefinitionType syncDefType)
        {
            if (syncDefType == SyncDefinitionType.ImportCategories)
            {
                _objectTypes.Add(ListTypes.Issues);
            }
        }
    }
    #endregion
}
