/*
 * Copies SharePoint list items into MindManager topics. It first decides which list columns map to
 * which topic parts, then writes each item value into the topic's title, tags, task dates,
 * priority, progress, resources, notes or a custom property. CreateDefaultMapping uses
 * GetFieldSwitches and EnsureStockFields to decide which columns count as in view, and turns those
 * columns into an ordered mapping list. TranslateFromSP first removes custom properties that no
 * mapping names, then sends each mapping through UpdateTopic. UpdateTopic passes the raw string
 * value to a type-specific writer. Most of these writers compare against the current topic value
 * and assign only when it changed. The conversion helpers at the end turn SharePoint strings into
 * MindManager booleans, dates, numbers, percentages and priorities, with some reverse conversions
 * alongside.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;

using Elnerex;
using Elnerex.MindManager.Interop;
using MMSharePointConnector.Utilities;
using O365Comm.Columns;
using O365Comm.Connectors;
using O365Comm.Utilities;
using Elnerex.RemoteData;
using MMSharePointConnector.Data;
using Calendar = Elnerex.MindManager.Interop.Calendar;


namespace MMSharePointConnector.Commands
{
    /// <summary>
    /// Holds no mutable state: every member is static, and the only field is a constant, so the
    /// methods can be called in any order and from any command.
    /// </summary>
    internal static class MMSPTranslator
    {
        /// <summary>
        /// Constant priority of level 3. It is the same level ConvertPrioritySPtoMM returns for a
        /// non-blank value when the column is not a choice column or has no choice list.
        /// </summary>
        private const MmTaskPriority _defaultPriority = MmTaskPriority.mmTaskPriority3;
        // This is used when a document does not have saved field mappings.
        internal static List<SPFieldMapping> CreateDefaultMapping(List spList, View view, IDocument document)
        {
            // Gathers switches from the given view, or from the list's default view when view is
            // null, plus the list-level switches. Switches from other views are not included
            // because fromAllViews keeps its default of false.
            List<FieldSwitch> fieldSwitches = GetFieldSwitches(spList, document, view);
            // Passes true for inViewOnly, so only switches that SPUtils.ShouldAddToTopic accepts
            // under the in-view rule become mappings.
            return CreateDefaultMapping(spList, fieldSwitches, true);
        }

        /// <summary>
        /// Always starts from the list's default view. allColumns does two things at once: it adds
        /// switches from every other view, and it turns off the in-view filter by passing its
        /// negation as inViewOnly.
        /// </summary>
        internal static List<SPFieldMapping> CreateDefaultMapping(List spList, IDocument document, bool allColumns = false)
        {
            List<FieldSwitch> fieldSwitches = GetFieldSwitches(spList, document, null, allColumns);

            // When allColumns is true, inViewOnly becomes false, so ShouldAddToTopic is asked
            // without the in-view restriction for the wider switch set.
            return CreateDefaultMapping(spList, fieldSwitches, !allColumns);
        }


        /// <summary>
        /// Builds the mapping list in switch order. Each switch yields at most one mapping, except
        /// an EventDate or EndDate column that displays time, which yields two. An exclusive topic
        /// field goes to the first switch that maps to it, and later switches fall back to their
        /// column's default mapping type. A Text mapping is added at the end if none was produced
        /// and a default title column maps to Text.
        /// </summary>
        internal static List<SPFieldMapping> CreateDefaultMapping(List spList, IEnumerable<FieldSwitch> fieldSwitches, bool inViewOnly)
        {
            List<SPFieldMapping> mapping = new List<SPFieldMapping>();

            // The schema is keyed by the switch's SPName. A switch whose name is not in the schema
            // is skipped without error.
            IReadOnlyDictionary<string, BaseColumn> spSchema = spList.Schema;
            // Tracks the exclusive topic fields already claimed during this call. A second column
            // that maps to the same exclusive field is demoted instead of being added with the
            // same target.
            HashSet<TopicField> exclusiveFields = new HashSet<TopicField>();

            // Switch order fixes both the order of the result and which column claims an exclusive
            // field first, so reordering the switches changes the mapping.
            foreach (FieldSwitch fs in fieldSwitches)
            {
                BaseColumn column;
                // Switches are filtered before the schema lookup, so the schema is searched only
                // for candidate switches.
                if (!SPUtils.ShouldAddToTopic(fs, inViewOnly))
                    continue;
                if (!spSchema.TryGetValue(fs.SPName, out column))
                    continue;

                // In-view has priority over default
                SPFieldMapping newMapping = SPMappingUtilities.GetSPFieldMapping(column, spList);
                // A mapping that GetSPFieldMapping marks invalid is dropped entirely and never
                // claims an exclusive field, so a later valid column can still take that field.
                if (!newMapping.IsValid)
                    continue;

                // If already some existing mapping to a particular topicfield, do not add another
                if (MMUtils.IsExclusiveTopicField(newMapping.TopicField))
                {
                    // Add returns false when the field was already claimed. For example, if
                    // columns A and B both map to an exclusive field F, A keeps F and B's
                    // TopicField is reset by GetDefaultMappingType with false. The reset value is
                    // not checked again for exclusivity before it is added below.
                    if (!exclusiveFields.Add(newMapping.TopicField))
                    {
                        // Revert topicfield to the default if there was already a mapping
                        newMapping.TopicField = SPMappingUtilities.GetDefaultMappingType(column, spList, false);
                    }
                    else
                    {
                        // Do not map display date+time if column name is EventDate or EndDate -- this is not a useful map.
                        if (newMapping.InternalName == "EventDate" || newMapping.InternalName == "EndDate")
                        {
                            // The as cast yields null for columns that are not DateAndTime, and
                            // the ?? false below then treats those columns as not displaying time.
                            DateAndTime dt = column as DateAndTime;
                            if (dt?.DisplayDateAndTime??false)
                            {
                                // Passing false as the third argument produces a second mapping
                                // for the same column. It is inserted before newMapping, so this
                                // column appears twice in the result, with the extra mapping
                                // first.
                                SPFieldMapping dtMapping = SPMappingUtilities.GetSPFieldMapping(column, spList, false);
                                // Add this mapping *first* so that it takes precedence for loading.
                                mapping.Add(dtMapping);
                            }
                        }
                    }
                }

                // Reached by first-claim mappings, demoted mappings and non-exclusive mappings
                // alike. Only filtered, unknown and invalid switches skipped this point.
                mapping.Add(newMapping);

            }

            // Special case to ensure there is always a Topic Name, instead of setting it to empty string.
            if (!mapping.Any(fm => fm.TopicField == TopicField.Text))
            {
                // Fallback when no mapping targets TopicField.Text: the first schema column that
                // IsDefaultTitle accepts is chosen. If no such column exists, the result has no
                // Text mapping.
                BaseColumn column = spList.Schema.Values.FirstOrDefault(c => SPMappingUtilities.IsDefaultTitle(c, spList));
                SPFieldMapping newMapping = null;
                if (column != null)
                    newMapping = SPMappingUtilities.GetSPFieldMapping(column, spList);
                // The fallback mapping is added only when it actually targets Text. Its IsValid
                // flag is not checked here, unlike in the loop above.
                if (newMapping != null && newMapping.TopicField == TopicField.Text)
                    mapping.Add(newMapping);
            }
            // The result can be empty when no switch survives and the list has no default title
            // column.
            return mapping;
        }

        /// <summary>
        /// Applies every mapping to the topic and returns false if any field update failed. A
        /// failed field does not stop the others. An exception anywhere ends the loop, records one
        /// CommandError that carries the item name and ID, and returns false. Earlier fields stay
        /// written to the topic.
        /// </summary>
        internal static bool TranslateFromSP(Topic aTopic, List spList, Item spItem,
            IEnumerable<SPFieldMapping> mapping, SharePointContext spContext, ref CommandErrors _errors)
        {
            // Starts as true and can only turn false. Once any field fails, the method's result
            // stays false.
            bool success = true;
            try
            {
                // Times each field update and reports it under a label built from the mapping's
                // display and internal names.
                Utilities.Metrics metrics = new Utilities.Metrics();

                // Reads the topic's existing custom properties before any update.
                // VerifyCustomProperties can then remove the ones whose URI no mapping produces
                // before UpdateTopic adds new ones.
                List<MMHelpers.CustomPropertyInfo> currentCustInfo = MMCustomProperties.GetCustomPropertiesInfo(aTopic);
                VerifyCustomProperties(aTopic, mapping, currentCustInfo);

                // Map all common attributes between SharePoint and MindManager.
                foreach (SPFieldMapping fieldMapping in mapping )
                {
                    // A mapping that IsValidFieldMapping rejects for this list is skipped and does
                    // not affect success.
                    if (!SPMappingUtilities.IsValidFieldMapping(fieldMapping, spList))
                        continue;
                    // Set before the update so that, if the update throws, the error context names
                    // the field that was being processed.
                    spContext.PropertyName = fieldMapping.FieldId;
                    // UpdateTopic is called first and ANDed afterwards. Once success is false,
                    // short-circuit evaluation still cannot skip the remaining fields.
                    success = UpdateTopic(aTopic, spItem, spList, fieldMapping) && success;
                    metrics.reportElapsed("TranslateFromSP-fieldMapping " + fieldMapping.DisplayName + " - " + fieldMapping.InternalName);
                }
            }
            catch (Exception ex)
            {
                success = false;
                // The caller's context is changed in place with the item details.
                // handlePropertyError stores a clone of it, so the recorded error keeps these
                // values.
                spContext.ItemName = spItem.DisplayName;
                spContext.ItemID = spItem.ID;
                handlePropertyError(_errors, spContext, ex.Message);
            }
            return success;
        }
       
        /// <summary>
        /// Collects field switches from the chosen view, optionally from every other view, and then
        /// from the list itself. It keeps one switch per name as judged by FieldSwitchNameComparer,
        /// and finally lets EnsureStockFields adjust the InView flags. Distinct keeps first
        /// occurrences, so a switch from the current view wins over same-named switches from other
        /// views or the list.
        /// </summary>
        public static List<FieldSwitch> GetFieldSwitches(List list, IDocument document, View view, bool fromAllViews = false)
        {
            // A null view falls back to DefaultView. If that is also null, only other views (when
            // requested) and list-level switches are used.
            View CurrentView = view ?? list.DefaultView;

            // Built as a new list, so the AddRange calls below do not add to the view's own
            // FieldSwitches collection.
            List<FieldSwitch> FieldSwitches = (CurrentView != null) ?
                new List<FieldSwitch>(CurrentView.FieldSwitches) : new List<FieldSwitch>();

            // Include fieldswitches from other views as well, not just selected view
            if (fromAllViews && list.Views?.Any() == true)
            {
                // Views are appended in the list's own order, so among views that are not current,
                // the earlier one supplies the kept switch for a shared name.
                foreach (View view2 in list.Views)
                {
                    // Skips the current view so its switches are not added a second time.
                    if (view2 == CurrentView)
                        continue;
                    FieldSwitches.AddRange(view2.FieldSwitches);
                }
            }

            // List-level switches are appended last, so one survives Distinct only when no view
            // supplied a switch of the same name.
            FieldSwitches.AddRange(list.FieldSwitches);

            List<FieldSwitch> retVal = FieldSwitches.Distinct(FieldSwitchNameComparer.Instance).ToList();

            // EnsureStockFields changes the InView flags in place on the deduplicated switches.
            // Callers therefore see those adjusted flags in the returned list.
            EnsureStockFields(retVal, list, document);

            return retVal;
        }

        /// <summary>
        /// Adjusts InView on each switch in place. Some stock columns that are not in view are
        /// forced into view, some only for task lists, document libraries or documents with a
        /// categories tag. Some in-view columns are forced out. With a null list, the
        /// null-conditional calls leave the schema column null.
        /// </summary>
        public static void EnsureStockFields(List<FieldSwitch> fieldSwitches, List list, IDocument document)
        {
            // Reused across iterations as the lookup result. It is overwritten in each
            // default-branch lookup and in each LinkTitle TryGetValue, so no value carries over
            // between switches.
            BaseColumn internalColumn = null;
            // When list is null, the list type falls back to the enum's zero value and the
            // null-conditional calls below return null.
            List.ListTypes listType = list?.ListType ?? 0;
            foreach (FieldSwitch fs in fieldSwitches)
            {
                // Each switch takes one of two branches in a single pass: a switch that is not in
                // view may be promoted, and a switch that is in view may be demoted. A switch
                // promoted here is not visited again.
                if (!fs.InView)
                {
                    switch (fs.SPName)
                    {
                        // Always add required "stock" fields that are not in view.
                        case "Status":
                        // These stock columns are forced into view for every list type, with no
                        // check that the schema contains them.
                        case SPMappingUtilities.InternalName_Enum.Attachments:
                        case SPMappingUtilities.InternalName_Enum.StartDate:
                        case SPMappingUtilities.InternalName_Enum.DueDate:
                        case SPMappingUtilities.InternalName_Enum.Priority:        // ...however not in all lists!
                        case SPMappingUtilities.InternalName_Enum.PercentComplete:
                            // Only the flag changes. ShouldAddToTopic and the schema lookup in
                            // CreateDefaultMapping still decide whether a mapping is made.
                            fs.InView = true;
                            break;

                        case SPMappingUtilities.InternalName_Enum.Predecessors:
                            // Predecessors is forced into view only in task lists; in other lists
                            // it stays out.
                            if (listType == List.ListTypes.Tasks)
                                fs.InView = true;
                            break;

                        case SPMappingUtilities.InternalName_Enum.URL:
                            // Required for document libraries so we can tell the item is a URL for opening later.
                            if (listType == List.ListTypes.Document)
                                fs.InView = true;
                            break;

                        case SPMappingUtilities.InternalName_Enum.Categories:
                            // InView is already known to be false in this branch, so the
                            // categories tag on the document is what decides.
                            if (!fs.InView && MMUtils.IsDocumentHasCategoriesTag(document))
                                fs.InView = true;
                            break;

                        default:
                            // Always add these where ever possible
                            internalColumn = list?.FindSchemaColumn(fs.SPName, true);
                            // The first predicate that matches wins. Description columns are
                            // forced into view only in task lists, while assigned-to and
                            // default-title columns are forced into view for any list type.
                            if (listType == List.ListTypes.Tasks && DataUtils.IsDescriptionColumn(list, internalColumn))
                            {
                                fs.InView = true;
                            }
                            else if (DataUtils.IsAssignedToColumn(list, internalColumn))
                            {
                                fs.InView = true;
                            }
                            else if (SPMappingUtilities.IsDefaultTitle(internalColumn, list))
                            {
                                fs.InView = true;
                            }

                            break;
                    }
                }
                else
                {
                    switch (fs.SPName)
                    {
                        // DocIcon not useful for anything so skip it
                        case SPMappingUtilities.InternalName_Enum.DocIcon:
                            // An icon column already in view is switched out, so no mapping is
                            // made for it.
                            fs.InView = false;
                            break;

                        // These fields are parents for linked item relationships; if one of these is not ReadOnly, 
                        // then it's the "digital account" parent and there can only be one of them allowed.
                        case SPMappingUtilities.InternalName_Enum.LinkTitle:
                        case SPMappingUtilities.InternalName_Enum.LinkTitleNoMenu:
                            // Stays in view only when the list exists, the schema holds this
                            // column, and the column is not read-only. For example, a read-only
                            // LinkTitle column, or a list without it, ends up out of view.
                            fs.InView = list?.Schema.TryGetValue(fs.SPName, out internalColumn) == true && internalColumn.ReadOnly == false;
                            break;


                    }
                }
            }
        }

        #region Update MM methods

        /// <summary>
        /// For the given topic and fieldmapping, retrieves the corresponding SP column, value, type, and mm field.
        /// The SP value is converted as needed and the MM field is updated with the SP value.
        /// </summary>
        /// <param name="topic"></param>
        /// <param name="spItem"></param>
        /// <param name="spList"></param>
        /// <param name="fieldMapping"></param>
        /// <returns></returns>
        private static bool UpdateTopic(Topic topic, Item spItem, List spList, SPFieldMapping fieldMapping)
        {
            // Schema may be null. The null-conditional call then leaves column as null and the
            // method returns false before reading any value.
            BaseColumn column = null;
            spList.Schema?.TryGetValue(fieldMapping.FieldId, out column);
            // The only early failure. Later branches report failure only through
            // UpdateTopicCustomProp.
            bool success = (column != null);
            if (!success)
                return success;

            List.ListTypes listType = spList.ListType;
            // The item's raw string value is read once and handed to whichever branch the topic
            // field selects.
            string spValue = spItem.GetAttributeValue(column);

            // Special case for Title/Topic Name editing for lists (that aren't Pages) and tasklists.
            bool isReadOnly = SPMappingUtilities.IsReadOnlyMapping(listType, fieldMapping.TopicField) || SPUtils.IsReadOnlyColumn(column);

            // A field is locked on the topic when the list-type and topic-field pair is read-only
            // or the column itself is read-only. The Text, Priority, Progress and date branches
            // receive this flag.
            switch (fieldMapping.TopicField)
            {
                case TopicField.Text:
                    // The value goes in unchanged, even when empty; isReadOnly decides whether the
                    // title is locked.
                    MMHelpers.MMTopic.SetTopicTitle(topic, spValue, false , isReadOnly);
                    break;

                case TopicField.Tag:
                    // Category columns in task lists use EnsureCategoryTags; every other tag
                    // mapping uses EnsureValidTags. Both read directly from the item and column
                    // rather than from spValue.
                    if (DataUtils.IsCategoriesColumn(spList, column) && listType == List.ListTypes.Tasks )
                        MMUtils.EnsureCategoryTags(spItem, topic, column);
                    else
                        MMUtils.EnsureValidTags(spItem, topic, column);
                    break;

                // Custom properties start here ...
                case TopicField.PropertyText:
                case TopicField.PropertyMultilineText:
                case TopicField.PropertyDateTime:
                case TopicField.PropertyInteger:
                case TopicField.PropertyPercentage:
                case TopicField.PropertyCurrency:
                case TopicField.PropertyList:
                case TopicField.PropertyBoolean:
                case TopicField.PropertyDate: // these should really NOT be custom properties but leave here for compatibility w/ mms-13 mapping.
                case TopicField.PropertyNumber:
                    // All custom-property topic fields share one writer, which picks the stored
                    // format from the topic field and converts the value to match.
                    success = UpdateTopicCustomProp(topic, fieldMapping, column, spValue, spList);
                    break;


                case TopicField.Priority:
                    // Special method required for L1 (task progress / L2 (New task panel)
                    UpdatePriority(topic, column, spValue, isReadOnly);
                    break;
                case TopicField.Progress:
                    // Special method required for L1 (task progress / L2 (New task panel)
                    UpdateProgress(topic, spValue, isReadOnly);
                    break;

                // Both task dates share one method; the boolean argument tells it whether to write
                // the start date or the due date.
                case TopicField.StartDate:
                case TopicField.DueDate:
                    // spValue is passed by reference because the date method may rewrite it to
                    // sortable format for the UTC-parsed case.
                    UpdateTopicTaskDates(topic, spItem, fieldMapping.InternalName, ref spValue,
                        listType,
                        (fieldMapping.TopicField == TopicField.StartDate), isReadOnly);
                    break;
                case TopicField.Resource:
                    // Resources are merged with the topic's protected resources rather than
                    // replacing them outright.
                    UpdateResources(topic, spValue);
                    break;
                
                case TopicField.Notes:
                    // SetTopicNotes reports through customDescription whether the description is
                    // custom, and that result is copied onto the item as ReadOnlyDescription.
                    MMHelpers.MMTopic.SetTopicNotes(topic, spItem, column, out bool customDescription);
                    spItem.ReadOnlyDescription = customDescription;
                    break;
                case TopicField.tfTaskRecurrence:
                    // recurrence and predecessors are special cases that are not yet handled as a column mapping; ionly
                    // handled when syncing an item.
                    break;
                default:
                    // Ignore default topic field
                    break;
            }

            // True for every branch except a custom property that could not be found, created or
            // written.
            return success;
        }

        /// <summary>
        /// Finds or creates the custom property named by the mapping's InternalName, and recreates
        /// it when its stored format no longer matches the mapping. It then sets the read-only
        /// flag, converts date, user, number and calculated values, writes the value and applies
        /// currency locale. Returns false when the property cannot be created or any step throws.
        /// The property object is released in finally on every path.
        /// </summary>
        private static bool UpdateTopicCustomProp(Topic topic, SPFieldMapping fieldMapping, BaseColumn column, string spValue, List spList)
        {
            bool success = true;

            // Declared outside try so that finally can release whatever was found or created, even
            // after an exception.
            CustomProperty custProp = null;
            try
            {
                // Makes sure the topic can hold custom properties before the wrappers below read
                // its data container.
                MMCustomProperties.EnsureCustomProperties(topic);

                // The two wrappers are disposed at the end of the block in reverse order. custProp
                // is not wrapped and is released in finally instead.
                using (ComObjectWrapper<DataContainer> dataContainer = ComUtilities.CreateComObjectWrapper(topic.DataContainer))
                using (ComObjectWrapper<CustomProperties> custProps = ComUtilities.CreateComObjectWrapper(dataContainer.Item.CustomProperties))
                {
                    // Attempt to find the existing SP property on the topic
                    custProp = MMCustomProperties.GetCustProp(custProps.Item, fieldMapping.InternalName);

                    // Check the format - SP allows changing type on the fly so handle where the topic property and specified
                    // FieldMapping types are not the same.  if not known, delete it.
                    MmCustomPropertyFormatType propType = MMCustomProperties.TopicFieldToPropertyType(fieldMapping.TopicField);
                    // With a null column, or when no property exists yet, the format check is
                    // skipped and an existing property is reused as it is.
                    if (custProp != null && column != null)
                    {
                        using (ComObjectWrapper<CustomPropertyFormat> format = ComUtilities.CreateComObjectWrapper(custProp.CustomPropertyFormat))
                        {
                            // For example, if the column's type changed in SharePoint so the
                            // mapping now yields a different format than the one stored, the
                            // property is removed here and created again below with the new
                            // format.
                            if (propType != format.Item.FormatType)
                            {
                                // Trash this - let it get recreated
                                MMCustomProperties.RemoveCustPropIfExist( custProps.Item, fieldMapping.InternalName);
                                // Setting custProp to null sends control into the AddCustProp
                                // branch below.
                                custProp = null;
                            }
                        }
                    }

                    // SharePoint gives us its internal name. We need to map it to a MM internal name.
                    // In the event that the custom property does not exist in the topic, we have to create it
                    // before we can update its value.
                    if (custProp == null )
                    {
                        // A null return from AddCustProp marks the update as failed, and nothing
                        // is written.
                        custProp = MMCustomProperties.AddCustProp(custProps.Item, spList, column, fieldMapping, true);
                    }

                    if (custProp != null)
                    {
                        // Now set its locked state
                        // (offline) lists are editable from the topic, but do not flow back to sp when changed.
                        // so on sync, those sp lists will ALWAYS overwrite the topic with the same data.
                        // the item needs to be marked locked in order to work w/o problems.
                        bool isReadOnly = !spList.IsCustomList || SPUtils.IsReadOnlyColumn(column);

                        // This has proven to be VERY expensive on refresh.
                        if (isReadOnly != custProp.ReadOnly)
                            custProp.ReadOnly = isReadOnly;

                        // Date or date-time values stored in a text property are turned into local
                        // display text. If that conversion fails, the user, number and calculated
                        // check below is tried instead, and the value may be stored raw.
                        if (SPUtils.IsColumnWithDateTimeValue(column) && (propType == MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText) &&
                            TryConvertDateTimeSPToLocalTextFormat(spValue, column, out string convertedDateTimeStr)  )
                        {
                            spValue = convertedDateTimeStr;
                        }
                        else if (SPUtils.IsSPUserProperty(column) || SPUtils.IsSPNumberProperty(column) || SPUtils.IsSPCalculatedProperty(column))
                        {
                            // Values of user, number and calculated columns pass through
                            // SPUtils.StripSPID before they are stored.
                            spValue = SPUtils.StripSPID(spValue);
                        }
                        // Finally, update the SP value.
                        updateTopicCustomPropVal(custProp, spValue);
                        // Locale is applied after the value is written. applyLocale returns at
                        // once for any format other than currency.
                        applyLocale(custProp, column);
                    }
                    else
                    {
                        success = false;
                    }
                }
            }
            catch
            {
                // Any exception, including a COM error, only marks this field as failed.
                // TranslateFromSP goes on to the next mapping.
                success = false;
            }
            finally
            {
                // Runs on every path, including when custProp is still null.
                ComUtilities.Release(custProp);
            }
            return success;
        }

        /// <summary>
        ///  For the given topic and field
        /// Get the start/due date and set both the topic start/end date as well as 
        /// the gantt timeline and calendar bounds bounds where this topic exists.
        /// </summary>
        /// <param name="aTopic"></param>
        /// <param name="aSPItem"></param>
        /// <param name="fieldName"></param>
        private static void UpdateTopicTaskDates(Topic aTopic, Item aSPItem, string fieldName, ref string dateValue, List.ListTypes spListType, bool startDate, bool readOnly)
        {
            // isLocalTime is false only when all of these hold: UseUtcTime is on, the list is an
            // Events list, the field is EventDate or EndDate, and the item's fAllDayEvent value
            // equals "true" ignoring case. For example, with UseUtcTime set, an all-day event's
            // EventDate is parsed as UTC, while the same field on a timed event is parsed as local
            // time.
            bool isLocalTime = (!Properties.Settings.Default.UseUtcTime ||
                                spListType != List.ListTypes.Events ||
                                ((fieldName != SPMappingUtilities.InternalName_Enum.EndDate &&
                                  fieldName != SPMappingUtilities.InternalName_Enum.EventDate) ||
                          !"true".Equals(aSPItem.GetAttributeValue(SPMappingUtilities.InternalName_Enum.fAllDayEvent), StringComparison.CurrentCultureIgnoreCase)));
            // An empty value becomes the MindManager null date, which is later compared and
            // possibly written like any other date.
            DateTime spDateTime = ConvertDateTimeSPtoMM(dateValue, isLocalTime);

            // HACK: When retrieving date/time text value (MMS-186), we convert to local time; when it gets converted back,
            // it gets subtracted again creating invalid times. This does not happen for actual start/end dates for tasks.
            if (!isLocalTime) dateValue = spDateTime.ToString("s");

            // The task COM object is wrapped so that it is released when the block ends.
            using (ComObjectWrapper<Task> topicTask = ComUtilities.CreateComObjectWrapper(aTopic.Task))
            {
                Task task = topicTask.Item;
                if (!startDate)
                {
                    // Assigns only when the calendar-adjusted dates differ. An existing due date
                    // that already equals the adjusted SharePoint value is left alone.
                    if (!AreMmTaskAndSpDatesEqual(task.DueDate, spDateTime, aTopic, false))
                        task.DueDate = spDateTime;
                    // The lock flag is updated separately and only when it changes, even when the
                    // date itself was equal.
                    if (task.DueDateReadOnly != readOnly)
                        task.DueDateReadOnly = readOnly;
                }
                else
                {
                    // The start date takes the same path as the due date but uses the calendar's
                    // start-date adjustment.
                    if (!AreMmTaskAndSpDatesEqual(task.StartDate, spDateTime, aTopic, true))
                        task.StartDate = spDateTime;
                    if (task.StartDateReadOnly != readOnly)
                        task.StartDateReadOnly = readOnly;
                }
            }
        }

        /// <summary>
        /// Writes percent complete and its lock flag. An empty SharePoint value converts to -1,
        /// which is assigned to Complete like any other value.
        /// </summary>
        private static void UpdateProgress(Topic topic, string spValue, bool readOnly)
        {
            using (ComObjectWrapper<Task> topicTask = ComUtilities.CreateComObjectWrapper(topic.Task))
            {
                // The conversion runs before the lock check, so the value is parsed even when it
                // will not be used.
                int newComplete = ConvertTaskPercentSPtoMM(spValue);
                // When conditional formatting locks completion, neither the value nor its
                // read-only flag is changed.
                if (!topicTask.Item.IsCompleteLockedByConditionalFormatting)
                {
                    if (topicTask.Item.Complete != newComplete)
                    {
                        topicTask.Item.Complete = newComplete;
                    }

                    // SP does not support readonly, fixMD-1927
                    if (topicTask.Item.CompleteReadOnly != readOnly)
                        topicTask.Item.CompleteReadOnly = readOnly;
                }
            }
        }

        /// <summary>
        /// Sets task priority from the position of the value in the column's choice list, not from
        /// the value's text. It also sets the priority lock flag.
        /// </summary>
        private static void UpdatePriority(Topic topic, BaseColumn column, string spValue, bool readOnly)
        {
            using (ComObjectWrapper<Task> topicTask = ComUtilities.CreateComObjectWrapper(topic.Task))
            {
                // When conditional formatting locks priority, the conversion is skipped and both
                // the value and the read-only flag stay unchanged.
                if (!topicTask.Item.IsPriorityLockedByConditionalFormatting)
                {
                    MmTaskPriority newPriority = ConvertPrioritySPtoMM(column, spValue);
                    if (topicTask.Item.Priority != newPriority)
                    {
                        topicTask.Item.Priority = newPriority;
                    }

                    // SP does not support readonly, fixMD-1927
                    if (topicTask.Item.PriorityReadOnly != readOnly)
                        topicTask.Item.PriorityReadOnly = readOnly;
                }
            }
        }

        /// <summary>
        /// Merges the SharePoint resources with those topic resources that conditional formatting
        /// forbids removing, and writes only when the result differs. For example, if the topic has
        /// A and B, B is locked, and SharePoint sends A and C, the result lists A, C and then B.
        /// </summary>
        private static void UpdateResources(Topic topic, string spValue)
        {
            // StripSPID is called with true before the string is split into individual resources.
            string[] newSPResources = MMUtils.SplitResources(SPUtils.StripSPID(spValue, true));

            using (ComObjectWrapper<Task> task = ComUtilities.CreateComObjectWrapper(topic.Task))
            {
                // Preserve conditional formatted resources
                var currentResourceList = MMUtils.SplitResources(task.Item.Resources);

                // Only resources missing from the SharePoint set are checked, using exact string
                // comparison. Resources that SharePoint already sends need no preserving.
                var resourcesToPreserve = currentResourceList.Where(currentResource =>
                    !newSPResources.Contains(currentResource) &&
                    task.Item.IsResourceRemovingLockedByConditionalFormatting(currentResource));

                // SharePoint resources come first and preserved resources are appended after them.
                string updatedResources = MMUtils.JoinResources(newSPResources.Concat(resourcesToPreserve).ToArray());
                // The write is skipped when AreResourcesCollectionsDifferent reports that the
                // current and merged strings hold the same collection.
                if (MMUtils.AreResourcesCollectionsDifferent(task.Item.Resources, updatedResources))
                {
                    task.Item.Resources = updatedResources;
                }
            }
        }

        // Apply Locale/currency properties
        private static void applyLocale(CustomProperty custProp, BaseColumn column)
        {
            // Changes only currency-format properties. A column LCID of -100 is treated as unset,
            // and Number columns then fall back to CustomLCID. With a usable locale, decimal
            // places and negative placement come from CultureInfo. The symbol and positive
            // placement come from a fixed per-LCID table, or from the culture for LCIDs not in the
            // table. Without a locale, a Number column's custom symbol is placed left or right
            // with a space.
            using (ComObjectWrapper<CustomPropertyFormat> format = ComUtilities.CreateComObjectWrapper(custProp.CustomPropertyFormat))
            {

                if (format.Item.FormatType != MmCustomPropertyFormatType.mmCustomPropertyFormatTypeCurrency)
                {
                    return;
                }

                // For example, an LCID of 1036 is used directly. An LCID of -100 on a Number
                // column whose CustomLCID is 1031 uses 1031 instead.
                var spCustomLocale = column.LCID;
                if (spCustomLocale == -100 && column is Number)
                    spCustomLocale = (column as Number).CustomLCID;

                // If CustomLCID is also -100, or the column is not a Number, the custom-symbol
                // branch below is tried.
                if (spCustomLocale != -100)
                {
                    // CultureInfo throws for an LCID the system does not know. The exception
                    // leaves applyLocale and reaches the catch in UpdateTopicCustomProp after the
                    // value has already been written.
                    var customLocale = new CultureInfo(spCustomLocale);

                    // Decimal places come from the culture for every LCID, including the ones the
                    // table below lists.
                    if (format.Item.DecimalPlaces != customLocale.NumberFormat.CurrencyDecimalDigits)
                    {
                        format.Item.DecimalPlaces = customLocale.NumberFormat.CurrencyDecimalDigits;
                    }

                    // Negative placement is always taken from the culture, even for LCIDs where
                    // the table overrides the positive placement.
                    MmNegativeCurrencyRepresentation negativeCurrencyRepresentation =
                        Utils.ConvertSystemToMMNegativeCurrencyRepresentation(customLocale.NumberFormat.CurrencyNegativePattern);
                    if (format.Item.NegativeCurrencyRepresentation != negativeCurrencyRepresentation)
                    {
                        format.Item.NegativeCurrencyRepresentation = negativeCurrencyRepresentation;
                    }

                    // Initial values that every case below overwrites before they are used.
                    string symbol = string.Empty;
                    MmPositiveCurrencyRepresentation positiveCurrencyRepresentation =
                        MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                    // Listed LCIDs set a fixed symbol and positive placement instead of using the
                    // culture's own. A new case must set both values, because the defaults above
                    // are not meant to be used as results.
                    switch (spCustomLocale)
                    {
                        // Afghanistan(Persian)(PRS)
                        case 1164:
                            symbol = "؋";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSymbol;
                            break;

                        // Albanian_CI_AS
                        case 1052:
                            symbol = "Lek";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Alegria
                        case 5121:
                            symbol = "د.ج.\u200F";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // American Samoa
                        case 11274:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Armenian (ARM)
                        case 1067:
                            symbol = "֏";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Australia
                        case 3081:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Austria 1039
                        case 3079:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Azeri (Cyrillic)-81
                        case 1068:
                            symbol = "₼";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Azeri (Latin)
                        case 2092:
                            symbol = "₼";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Bahrain, Arabic_100_CI_AI_KS_WS_VSM
                        case 15361:
                            symbol = "د.ب.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Bangladesh - Bengali
                        case 2117:
                            symbol = "৳";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Belarus
                        case 1133:
                            symbol = "₽";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Belarus (Belarussian)
                        case 1059:
                            symbol = "Br";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Belgium (French)
                        case 2067:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Belize
                        case 10249:
                            symbol = "BZ$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Bolivian (Spanish)
                        case 16394:
                            symbol = "Bs.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Bosnian (Latin)-81
                        case 8218:
                            symbol = "КМ";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Bosnia
                        case 5146:
                            symbol = "КМ";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Brazil (Portuguese) / Portuguese (Brazil)
                        case 1046:
                            symbol = "R$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Brunei
                        case 2110:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Bulgaria
                        case 1026:
                            symbol = "лв.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Cambodia (Khmer)
                        case 1107:
                            symbol = "៛";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSymbol;
                            break;

                        // Canada
                        case 3084:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Caribbean
                        case 4105:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Caribbean
                        case 13322:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Central America
                        case 9226:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Central_America_100
                        case 5130:
                            symbol = "₡";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Croatian (CRO)
                        case 1050:
                            symbol = "kn";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Czechia
                        case 1029:
                            symbol = "Kč";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Denmark
                        case 1030:
                            symbol = "kr.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Dominican_Republic_100_CI_AI_WS
                        case 7178:
                            symbol = "RD$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // East Timor Indonesia
                        case 12298:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Egypt
                        case 3073:
                            symbol = "ج.م.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // El Salvador
                        case 17418:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Eesti
                        case 1061:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Ethiopian_CI_AS
                        case 1118:
                            symbol = "ETB";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Faeroe_Islands_CI_AS
                        case 1080:
                            symbol = "kr.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Finland_CI_AS
                        case 1035:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // France
                        case 1036:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Georgia_0
                        case 1079:
                            symbol = "₾";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Germany
                        case 1031:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Luxembourg
                        case 4103:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Greek
                        case 1032:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Greenlandic CI_AS
                        case 1135:
                            symbol = "kr.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Guatemala_100_CI_AI
                        case 4106:
                            symbol = "Q";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Honduras
                        case 18442:
                            symbol = "L.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Hong_Kong_CI_AS
                        case 3076:
                            symbol = "HK$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Hungarian_100_CI_AS
                        case 1038:
                            symbol = "Ft";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Iceland_100_CI_AS
                        case 1039:
                            symbol = "kr.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // India
                        case 1081:
                            symbol = "₹";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Indonesian_CS_AS
                        case 1057:
                            symbol = "Rp";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Iran
                        case 1065:
                            symbol = "ریال";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSymbol;
                            break;

                        // Iraq
                        case 2049:
                            symbol = "د.ع.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Ireland
                        case 6153:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Italy
                        case 1040:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Israel_0
                        case 1037:
                            symbol = "₪";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Jamaica_CI_AS
                        case 8201:
                            symbol = "J$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Japan_CS_AS_KS
                        case 1041:
                            symbol = "¥";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Jordan Arabic-100_CI_AI_KS_WS_VSM
                        case 11265:
                            symbol = "د.ا.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Kazakh-81
                        case 1087:
                            symbol = "₸";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Kenya
                        case 1089:
                            symbol = "KSh";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Korean_Wansung_CI_AS
                        case 1042:
                            symbol = "₩";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Kuwait
                        case 13313:
                            symbol = "د.ك.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Kyrgyzstan
                        case 1088:
                            symbol = "сом";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Lao PDR
                        case 1108:
                            symbol = "₭";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Latvian_Widows_CI_AS
                        case 1062:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Lebanon_CI_AS
                        case 12289:
                            symbol = "ل.ل.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Libya_CI_AI
                        case 4097:
                            symbol = "د.ل.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSymbol;
                            break;

                        // Liechtenstein
                        case 5127:
                            symbol = "CHF";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Lithuanian
                        case 1063:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Luxembourg -48
                        case 5132:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Macao
                        case 5124:
                            symbol = "MOP";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Macedonian (FYROM)
                        case 1071:
                            symbol = "ден.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Malayu - Brunei
                        case 1086:
                            symbol = "RM";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Maldives
                        case 1125:
                            symbol = "ރ.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Malta
                        case 1082:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Mexico
                        case 2058:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Monaco
                        case 6156:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Mongolian_CI_AS
                        case 1104:
                            symbol = "₮";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Morocco
                        case 6145:
                            symbol = "د.م.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Nepal
                        case 1121:
                            symbol = "रु";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Netherland (Dutch)
                        case 1043:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Netherlands Antilles
                        case 5129:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Nicaragua
                        case 19466:
                            symbol = "C$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Nigeria
                        case 1128:
                            symbol = "₦";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Norwegian_100_CI_AS
                        case 1044:
                            symbol = "kr";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Oman_Arabic_100_CI_AI
                        case 8193:
                            symbol = "ر.ع.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Pakistan
                        case 1056:
                            symbol = "Rs";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Panama_100_CI_AI
                        case 6154:
                            symbol = "B/.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Paraguay_100_CI_AI
                        case 15370:
                            symbol = "₲";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // People's Republic of China
                        case 2052:
                            symbol = "￥";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Peru_100_CI_AI
                        case 10250:
                            symbol = "S/.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Philippines
                        case 13321:
                            symbol = "₱";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Polish_CI_AS
                        case 1045:
                            symbol = "zł";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Portuguese
                        case 2070:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Puerto Rico
                        case 20490:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Qatar_Arabic_100_CI_AI_KS_WS_VSM
                        case 16385:
                            symbol = "ر.ق.\u200F\u200F";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Romanian_CI_AS
                        case 1048:
                            symbol = "lei";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Russia
                        case 1049:
                            symbol = "₽";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Rwanda
                        case 1159:
                            symbol = "RWF";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Saudi Arabia_Arabic_100_CI_AI_KS_WS_VSM
                        case 1025:
                            symbol = "ر.س.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Senegal
                        case 1160:
                            symbol = "CFA";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Serbian (Cyrillic)-81
                        case 9242:
                            symbol = "din.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Serbian (Latin)-81
                        case 12314:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Serbian_Cyrillic_100_CS_AS_KS_WS-82
                        case 10266:
                            symbol = "дин.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Singapore
                        case 4100:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Slovenia
                        case 1051:
                            symbol = "EUR";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Slovakia
                        case 1060:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // South Africa
                        case 7177:
                            symbol = "R";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Spain (Spanish)
                        case 3082:
                            symbol = "€";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Sri Lanka
                        case 1115:
                            symbol = "රු.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Swedish_100_CI_AS
                        case 1053:
                            symbol = "kr";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Swiss
                        case 2055:
                            symbol = "Fr.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Syshia
                        case 10241:
                            symbol = "ل.س.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Taiwan
                        case 1028:
                            symbol = "NT$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Tajik-81
                        case 1064:
                            symbol = "смн";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Thai_CS_AS
                        case 1054:
                            symbol = "฿";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Trinidad y Tobago
                        case 11273:
                            symbol = "TT$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Tunisia_Arabic_100_CI_AI
                        case 7169:
                            symbol = "د.ت.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Turquie
                        case 1055:
                            symbol = "₺";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Turkmenistan_CS_AS
                        case 1090:
                            symbol = "m.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSymbol;
                            break;

                        // Ukraine
                        case 1058:
                            symbol = "₴";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSymbol;
                            break;

                        // United Arab Emirates
                        case 14337:
                            symbol = "د.إ.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // United-Royaume
                        case 2057:
                            symbol = "£";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // United States
                        case 1033:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Uruguay
                        case 14346:
                            symbol = "$U";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Uzbek_Latin_CI_AS
                        case 1091:
                            // This entry keeps the culture's own symbol but fixes the placement as
                            // number, space, symbol.
                            symbol = customLocale.NumberFormat.CurrencySymbol;
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Uzbek_Cyrillic
                        case 2115:
                            symbol = "сўм";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Venezuela_100_CI_AI
                        case 8202:
                            symbol = "Bs.F.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                            break;

                        // Vietnamese_CI_AS
                        case 1066:
                            symbol = "₫";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Yemen_Arabic_100_CI_AI_KS_WS_VSM
                        case 9217:
                            symbol = "ر.ي.";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                            break;

                        // Zimbabwe
                        case 12297:
                            symbol = "$";
                            positiveCurrencyRepresentation = MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolNumber;
                            break;

                        // Fallback
                        default:
                            // Unlisted LCIDs use the culture's symbol and translate the culture's
                            // positive pattern through
                            // ConvertSystemToMMPositiveCurrencyRepresentation.
                            symbol = customLocale.NumberFormat.CurrencySymbol;
                            positiveCurrencyRepresentation =
                                Utils.ConvertSystemToMMPositiveCurrencyRepresentation(
                                    customLocale.NumberFormat.CurrencyPositivePattern);
                            break;
                    }

                    // Like the other format properties, the symbol and placement are written only
                    // when they change.
                    if (format.Item.CurrencySymbol != symbol)
                    {
                        format.Item.CurrencySymbol = symbol;
                    }

                    if (format.Item.PositiveCurrencyRepresentation != positiveCurrencyRepresentation)
                    {
                        format.Item.PositiveCurrencyRepresentation = positiveCurrencyRepresentation;
                    }
                }
                else if (!string.IsNullOrEmpty((column as Number)?.CustomCurrencySymbol))
                {
                    // This branch never touches decimal places, so the format keeps whatever it
                    // already had.
                    Number customLocale = column as Number;

                    if (format.Item.CurrencySymbol != customLocale.CustomCurrencySymbol)
                    {
                        format.Item.CurrencySymbol = customLocale.CustomCurrencySymbol;
                    }

                    // A right-hand symbol gives number-space-symbol for both signs. A left-hand
                    // symbol gives symbol-space-number, with the minus sign before the symbol.
                    if (customLocale.IsCustomCurrencySymbolOnRight)
                    {
                        if (format.Item.PositiveCurrencyRepresentation !=
                            MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol)
                        {
                            format.Item.PositiveCurrencyRepresentation =
                                MmPositiveCurrencyRepresentation.mmPositiveCurrencyNumberSpaceSymbol;
                        }

                        if (format.Item.NegativeCurrencyRepresentation !=
                            MmNegativeCurrencyRepresentation.mmNegativeCurrencySignNumberSpaceSymbol)
                        {
                            format.Item.NegativeCurrencyRepresentation =
                                MmNegativeCurrencyRepresentation.mmNegativeCurrencySignNumberSpaceSymbol;
                        }
                    }
                    else
                    {
                        if (format.Item.PositiveCurrencyRepresentation !=
                            MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber)
                        {
                            format.Item.PositiveCurrencyRepresentation =
                                MmPositiveCurrencyRepresentation.mmPositiveCurrencySymbolSpaceNumber;
                        }

                        if (format.Item.NegativeCurrencyRepresentation !=
                            MmNegativeCurrencyRepresentation.mmNegativeCurrencySignSymbolSpaceNumber)
                        {
                            format.Item.NegativeCurrencyRepresentation =
                                MmNegativeCurrencyRepresentation.mmNegativeCurrencySignSymbolSpaceNumber;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Converts the string by the property's format type and writes it only when the property
        /// has no value yet or the converted value differs. Format types not listed leave the
        /// property untouched.
        /// </summary>
        private static void updateTopicCustomPropVal(CustomProperty custProp, string SPFieldVal)
        {
            if (string.IsNullOrEmpty(SPFieldVal))
            {
                // Null or empty input clears the value without looking at the format type or the
                // current value.
                custProp.Value = null;
                return;
            }

            // If this ain't new, first check to see if we need to update at all because this is a REALLY
            // expensive operation and refresh of 10,000 items is non-responsive until we're done here.
            bool isnew = !custProp.HasValue;   
            // The format is read from the property itself, so it reflects any recreation done in
            // UpdateTopicCustomProp.
            switch (custProp.CustomPropertyFormat.FormatType)
            {
                case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean:
                    bool newBoolValue = ConvertBoolSPtoMM(SPFieldVal);
                    // Equals on the stored object compares both type and value, so a stored value
                    // of a different type counts as different and is overwritten.
                    if (isnew || !Equals(custProp.Value, newBoolValue))
                        custProp.Value = newBoolValue;
                    break;

                case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeCurrency:
                case MmCustomPropertyFormatType.mmCustomPropertyFormatTypePercentage:
                case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeReal:
                    // Passes -1 as the second argument to SPNumberToDouble, whereas
                    // ConvertIntSPtoMM and ConvertDblSPtoMM pass 0.
                    double newDblValue = Number.SPNumberToDouble(SPFieldVal, -1);
                    if (isnew || !Equals(custProp.Value, newDblValue))
                        custProp.Value = newDblValue;
                    break;

                case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDate:
                case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDateAndTime:
                    // Dates are compared through GetCustomPropDateTimeValue as DateTime values
                    // rather than through Equals on the stored object.
                    DateTime newDateTimeValue = ConvertDateTimeSPtoMM(SPFieldVal);
                    if (isnew || MMCustomProperties.GetCustomPropDateTimeValue(custProp) != newDateTimeValue)
                        custProp.Value = newDateTimeValue;
                    break;

                case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger:
                    // Rounding and overflow follow ConvertIntSPtoMM, so a value too large for an
                    // int is stored as -1.
                    int newIntValue = ConvertIntSPtoMM(SPFieldVal);
                    if (isnew || !Equals(custProp.Value, newIntValue))
                        custProp.Value = newIntValue;
                    break;

                case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText:
                case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeMultiLineText:
                case MmCustomPropertyFormatType.mmCustomPropertyFormatTypeList:
                    // Text, multiline and list formats all store the string after
                    // RemoveInvalidTopicTextCharacters.
                    if (isnew || custProp.Value != SPFieldVal)
                        custProp.Value = Utils.RemoveInvalidTopicTextCharacters(SPFieldVal);
                    break;

                default:
                    // cannot write, do not change 
                    break;
            }
        }
        #endregion Update MM methods

        /// <summary>
        /// Adds a command error for a mapped property from SharePoint.
        /// titleKey is set as the field name and details is formatted properly.
        /// </summary>
        /// <param name="errors"></param>
        /// <param name="spContext"></param>
        /// <param name="details"></param>
        private static void handlePropertyError(CommandErrors errors, SharePointContext spContext, string details)
        {
            // The stored error gets its own copy of the context, separate from the object the
            // caller keeps changing for later fields.
            SharePointContext spCtx = (SharePointContext)spContext.Clone();
            // The message is the resource text, two spaces, and then the detail text passed in.
            details = Properties.Resources.ErrMsg_UpdatingTopicProperty + "  " + details;
            CommandError ce = new CommandError(details, spCtx);
            errors.Add(ce);
        }

        #region Conversion Methods

        /// <summary>
        /// Null gives false; every other string goes to Utils.ConvertStrToBool.
        /// </summary>
        public static bool ConvertBoolSPtoMM(string strVal)
        {
            bool val = false;
            if (strVal != null)
            {
                val = Utils.ConvertStrToBool(strVal);
            }
            return val;
        }

        /// <summary>
        /// Returns "1" for true and "0" for false.
        /// </summary>
        public static string ConvertBoolMMtoSP(bool boolVal)
        {
            string val = "0";
            if (boolVal == true)
            {
                val = "1";
            }
            return val;
        }

        /// <summary>
        /// Empty input gives the MindManager null date. With useLocaleTime, the value is parsed
        /// with the current culture. Otherwise it is adjusted to UTC and its Kind is reset to
        /// Unspecified. In both parse branches a failed TryParse leaves DateTime.MinValue, which is
        /// returned without error.
        /// </summary>
        public static DateTime ConvertDateTimeSPtoMM(string spDateTime, bool useLocaleTime = true)
        {
            DateTime val;

            if (string.IsNullOrEmpty(spDateTime))
            {
                val = MMUtils.GetMMNullDate();
            }
            else if (useLocaleTime)
            {
                DateTime.TryParse(spDateTime, out val);
            }
            else
            {
                // For example, a time of 10:00 carrying a +02:00 offset becomes 08:00.
                DateTime.TryParse(spDateTime, null, DateTimeStyles.AdjustToUniversal, out val);
                // Rebuilt with Kind set to Unspecified, so the Utc-only ToLocalTime step in
                // AreMmTaskAndSpDatesEqual skips it. Rebuilding from milliseconds drops any finer
                // ticks.
                val = new DateTime(val.Year, val.Month, val.Day, val.Hour, val.Minute, val.Second,
                    val.Millisecond, DateTimeKind.Unspecified);
            }

            return val;
        }

        /// <summary>
        /// Makes display text for date columns. DateAndTime columns that show time, and Computed
        /// columns whose Format is "DateTime", get the full current-culture ToString; others get
        /// the short date. Empty input succeeds with empty text. Non-date columns, unparsable input
        /// and parsed values on other column types fail with empty text.
        /// </summary>
        public static bool TryConvertDateTimeSPToLocalTextFormat(string spDateTime, BaseColumn column, out string convertedVal)
        {
            // The output is set up front, so every failing path returns empty text.
            convertedVal = string.Empty;
            bool success = false;

            if (!SPUtils.IsColumnWithDateTimeValue(column))
            {
                return success;
            }

            if (string.IsNullOrEmpty(spDateTime))
            {
                success = true;
            }            
            else if (DateTime.TryParse(spDateTime, out DateTime converted))
            {
                if (column is DateAndTime dateTimeCol)
                {
                    convertedVal = dateTimeCol.DisplayDateAndTime ? converted.ToString() : converted.ToShortDateString() ;
                    success = true;
                }
                else if (column is Computed computedCol)
                {
                    convertedVal = computedCol.Format == "DateTime" ? converted.ToString() : converted.ToShortDateString();
                    success = true;
                }
            }

            return success;
        }

          /// <summary>
          /// Decides whether a MindManager task date already matches a SharePoint date. Both null
          /// counts as equal and one null as different. Otherwise the SharePoint value is snapped
          /// to a valid start or due date by the document's calendar and compared exactly.
          /// </summary>
          public static bool AreMmTaskAndSpDatesEqual(DateTime mmDateTime, DateTime spDateTime, 
            IDocumentObject docObject, bool isStartDate)      
        {
            // Only Utc values are shifted. Local and Unspecified values, including those built in
            // the UTC branch of ConvertDateTimeSPtoMM, are compared as they are.
            if (spDateTime.Kind == DateTimeKind.Utc)
            {
                spDateTime = spDateTime.ToLocalTime();
            }

            // True when both dates are null or both are present. The calendar step below refines
            // only the case where both are present.
            bool areEqual = MMUtils.IsMMDateNull(mmDateTime) == SPUtils.IsSPDateNull(spDateTime);
            if (areEqual && !MMUtils.IsMMDateNull(mmDateTime))
            {
                // The document and its calendar are wrapped so both COM objects are released after
                // the comparison.
                using (ComObjectWrapper<Document> doc = ComUtilities.CreateComObjectWrapper(docObject.Document))
                using (ComObjectWrapper<Calendar> cal = ComUtilities.CreateComObjectWrapper(doc.Item.Calendar))
                {
                    // We need to convert spDateTime to a valid MM date if it isn't one
                    DateTime validSpDateTime = isStartDate
                        ? cal.Item.ConvertToValidStartDate(spDateTime)
                        : cal.Item.ConvertToValidDueDate(spDateTime);
                    // Now that we have a valid MM datetime, we can see if the
                    // it's the same or not as the MM datetime we've passed in
                    areEqual = mmDateTime == validSpDateTime;
                }
            }
            return areEqual;
        }

        /// <summary>
        /// Non-null dates pass through unchanged; the MindManager null date maps to the SharePoint
        /// null date.
        /// </summary>
        public static DateTime ConvertDateTimeMMtoSP(DateTime mmDateTime)
        {
            if (!MMUtils.IsMMDateNull(mmDateTime))
            {
                return mmDateTime;
            }
            else
            {
                return SPUtils.GetSPNullDate();
            }
        }

        /// <summary>
        /// Empty input gives -1. Values at or below 1 are treated as fractions and scaled by 100,
        /// and the int cast then truncates toward zero: 0.5 gives 50, 0.333 gives 33, 1 gives 100,
        /// and 75 stays 75.
        /// </summary>
        public static int ConvertTaskPercentSPtoMM(string spComplete)
        {
            int val = 0;

            if (string.IsNullOrEmpty(spComplete))
            {
                val = -1;
            }
            else
            {
                // SPNumberToPercentComplete does the string parsing; this method only scales and
                // truncates the result.
                double dblVal = Number.SPNumberToPercentComplete(spComplete);
                if (dblVal <= 1)
                    dblVal *= 100;
                val = (int)dblVal;
            }

            return val;
        }

        /// <summary>
        /// Reverses the percent conversion. Negative inputs such as the -1 empty marker give null,
        /// and others become fractions, so 50 gives 0.5.
        /// </summary>
        public static double? ConvertTaskPercentMMtoSP(int MMComplete)
        {
            double? val;
            val = null;

            if (MMComplete >= 0)
            {
                double dblVal = Convert.ToDouble(MMComplete);
                val = dblVal / 100;
            }
            return val;
        }

        public static int ConvertIntSPtoMM(string spInt)
        {
            // Null input gives 0 without parsing.
            int val = 0;

            if (spInt != null)
            {
                // Passes 0 as the second argument to SPNumberToDouble before rounding.
                double dblVal = NumberBase.SPNumberToDouble(spInt, 0);
                try
                {
                    // Convert.ToInt32 rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
                    // A value outside the int range overflows and yields -1.
                    val = Convert.ToInt32(dblVal);
                }
                catch (OverflowException) { val = -1; }
            }

            return val;
        }

        /// <summary>
        /// Convert.ToString formats with the current culture.
        /// </summary>
        public static string ConvertIntMMToSP(int mmInt)
        {
            string val = Convert.ToString(mmInt);

            return val;
        }

        /// <summary>
        /// Null gives 0. Other input is parsed with 0 as SPNumberToDouble's second argument and is
        /// not rounded.
        /// </summary>
        public static double ConvertDblSPtoMM(string spDbl)
        {
            double val = 0;

            if (spDbl != null)
            {
                val = NumberBase.SPNumberToDouble(spDbl, 0);
            }

            return val;
        }

        /// <summary>
        /// Formatted with the current culture, so the decimal separator follows machine settings;
        /// 1.5 may come out as "1,5".
        /// </summary>
        public static string ConvertDblMMtoSP(double mmDbl)
        {
            string val = Convert.ToString(mmDbl);

            return val;
        }

        /// <summary>
        /// The indexer throws KeyNotFoundException when the schema has no Priority column.
        /// </summary>
        public static MmTaskPriority ConvertPrioritySPtoMM(SortedList<string, BaseColumn> schema, string spPriority)
        {
            return ConvertPrioritySPtoMM(schema[SPMappingUtilities.InternalName_Enum.Priority], spPriority);
        }
        /// <summary>
        /// Blank values give no priority. For choice columns, the value's position in the choice
        /// list, found by exact match, picks the priority through GetPriorityByIndex, with -1
        /// passed when the value is not a choice. Non-choice columns and columns without choices
        /// keep level 3.
        /// </summary>
        public static MmTaskPriority ConvertPrioritySPtoMM(BaseColumn column, string spPriority)
        {
            MmTaskPriority priority = MmTaskPriority.mmTaskPriority3;      // normal
            if (Utils.IsBlank(spPriority))
                priority = MmTaskPriority.mmTaskPriorityNone;
            else if (column is Choice)
            {
                List<string> choices = (column as Choice).Choices;
                if (choices != null)
                    priority = MMUtils.GetPriorityByIndex(choices.IndexOf(spPriority));
            }

            return priority;
        }
        #endregion Conversion methods

        #region Misc Utilities

        /// <summary>
        /// Removes any custom properties from the topic that are not indicated in the uris collection.
        /// </summary>
        /// <param name="aTopic"></param>
        /// <param name="customList"></param>
        private static void VerifyCustomProperties(Topic aTopic, IEnumerable<string> uris,
            List<MMHelpers.CustomPropertyInfo> customPropertyInfos)
        {
            // Collects the URIs of existing properties that are missing from the allowed set. The
            // COM collections are opened only when something needs removing.
            List<string> toRemove = new List<string>();
            // A caller's HashSet is reused as it is. The mapping overload passes a LINQ query, so
            // a new set is built from it.
            HashSet<string> urisHash = uris as HashSet<string> ?? new HashSet<string>(uris);
            customPropertyInfos.ForEach(info =>
            {
                if (!urisHash.Contains(info.Uri))
                    toRemove.Add(info.Uri);
            });
            if (!toRemove.Any())
                return;

            using (ComObjectWrapper<DataContainer> data = ComUtilities.CreateComObjectWrapper(aTopic.DataContainer))
            using (ComObjectWrapper<CustomProperties> custProps = ComUtilities.CreateComObjectWrapper(data.Item.CustomProperties))
            using (ComObjectWrapper<CustomPropertyCollection> propCollection = ComUtilities.CreateComObjectWrapper(custProps.Item.CustomPropertyCollection))
            {
                toRemove.ForEach(uri =>
                {
                    try
                    {
                        // Each removal is tried on its own. An exception for one URI is swallowed,
                        // so the remaining URIs are still removed.
                        propCollection.Item.RemoveCustomProperty(uri);
                    }
                    catch { }
                });
            }
        }

        /// <summary>
        /// Builds the allowed URIs from each mapping's FieldId through CreateCustomPropUri. When
        /// the topic has no custom properties, it returns without building anything.
        /// </summary>
        private static void VerifyCustomProperties(Topic aTopic, IEnumerable<SPFieldMapping> mapping,
            List<MMHelpers.CustomPropertyInfo> customPropertyInfos)
        {
            if (customPropertyInfos.Any())
            {
                // The query is lazy and is enumerated once, when the string overload builds its
                // HashSet.
                var uris = mapping.Select(item => MMUtils.CreateCustomPropUri(item.FieldId));
                VerifyCustomProperties(aTopic, uris, customPropertyInfos);
            }
        }


        #endregion Misc utilities

    }
}
