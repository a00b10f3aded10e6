/*
 * Static helpers that read and change the state of mind-map topics linked to SharePoint items.
 * Most per-topic metadata is kept as string attributes in the MMUtils.SpaiAttrNameSpace namespace.
 * Each attribute is keyed by a TopicAttrs member name and read or written through GetTopicAttrVal
 * and SetTopicAttrVal; dates and booleans are stored with ToString and parsed back by the matching
 * getters. Other helpers work on the topic's COM sub-objects (title, notes, font, hyperlinks, text
 * labels, task), wrapping them so they are released after use. Classification methods such as
 * IsSynchronizedTopic combine attribute values with the topic's business type URI, and qualified
 * keys join map identifier, topic guid and operation with a delimiter.
 */
using System;
using System.Linq;
using O365Comm.Connectors;
using O365Comm.Columns;
using O365Comm.Utilities;
using Elnerex.MindManager.Interop;
using Elnerex;
using MMSharePointConnector.Data;
using MMSharePointConnector.SiteConnections;
using System.IO;
using MMSharePointConnector.Properties;
using System.Collections.Generic;
using static MMSharePointConnector.CommandErrors;

namespace MMSharePointConnector.MMHelpers
{
    public partial class MMTopic
    {
        /// <summary>
        /// Member names, not numbers, become the stored attribute names through ToString, so
        /// renaming a member means values already saved under the old name are no longer found.
        /// </summary>
        public enum TopicAttrs
        {
            InFirstRefresh = 0,
            DeletedTopics,
            ErrorDetails,
            SiteConnectionID,
            ItemURL,
            SiteURL,
            QualifiedServerID,
            ServerID,
            SiteID,
            ListID,
            ListURL,
            ListType,
            ObjectType,
            ServerURL,
            LastModified,
            UnreadProps,
            SPViewID,
            FieldSwitches,
            FolderPath,
            MapPartPath,
            GroupingDefinition,
            SyncDefinition,
            LastRefreshed,
            GroupingType,
            SpaiMapPartGuid,
            IsSPFolder,
            CurrentDateChange,
            LastReadDateChange,
            ItemEditUrl,
            ItemViewUrl,
            SPPriorityDisplayName,
            SiteListPath,
            Mappings
        };

        public delegate void TopicCallback(Topic aTopic, object[] parameters);

        /// <summary>
        /// Attribute namespace whose presence on a topic is what IsJCVTopic tests for.
        /// </summary>
        private static string _jcvNameSpace = "http://schemas.ixbevia.com/JCVGantt";
        /// <summary>
        /// Attribute namespace whose presence on a topic is what IsPTMTopic tests for.
        /// </summary>
        private static string _ptmAttrNameSpace = "http://schemas.ixbevia.com/PTMAddin";

        /// <summary>
        /// Logical task column names. GetTaskColumns replaces AssignedTo and Categories with the
        /// list's own column names and passes the rest through unchanged.
        /// </summary>
        private static readonly string[] c_taskColumns = new string[]
        {
            "PercentComplete",
            "Priority",
            "StartDate",
            "DueDate",
            "AssignedTo",
            "Categories"
        };

        /// <summary>
        /// Joins the three parts of a qualified topic key. ParseQualifiedTopicKey splits on every
        /// occurrence and takes parts by position, so the parts themselves must not contain this
        /// character.
        /// </summary>
        public const string QualifiedKeyDelim = "?";


        #region Public Methods

        /// <summary>
        /// Unread state is shown as a bold title. Blank titles are left alone, and the font is
        /// changed only when the title currently reads as unread, so repeated calls have no further
        /// effect.
        /// </summary>
        public static void MarkRead(Topic aTopic)
        {
            if (GetTopicTitle(aTopic).Trim().Length > 0)
            {
                if (TitleIsMarkedUnread(aTopic))
                {
                    // Remove the Bold property from the font
                    using (var font = ComUtilities.CreateComObjectWrapper(aTopic.Font))
                        font.Item.Bold = false;
                }
            }
        }

        /// <summary>
        /// Mirror of MarkRead: bold is switched on only for a non-blank title that does not already
        /// read as unread.
        /// </summary>
        public static void MarkUnread(Topic aTopic)
        {
            if (GetTopicTitle(aTopic).Trim().Length > 0)
            {
                if (!TitleIsMarkedUnread(aTopic))
                {
                    // Set the Bold property on the font
                    using (var font = ComUtilities.CreateComObjectWrapper(aTopic.Font))
                        font.Item.Bold = true;
                }
            }
        }


        /// <summary>
        /// Blank titles always count as read. Otherwise the plain title text is removed from the
        /// RTF before searching for the literal "\b\" sequence, so that sequence appearing inside
        /// the title's own text cannot produce a match.
        /// </summary>
        public static bool TitleIsMarkedUnread(Topic aTopic)
        {
            bool result;
            string topicTitle = GetTopicTitle(aTopic);
            if (topicTitle.Trim().Length > 0)
            {
                // This is a bit of a hack, because the Elnerex API provides no clean way to see if a Topic title
                // is bold. We could check by getting the Font object from the Topic, but we also need to verify
                // that the bold setting is a title bold and not a bolded link or some other character set.
                using (var title = ComUtilities.CreateComObjectWrapper(aTopic.Title))
                    result = title.Item.TextRTF.Replace(topicTitle, string.Empty).Contains(@"\b\");
            }
            else
            {
                return false;
            }
            return result;
        }

        /// <summary>
        /// Returns an empty string when the notes object is invalid or empty. The html flag chooses
        /// between the XHTML and the plain-text form.
        /// </summary>
        public static string GetTopicNotes(Topic topic, bool html = false)
        {
            string notes = string.Empty;

            using (var tpcNotes = ComUtilities.CreateComObjectWrapper(topic.Notes))
            {
                if (tpcNotes.IsValid && !tpcNotes.Item.IsEmpty)
                    notes = (html) ? tpcNotes.Item.TextXHTML : tpcNotes.Item.Text;
            }

            return notes;
        }

        /// <summary>
        /// Copies an item column into the topic notes, using XHTML when SPUtils.HasHtmlContent says
        /// so and plain text otherwise, and writes only when the value differs from the current
        /// notes. Read-only notes are unlocked for the write. The finally block restores the
        /// original flag and releases the notes object even if a write throws. isNotesReadOnly
        /// reports the state before the call.
        /// </summary>
        public static void SetTopicNotes(Topic aTopic, Item spItem, BaseColumn column, out bool isNotesReadOnly)
        {
            var noteManager = aTopic.Notes;
            isNotesReadOnly = noteManager.ReadOnly;

            // A null column value is treated as empty, so a cleared column clears plain-text
            // notes.
            string value = spItem.GetAttributeValue(column, true) ?? string.Empty;

            bool hasHtmlContent = SPUtils.HasHtmlContent(spItem, column.Name, value);

            try
            {
                if (hasHtmlContent)
                {
                    if (value != noteManager.TextXHTML)
                    {
                        if (isNotesReadOnly)
                            noteManager.ReadOnly = false;

                        // Relative URLs in the HTML are rewritten through the item before the text
                        // is stored.
                        value = SPUtils.ReplaceRelativeUrl(spItem, value);

                        if (!string.IsNullOrEmpty(value))
                        {
                            // The XHTML is committed before ReplaceUnsupportedImgTags works on the
                            // notes manager. The Commit after this branch also covers what that
                            // call or the empty-text branch changed.
                            noteManager.TextXHTML = value;
                            noteManager.Commit();
                            SPUtils.ReplaceUnsupportedImgTags(spItem, noteManager);
                        }
                        else
                            noteManager.Text = string.Empty;

                        noteManager.Commit();
                    }
                }
                else
                {
                    if (value != noteManager.Text)
                    {
                        if (isNotesReadOnly)
                            noteManager.ReadOnly = false;

                        noteManager.Text = value;
                        noteManager.Commit();
                    }
                }
            }
            finally
            {
                // Puts back the read-only state captured on entry, whichever branch unlocked it.
                if (isNotesReadOnly != noteManager.ReadOnly)
                    noteManager.ReadOnly = isNotesReadOnly;

                ComUtilities.Release(noteManager);
            }
        }

        /// <summary>
        /// Plain text has invalid characters removed before it is written, while RTF is written as
        /// given. A null readOnly leaves the lock state as it is. Exceptions are logged and not
        /// rethrown, so callers cannot tell that a write failed.
        /// </summary>
        public static void SetTopicTitle(Topic aTopic, string text, bool rtf = false, bool? readOnly = null)
        {
            try
            {
                using (var title = ComUtilities.CreateComObjectWrapper(aTopic.Title))
                {
                    if (!rtf)
                    {
                        if (title.Item.Text != text)
                        {
                            title.Item.Text = Utils.RemoveInvalidTopicTextCharacters(text);
                        }
                    }
                    else if (title.Item.TextRTF != text)
                    {
                        title.Item.TextRTF = text;
                    }

                    if (readOnly != null && title.Item.ReadOnly != readOnly.Value)
                        title.Item.ReadOnly = readOnly.Value;
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error setting topic title");
            }
        }

        public static void SetTopicAttrVal(Topic aTopic, TopicAttrs tpcAttr, string AttrVal)
        {
            SetTopicAttrVal(aTopic, tpcAttr.ToString(), AttrVal);
        }

        /// <summary>
        /// A null topic is a no-op here. The value goes through MMUtils.SetMMAttrVal into the
        /// shared attribute namespace.
        /// </summary>
        public static void SetTopicAttrVal(Topic aTopic, string AttrName, string AttrVal)
        {
            if (aTopic != null)
            {
                using (var topicAttrs = ComUtilities.CreateComObjectWrapper(aTopic[MMUtils.SpaiAttrNameSpace]))
                    MMUtils.SetMMAttrVal(topicAttrs.Item, AttrName, AttrVal);                
            }
        }

        /// <summary>
        /// DateTime.ToString uses the current culture, and GetModifiedDateTime parses with
        /// Convert.ToDateTime under the current culture as well, so the round trip depends on the
        /// culture staying the same.
        /// </summary>
        public static void SetModifiedDateTime(Topic aTopic, DateTime dt)
        {
            SetTopicAttrVal(aTopic, TopicAttrs.LastModified, dt.ToString());
        }

        /// <summary>
        /// Returns false for a null topic.
        /// </summary>
        public static bool HasTopicAttrVal(Topic aTopic, string AttrName)
        {
            bool result = false;
            if (aTopic != null)
            {
                using (var topicAttrs = ComUtilities.CreateComObjectWrapper(aTopic[MMUtils.SpaiAttrNameSpace]))
                    result = MMUtils.HasMMAttrVal(topicAttrs.Item, AttrName);                
            }

            return result;
        }

        public static string GetTopicAttrVal(Topic aTopic, TopicAttrs tpcAttr)
        {
            return GetTopicAttrVal(aTopic, tpcAttr.ToString());
        }

        /// <summary>
        /// Requires a non-null topic, because the attribute namespace is read from it without a
        /// check.
        /// </summary>
        public static string GetTopicAttrVal(Topic aTopic, string AttrName)
        {
            using (var topicAttrs = ComUtilities.CreateComObjectWrapper(aTopic[MMUtils.SpaiAttrNameSpace]))
                return MMUtils.GetMMAttrVal(topicAttrs.Item, AttrName);            
        }

        /// <summary>
        /// Builds the container URI from the attribute stored under the literal name "ServerUri".
        /// </summary>
        public static Uri GetSPUri(Topic aTopic)
        {
            return O365Comm.Utilities.General.BuildContainerUri(GetTopicAttrVal(aTopic, "ServerUri"));
        }

        /// <summary>
        /// A blank value, and also text that cannot be parsed, both give DateTime.MinValue without
        /// logging.
        /// </summary>
        public static DateTime GetModifiedDateTime(Topic aTopic)
        {
            try
            {
                string strModDate = GetTopicAttrVal(aTopic, TopicAttrs.LastModified);
                if (Utils.IsBlank(strModDate))
                    return DateTime.MinValue;
                else
                    return Convert.ToDateTime(strModDate);
            }
            catch { return DateTime.MinValue; }
        }

        /// <summary>
        /// Looks the topic up by map and guid and returns an empty string when it is not found. The
        /// topic is released in finally, so the caller only receives the string.
        /// </summary>
        public static string GetTopicTitle(string mapIdentifier, string topicGuid)
        {
            Topic topic = null;
            string title = string.Empty;

            try
            {
                topic = MMUtils.FindTopicByGuid(mapIdentifier, topicGuid);
                if (topic != null)
                {
                    title = GetTopicTitle(topic);
                }
            }
            finally
            {
                ComUtilities.Release(topic);
            }

            return title;
        }


        public static string GetTopicTitle(Topic aTopic)
        {
            return aTopic.Text;
        }

        public static string GetTopicGuid(Topic aTopic)
        {
            return aTopic.Guid;
        }

        public static string GetTopicQualifiedSPID(Topic aTopic)
        {
            return GetTopicAttrVal(aTopic, TopicAttrs.QualifiedServerID);
        }

        public static string GetSPItemURL(Topic aTopic)
        {
            return GetTopicAttrVal(aTopic, TopicAttrs.ItemURL);
        }

        public static string GetErrorDetails(Topic aTopic)
        {
            return GetTopicAttrVal(aTopic, TopicAttrs.ErrorDetails);
        }

        /// <summary>
        /// True only when InFirstRefresh holds "False" in any letter case. A missing attribute
        /// (null) or "True" gives false.
        /// </summary>
        public static bool IsNotFirstRefresh(Topic aTopic)
        {
            return GetTopicAttrVal(aTopic, TopicAttrs.InFirstRefresh)?.Equals(bool.FalseString, StringComparison.InvariantCultureIgnoreCase) ?? false;
        }

        /// <summary>
        /// Collects the topics reached through outgoing dependencies. The worker skips any topic
        /// whose Guid is already in the list, so cycles end when recursive is set. Example: with
        /// A→B, B→C and C→B, a recursive call on A gives [B, C] and a non-recursive call gives [B].
        /// The start topic is added only if a chain leads back to it. The returned topics are not
        /// released here.
        /// </summary>
        public static List<Topic> GetOutgoingDependencies(Topic aTopic, bool recursive = false)
        {
            List<Topic> result = new List<Topic>();

            Action<List<Topic>, Topic> worker = null;

            worker = (queue, topic) =>
            {
                Topics outDependencies = topic.OutgoingDependencies;
                var newTopics = outDependencies.Cast<Topic>().Where(t => queue.FirstOrDefault(i => i.Guid == t.Guid) == null).ToList();
                queue.AddRange(newTopics);
                if (recursive)
                    newTopics.ForEach(t => worker(queue, t));

                // The dependency collection is released only after any recursion into its topics
                // has finished.
                ComUtilities.Release(outDependencies);
            };

            worker(result, aTopic);

            return result;
        }

        /// <summary>
        /// With QualifiedServerID blank, IsSynchronizedTopic and IsStandaloneSynchronizedTopic
        /// report false for this topic afterwards.
        /// </summary>
        public static void ClearSPIdentifiers(Topic aTopic)
        {
            SetTopicAttrVal(aTopic, TopicAttrs.QualifiedServerID, string.Empty);
            aTopic.RemoveControlStripType(SPAIControlStrips.GetExternalSPControlStripUri());
        }

        /// <summary>
        /// Removes both the view and the edit link recorded on the topic, then clears ItemURL.
        /// RemoveHyperLink parses each stored URL with new Uri whenever the topic has hyperlinks,
        /// so these attributes are expected to hold absolute URLs.
        /// </summary>
        public static void RemoveTopicSPHyperLink(Topic aTopic)
        {
            // Get current View link & remove it
            string strURL = GetTopicAttrVal(aTopic, TopicAttrs.ItemViewUrl);
            RemoveHyperLink(aTopic, strURL);

            // Repeat for the Edit link
            strURL = GetTopicAttrVal(aTopic, TopicAttrs.ItemEditUrl);
            RemoveHyperLink(aTopic, strURL);

            SetTopicAttrVal(aTopic, TopicAttrs.ItemURL, string.Empty);
        }

        /// <summary>
        /// Matches links by absolute URI, ignoring case, and removes only the first match. Remove
        /// is given the FindIndex result plus one, because this code treats the collection's
        /// positions as starting at 1.
        /// </summary>
        public static void RemoveHyperLink(Topic aTopic, string hyperLink)
        {
            if (aTopic.Hyperlinks.Count > 0)
            {
                Uri linkUri = new Uri(hyperLink.Trim());

                int hyperLinkIndex = aTopic.Hyperlinks.Cast<Hyperlink>().FindIndex(hyperlink =>
                    Uri.Compare(new Uri(hyperlink.Address.Trim()),
                        linkUri,
                        UriComponents.AbsoluteUri,
                        UriFormat.SafeUnescaped,
                        StringComparison.OrdinalIgnoreCase) == 0);

                if (hyperLinkIndex >= 0)
                    aTopic.Hyperlinks.Remove(hyperLinkIndex + 1);
            }
        }

        public static string CreateQualifiedTopicKey(Topic aTopic, SPOperation operation)
        {
            return CreateQualifiedTopicKey(MMUtils.GetMapIdentifierFromTopic(aTopic), aTopic.Guid, operation);
        }

        /// <summary>
        /// Example: map identifier "M" and guid "G" give "M?G?" followed by the operation's enum
        /// name.
        /// </summary>
        public static string CreateQualifiedTopicKey(string mapIdentifier, string topicGuid, SPOperation operation)
        {
            return string.Concat(mapIdentifier, QualifiedKeyDelim, topicGuid, QualifiedKeyDelim, operation.ToString());
        }

        /// <summary>
        /// Missing parts keep their defaults, empty strings and SPOperation.Unknown, and each part
        /// is trimmed. Example: "M?G" gives map "M", guid "G" and operation Unknown. Parts after
        /// the third are ignored.
        /// </summary>
        public static void ParseQualifiedTopicKey(string qualifiedKey, out string mapIdentifier, out string topicGuid, out CommandErrors.SPOperation operation)
        {
            mapIdentifier = string.Empty;
            topicGuid = string.Empty;
            operation = CommandErrors.SPOperation.Unknown;

            string[] qualTopicParts = qualifiedKey.Split(QualifiedKeyDelim.ToCharArray());
            if (qualTopicParts.Length > 0)
                mapIdentifier = qualTopicParts[0].Trim();
            if (qualTopicParts.Length > 1)
                topicGuid = qualTopicParts[1].Trim();
            if (qualTopicParts.Length > 2)
            {
                var opStr = qualTopicParts[2].Trim();
                operation = CommandErrors.StringToOperation(opStr);
            }
        }

        /// <summary>
        /// Collects the SiteUrl of every connection and defers the check to MapPartUsesSiteUrls.
        /// </summary>
        public static bool MapPartUsesSites(Topic mapPart, SPSiteConnections siteConnections)
        {
            List<string> urls = new List<string>();

            foreach (SPSiteConnection siteConn in siteConnections.Items)
                urls.Add(siteConn.SiteUrl);

            return MapPartUsesSiteUrls(mapPart, urls);
        }


        /// <summary>
        /// A connector map part is checked against the site connections in its own sync definition,
        /// passing the negation of IncludeSubSites. A standalone synchronized topic matches when
        /// its ServerURL attribute equals one of the URLs exactly, with List.Contains and so
        /// case-sensitive. Any other topic gives false, and exceptions are logged and give false.
        /// </summary>
        public static bool MapPartUsesSiteUrls(Topic mapPart, List<string> urls)
        {
            bool result = false;
            try
            {
                SyncDefinition mapPartSyncDef = null;

                //The mapPart is the Parent Topic
                if (mapPart != null)
                {
                    if (IsSPAIMapPart(mapPart))
                    {                        
                        //This will return the Parent Topic SyncDef
                        mapPartSyncDef = MMUtils.GetSyncDefinition(mapPart, true);

                        if (mapPartSyncDef != null)
                            result = mapPartSyncDef.SiteConnections.ContainsMatchingSiteConnections(urls, !mapPartSyncDef.IncludeSubSites);
                    }
                    else if (IsStandaloneSynchronizedTopic(mapPart))
                    {
                        string siteUrl = GetTopicAttrVal(mapPart, TopicAttrs.ServerURL);
                        result = urls.Contains(siteUrl);
                    }
                }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error checking to see if the Map Part uses one of the passed in SiteConnections");
            }

            return result;
        }
        
        public static void SetErrorDetails(Topic aTopic, string errorDetails)
        {
            SetTopicAttrVal(aTopic, TopicAttrs.ErrorDetails, errorDetails);
        }

        public static void SetLastRefreshed(Topic aTopic, DateTime dt)
        {
            SetTopicAttrVal(aTopic, TopicAttrs.LastRefreshed, dt.ToString());
        }

        public static void SetCurrentDateChange(Topic aTopic, DateTime dt)
        {
            SetTopicAttrVal(aTopic, TopicAttrs.CurrentDateChange, dt.ToString());
        }


        /// <summary>
        /// A missing attribute converts to DateTime.MinValue. Text that cannot be parsed, including
        /// an empty string, is logged and also gives MinValue.
        /// </summary>
        public static DateTime GetCurrentDateChange(Topic aTopic)
        {
            DateTime dt = DateTime.MinValue;

            try
            {
                dt = Convert.ToDateTime(GetTopicAttrVal(aTopic, TopicAttrs.CurrentDateChange));
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error getting the marked unread date");
            }

            return dt;
        }

        public static void SetLastReadDateChange(Topic aTopic, DateTime dt)
        {
            SetTopicAttrVal(aTopic, TopicAttrs.LastReadDateChange, dt.ToString());
        }


        /// <summary>
        /// Same conversion and fallbacks as GetCurrentDateChange, applied to LastReadDateChange.
        /// </summary>
        public static DateTime GetLastReadDateChange(Topic aTopic)
        {
            DateTime dt = DateTime.MinValue;

            try
            {
                dt = Convert.ToDateTime(GetTopicAttrVal(aTopic, TopicAttrs.LastReadDateChange));
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error getting the marked read date");
            }

            return dt;
        }


        public static void ClearErrorDetails(Topic aTopic)
        {
            SetErrorDetails(aTopic, string.Empty);
        }

        /// <summary>
        /// bool.ToString stores "True" or "False", which is the form IsNotFirstRefresh compares
        /// against bool.FalseString.
        /// </summary>
        public static void SetInFirstRefresh(Topic aTopic, bool value)
        {
            SetTopicAttrVal(aTopic, TopicAttrs.InFirstRefresh, value.ToString());
        }

        /// <summary>
        /// Any non-blank business type URI counts, not only the connector's own types.
        /// </summary>
        public static bool IsBusinessTopic(Topic aTopic)
        {
            bool isBusiness = false;
            if (aTopic != null && !string.IsNullOrEmpty(GetBussinesTypeUri(aTopic).Trim()))
                isBusiness = true;
            return isBusiness;
        }

        /// <summary>
        /// Walks up the parents until one carries the dashboard business type URI; the topic itself
        /// is not tested. Every ancestor fetched, including the match, is kept in a list and
        /// released in finally. Errors are logged and give false.
        /// </summary>
        public static bool IsDashboardChild(Topic aTopic)
        {
            bool isDashChild = false;
            List<Topic> ancestorTopics = new List<Topic>();
            try
            {
                string dashboardTopicUri = SPDashboardBusinessTopic.GetSPAIDashBusinessTopicUri();
                Topic parent = aTopic.ParentTopic;
                while (parent != null)
                {
                    ancestorTopics.Add(parent);
                    if (GetBussinesTypeUri(parent) == dashboardTopicUri)
                    {
                        isDashChild = true;
                        break;
                    }
                    parent = parent.ParentTopic;
                }

                return isDashChild;
            }
            catch (Exception ex)
            {
                Logging.LogException(ex);
                return false;
            }
            finally
            {
                ancestorTopics.ForEach(topic => ComUtilities.Release(topic));
            }
        }



        /// <summary>
        /// Returns false with a message when either lookup fails. matchingMap can be non-null even
        /// when the topic was not found.
        /// </summary>
        public static bool GetMapAndTopic(string mapID, string topicID, out IDocument matchingMap, out Topic matchingTopic, out string errMessage)
        {
            bool success = true;
            matchingMap = null;
            matchingTopic = null;
            errMessage = string.Empty;

            Logging.Log("Getting Item Map");
            Logging.Log("Map Guid is " + mapID);
            matchingMap = MMUtils.GetMap(mapID);
            if (matchingMap == null)
            {
                errMessage = "Could not find the map '" + mapID + "'";
                success = false;
            }
            else
            {
                Logging.Log("Getting Topic");
                Logging.Log("Topic Guid is " + topicID);
                matchingTopic = MMUtils.FindTopicByGuid(matchingMap, topicID);
                if (matchingTopic == null)
                {
                    errMessage = "Could not find the topic '" + topicID + "'";
                    success = false;
                }
            }

            return success;
        }

        /// <summary>
        /// Maps the task priority onto an option of the custom property named by the
        /// SPPriorityDisplayName attribute, and writes that option back as the property's value.
        /// The index is capped at the option count: priority index 5 with 3 options selects option
        /// 3. No priority or a missing property gives an empty string, and exceptions are logged
        /// and give an empty string.
        /// </summary>
        public static string GetSPPriorityFromCustomProperty(Topic aTopic)
        {
            string result = string.Empty;
            try
            {
                string strCustProp = GetTopicAttrVal(aTopic, TopicAttrs.SPPriorityDisplayName);

                using (var topicTask = ComUtilities.CreateComObjectWrapper(aTopic.Task))

                    //Need to check for the casting to be valid.
                    //Otherwise, we get a COM Exception
                    if (topicTask.Item.Priority != MmTaskPriority.mmTaskPriorityNone
                        && MMCustomProperties.DoesTopicCustPropExist(aTopic, strCustProp))
                    {
                        int mmPriority = MMUtils.GetPriorityIndex(topicTask.Item.Priority);

                        using (var mmTpcCustProp = ComUtilities.CreateComObjectWrapper(MMCustomProperties.GetCustProp(aTopic, strCustProp)))

                            if (mmTpcCustProp.Item != null)
                            {
                                if (mmPriority > mmTpcCustProp.Item.CustomPropertyFormat.GetListOptionCount())
                                    mmPriority = mmTpcCustProp.Item.CustomPropertyFormat.GetListOptionCount();

                                result = mmTpcCustProp.Item.CustomPropertyFormat.GetListOption(mmPriority);
                                mmTpcCustProp.Item.Value = result;
                            }
                    }
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error converting Topic priority to SP Priority");
            }

            return result;
        }

        /// <summary>
        /// Returns the names of text labels whose GroupId equals the categories marker group's id.
        /// The list is empty when the document or the group is not available. Each label is
        /// released after it is inspected.
        /// </summary>
        public static IEnumerable<string> GetSPCategoriesFromCustomProperty(Topic aTopic)
        {
            List<string> mmLabelList = new List<string>();

            using (var document = ComUtilities.CreateComObjectWrapper(aTopic.Document))
                if (document.IsValid)
                    using (var categoriesGrp = ComUtilities.CreateComObjectWrapper(MMUtils.FindCategoriesMarkerGroup(document.Item)))
                        if (categoriesGrp.IsValid)
                            using (var mmLabels = ComUtilities.CreateComObjectWrapper(aTopic.TextLabels))
                                foreach (TextLabel currentMMLabel in mmLabels.Item)
                                {
                                    if (currentMMLabel.GroupId == categoriesGrp.Item.GroupId)
                                        mmLabelList.Add(currentMMLabel.Name);
                                    ComUtilities.Release(currentMMLabel);
                                }
                            
            return mmLabelList;
        }

        /// <summary>
        /// This iterator runs lazily, so the document and label wrappers stay open until
        /// enumeration finishes or is disposed. Only labels whose group is found by
        /// FindMarkerGroupInfo are yielded. The TagInfo is built before its label is released.
        /// </summary>
        internal static IEnumerable<TagInfo> GetSPTags(Topic topic)
        {
            using (var document = ComUtilities.CreateComObjectWrapper(topic?.Document))
            {
                if (!document.IsValid)
                    yield break;
                using (var tags = ComUtilities.CreateComObjectWrapper(topic.TextLabels))
                {
                    foreach (TextLabel tag in tags.Item)
                    {
                        if (!string.IsNullOrEmpty(tag.GroupId) && MMUtils.FindMarkerGroupInfo(document.Item, tag.GroupId, true) != null)
                        {
                            TagInfo currentTag = new TagInfo(tag);
                            ComUtilities.Release(tag);
                            yield return currentTag;
                        }
                        else
                        {
                            ComUtilities.Release(tag);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gives the numeric value of the task priority enum, or 0 when reading it throws (the
        /// error is logged).
        /// </summary>
        public static int GetSPPriorityIndex(Topic aTopic)
        {
            int mmPriority = 0;

            try
            {
                using (var topicTask = ComUtilities.CreateComObjectWrapper(aTopic.Task))
                    mmPriority = Convert.ToInt16(topicTask.Item.Priority);
                
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error retrieving the topic priority index.");
            }

            return mmPriority;
        }

        /// <summary>
        /// Only document library items with a file extension and an existing icon file get an
        /// image. On failure the error is logged with the item name and rethrown.
        /// </summary>
        public static bool SetTopicImage(List spList, Item spItem, Topic aTopic)
        {
            bool success = true;

            try
            {
                //We only add a topic image for document library items
                if (SPUtils.GetListType(spList) == List.ListTypes.DocLibrary)
                {
                    string ext = spItem.FileExtension;
                    if (!Utils.IsBlank(ext))
                    {
                        string iconPath = MMUtils.GetFileTypeImagePath(ext, true);
                        if (!Utils.IsBlank(iconPath) && File.Exists(iconPath))
                        {
                            aTopic.CreateImage(iconPath);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                success = false;
                Logging.LogException(ex, "Error assigning topic image.  SPItem = " + spItem.DisplayName + ", Extension: " + spItem.FileExtension);
                throw ex;
            }

            return success;
        }

        /// <summary>
        /// The edit URL is always recorded. Settings.Default.DefaultItemURLIsEdit chooses which URL
        /// becomes the visible link. If the topic already has that link the method returns early,
        /// and ItemViewUrl is then not refreshed. Example: with the setting true, linkUrl is the
        /// edit URL and oldLinkUrl the view URL.
        /// </summary>
        public static void SetTopicHyperlink(Topic aTopic, Item spItem, List.ListTypes itemListType)
        {
            //we always save edit, because it works for either
            var editUrl = SPUtils.GetItemURL(spItem, SPUtils.SPItemUriType.EditUri);
            SetTopicAttrVal(aTopic, TopicAttrs.ItemEditUrl, editUrl);

            var linkUrl = SPUtils.GetItemURL(itemListType, spItem, Settings.Default.DefaultItemURLIsEdit);

            if (!Utils.IsBlank(linkUrl) && DoesTopicHaveHyperlink(aTopic, linkUrl))
                return;

            //We need to get rid of the last link
            var oldLinkUrl = SPUtils.GetItemURL(itemListType, spItem, !Settings.Default.DefaultItemURLIsEdit);
            if (!Utils.IsBlank(oldLinkUrl) && DoesTopicHaveHyperlink(aTopic, oldLinkUrl))
                RemoveHyperLink(aTopic, oldLinkUrl);

            var viewUrl = SPUtils.GetItemURL(spItem, SPUtils.SPItemUriType.ViewUri);
            SetTopicAttrVal(aTopic, TopicAttrs.ItemViewUrl, viewUrl);

            if (!Utils.IsBlank(linkUrl))
            {
                Logging.LogVerbose("Creating topic hyperlink using URL '" + linkUrl + "'.");
                aTopic.CreateHyperlink(linkUrl);
            }
        }

        /// <summary>
        /// Compares absolute URIs ignoring case. A stored address that cannot be parsed falls back
        /// to a case-insensitive string comparison, but linkAddress itself must parse or the method
        /// throws before any link is checked.
        /// </summary>
        public static bool DoesTopicHaveHyperlink(Topic aTopic, string linkAddress)
        {
            Uri linkUri = new Uri(linkAddress.Trim());

            return aTopic.Hyperlinks.Cast<Hyperlink>().FirstOrDefault(hyperlink =>
            {
                bool result = false;
                try
                {
                    result = Uri.Compare(
                               new Uri(hyperlink.Address.Trim()),
                               linkUri,
                               UriComponents.AbsoluteUri,
                               UriFormat.SafeUnescaped,
                               StringComparison.OrdinalIgnoreCase) == 0;
                }
                catch
                {
                    result = linkAddress.Equals(hyperlink.Address, StringComparison.OrdinalIgnoreCase);
                }

                return result;
            }) != null;
        }

        /// <summary>
        /// Every label of the marker group that differs from siteListPath is removed, then
        /// siteListPath is added if it is non-empty and missing. An empty siteListPath therefore
        /// only strips the group's labels.
        /// </summary>
        public static void UpdateTopicSharePointLocation(Topic aTopic, string siteListPath, MapMarkerGroup siteListMarkerGroup)
        {
            //
            // We always want one (and only) labelstyle marker associated with the 
            // topic.
            //
            foreach (IMapMarker mmLabel in siteListMarkerGroup)
            {
                if (mmLabel.Label != siteListPath)
                {
                    if (aTopic.TextLabels.ContainsTextLabel(mmLabel.Label))
                        aTopic.TextLabels.RemoveTextLabel(mmLabel.Label);
                }
            }

            if (!String.IsNullOrEmpty(siteListPath))
            {
                if (!aTopic.TextLabels.ContainsTextLabel(siteListPath))
                    ((ITextLabels)aTopic.TextLabels).AddTextLabel(siteListPath, false);
            }
        }

        /// <summary>
        /// PerformTopicTransaction runs disconnectFromSP with the disconnect undo caption from
        /// resources.
        /// </summary>
        public static void DisconnectFromSP(Topic aSPAITopic)
        {
            PerformTopicTransaction(aSPAITopic, disconnectFromSP, null, Resources.UndoCaption_DisconnectFromSP);
        }

        private static void disconnectFromSP(Topic aSPAITopic, object parms)
        {
            // Set the topic variation to regular to indicate the topic has been disconnected
            aSPAITopic.BusinessTopic.ConvertToRegular();

            // Get the list type before clearing the attribute
            List.ListTypes listType = MMUtils.StringToListType(GetTopicAttrVal(aSPAITopic, TopicAttrs.ListType));

            // Clearing QualifiedServerID makes the synchronization checks treat the topic as
            // unlinked. The read-only locks are then lifted using the list type read above.
            ClearSPIdentifiers(aSPAITopic);

            MMUtils.SetItemTopicReadOnlyState(aSPAITopic, false, listType);
            MMUtils.SetCustomPropertiesReadOnly(aSPAITopic, false);
        }

        /// <summary>
        /// All three required values are checked, and the method does not stop at the first one
        /// missing. errMessage keeps the last failure, so when several are blank it names the item
        /// ID. folderPath is read but a blank value is accepted.
        /// </summary>
        public static bool GetTopicSPIDProperties(Topic spTopic, out string siteUrl, out string listID, out string qualifiedItemID, out string folderPath, out string errMessage)
        {
            siteUrl = string.Empty;
            listID = string.Empty;
            qualifiedItemID = string.Empty;
            folderPath = string.Empty;
            errMessage = string.Empty;

            bool success = true;

            try
            {
                Logging.Log("Getting Stored SP Site URL");
                siteUrl = GetTopicAttrVal(spTopic, MMTopic.TopicAttrs.SiteURL);
                if (Utils.IsBlank(siteUrl))
                {
                    errMessage = "No valid SharePoint Site URL stored with the topic.";
                    success = false;
                }

                Logging.Log("Getting Stored SP List ID");
                listID = GetTopicAttrVal(spTopic, MMTopic.TopicAttrs.ListID);
                if (Utils.IsBlank(listID))
                {
                    errMessage = "No valid SharePoint List ID stored with the topic.";
                    success = false;
                }

                Logging.Log("Getting Stored SP Item ID");
                qualifiedItemID = GetTopicAttrVal(spTopic, MMTopic.TopicAttrs.QualifiedServerID);
                folderPath = GetTopicAttrVal(spTopic, MMTopic.TopicAttrs.FolderPath);
                if (Utils.IsBlank(qualifiedItemID))
                {
                    errMessage = "No valid SharePoint Item ID stored with the topic.";
                    success = false;
                }
            }
            catch (Exception ex)
            {
                errMessage = ex.Message;
                success = false;
            }

            return success;
        }


        /// <summary>
        /// A topic counts as deleted when its variation URI equals the Deleted variation of its
        /// root business type URI. Without a valid business topic it gives false.
        /// </summary>
        public static bool IsDeletedSPTopic(Topic aTopic)
        {
            bool isDeleted = false;
            using (var businessTopic = ComUtilities.CreateComObjectWrapper(aTopic.BusinessTopic))
                if (businessTopic.IsValid)
                {
                    string curVariation = businessTopic.Item.BusinessTypeVariationUri;
                    string rootVariation = businessTopic.Item.BusinessTypeUri;
                    isDeleted = curVariation == TopicVariation.GetVariationUri(rootVariation, MMUtils.SPMapPartVariation.Deleted);
                }

            return isDeleted;
        }

        #endregion Public Methods

        public static List.ListTypes GetListType(Topic aTopic)
        {
            return MMUtils.StringToListType(MMTopic.GetTopicAttrVal(aTopic, MMTopic.TopicAttrs.ListType));
        }

        /// <summary>
        /// True for any defined list type other than a document library.
        /// </summary>
        public static bool CanContainBidirectionalCustomProperties(Topic aTopic)
        {
            List.ListTypes listType = GetListType(aTopic);
            return listType != List.ListTypes.Undefined && listType != List.ListTypes.DocLibrary;
        }

        /// <summary>
        /// A synchronized topic with no ListType attribute at all counts as bidirectional.
        /// Otherwise the same list-type rule as CanContainBidirectionalCustomProperties applies.
        /// </summary>
        public static bool IsBidirectionalTopicType(Topic aTopic)
        {
            bool isBidirTopic = false;

            if (IsSynchronizedTopic(aTopic))
            {
                if (!MMHelpers.MMTopic.HasTopicAttrVal(aTopic, MMHelpers.MMTopic.TopicAttrs.ListType.ToString()))
                    isBidirTopic = true;
                else
                {
                    List.ListTypes listType = GetListType(aTopic);
                    if (listType != List.ListTypes.DocLibrary && listType != List.ListTypes.Undefined)
                        isBidirTopic = true;
                }
            }

            return isBidirTopic;
        }

        /// <summary>
        /// Requires the connector attribute namespace and a non-blank QualifiedServerID, and
        /// excludes map parts, grouping topics and deleted topics.
        /// </summary>
        public static bool IsSynchronizedTopic(Topic aTopic)
        {
            bool isSyncTopic = false;

            if (aTopic != null && aTopic.HasAttributesNamespace(MMUtils.SpaiAttrNameSpace) && !(IsSPAIMapPart(aTopic) || IsGroupingTopic(aTopic) || IsDeletedSPTopic(aTopic)))
                isSyncTopic = !Utils.IsBlank(GetTopicAttrVal(aTopic, MMTopic.TopicAttrs.QualifiedServerID));

            return isSyncTopic;
        }

        /// <summary>
        /// Like IsSynchronizedTopic but without the deleted check. The topic qualifies when it has
        /// no SpaiMapPartGuid, or when no parent map part is found for it.
        /// </summary>
        public static bool IsStandaloneSynchronizedTopic(Topic aTopic)
        {
            bool isSPATopic = false;
            if (aTopic != null && aTopic.HasAttributesNamespace(MMUtils.SpaiAttrNameSpace) && !(IsSPAIMapPart(aTopic) || IsGroupingTopic(aTopic)))
                if (!Utils.IsBlank(GetTopicAttrVal(aTopic, TopicAttrs.QualifiedServerID)))
                {
                    if (Utils.IsBlank(GetTopicAttrVal(aTopic, TopicAttrs.SpaiMapPartGuid)))
                        isSPATopic = true;
                    else
                    {
                        Topic hostTopic = MMUtils.GetParentSPAIMapPart(aTopic);
                        isSPATopic = (hostTopic == null);
                        ComUtilities.Release(hostTopic);
                    }
                }

            return isSPATopic;
        }

        public static bool IsPTMTopic(Topic aTopic)
        {
            return aTopic.HasAttributesNamespace(_ptmAttrNameSpace);
        }

        public static bool IsJCVTopic(Topic aTopic)
        {
            return aTopic.HasAttributesNamespace(_jcvNameSpace);
        }

        public static bool IsGroupingTopic(Topic aTopic)
        {
            return HasTopicAttrVal(aTopic, TopicAttrs.GroupingDefinition.ToString());
        }

        /// <summary>
        /// The site, list, folder and server tests are tried in that order, and the first true
        /// result decides.
        /// </summary>
        public static bool IsSPContainerTopic(Topic aTopic)
        {
            bool isContainerTopic = false;
            if (IsSiteTopic(aTopic))
                isContainerTopic = true;
            else
                if (IsListTopic(aTopic))
                    isContainerTopic = true;
                else
                    if (IsFolderTopic(aTopic))
                        isContainerTopic = true;
                    else
                        if (IsServerTopic(aTopic))
                            isContainerTopic = true;

            return isContainerTopic;
        }

        /// <summary>
        /// Site and SiteTree both count. GetGroupingType is called once for each comparison.
        /// </summary>
        public static bool IsSiteTopic(Topic aTopic)
        {
            return ((GroupingManager.GetGroupingType(aTopic) == GroupingType.Site) ||
                    (GroupingManager.GetGroupingType(aTopic) == GroupingType.SiteTree));
        }

        public static bool IsListTopic(Topic aTopic)
        {
            return (GroupingManager.GetGroupingType(aTopic) == GroupingType.List);
        }

        public static bool IsServerTopic(Topic aTopic)
        {
            return (GroupingManager.GetGroupingType(aTopic) == GroupingType.Server);
        }

        /// <summary>
        /// Boolean.Parse accepts "True" or "False" in any case. Any other non-blank text is logged
        /// and gives false.
        /// </summary>
        public static bool IsFolderTopic(Topic aTopic)
        {
            try
            {
                bool isFolderTopic = false;
                string strIsFolder = GetTopicAttrVal(aTopic, TopicAttrs.IsSPFolder);
                if (!Utils.IsBlank(strIsFolder))
                    isFolderTopic = Boolean.Parse(strIsFolder);
                return isFolderTopic;
            }
            catch (Exception ex)
            {
                Logging.LogException(ex, "Error checking to see if the folder was a topic");
                return false;
            }
        }

        public static bool IsSPAIMapPart(Topic aTopic)
        {
            return (GetBussinesTypeUri(aTopic) == SPConnectorBusinessTopic.GetSPAIBusinessTopicUri());
        }

        /// <summary>
        /// Returns an empty string when the topic has no valid business topic.
        /// </summary>
        internal static string GetBussinesTypeUri(Topic topic)
        {
            string uri = string.Empty;

            using (var businessTopic = ComUtilities.CreateComObjectWrapper(topic.BusinessTopic))
                if (businessTopic.IsValid)
                    uri = businessTopic.Item.BusinessTypeUri;

            return uri;
        }

        /// <summary>
        /// Example: for a list whose assigned-to column is named Owner and which has no categories
        /// column, the result is PercentComplete, Priority, StartDate, DueDate, Owner.
        /// </summary>
        internal static List<string> GetTaskColumns(List spList)
        {
            List<string> taskColumns = new List<string>();
            foreach (string column in c_taskColumns)
            {
                switch (column)
                {
                    case "AssignedTo":
                        taskColumns.Add(spList.AssignedToColumnName);
                        break;
                    case "Categories":
                        if (spList.CategoriesColumn != null)
                            taskColumns.Add(spList.CategoriesColumn.Name);
                        break;
                    default:
                        taskColumns.Add(column);
                        break;
                }
            }
            return taskColumns;
        }
    }
}
