/*
 * Reads, creates, searches and removes MindManager custom properties on topics, and shapes each
 * new property's format from a SharePoint column definition. The topic-level lookup and removal
 * methods first check that the topic's data container holds properties. They then open the
 * container and its property set through disposable COM wrappers and pass the set to an overload
 * that does the work, so a caller already holding the set can skip the wrappers. Properties are
 * matched by a URI built from an internal name, not by display name. Properties returned to
 * callers are left unreleased, while those only inspected are released inside the loop.
 */
using System;
using System.Collections.Generic;
using MMSharePointConnector.Data;
using OMN = O365Comm.Connectors;
using OMC = O365Comm.Columns;
using MM8 = Elnerex.MindManager.Interop;


namespace MMSharePointConnector
{
    static class MMCustomProperties
    {
        public const int DataContainerWidth = 100;

        /// <summary>
        /// Reports whether the topic's data container has any type other than none. Each
        /// topic-level lookup below checks this before opening the property set.
        /// </summary>
        static public bool HasDataContainerProperties(MM8.Topic aTopic)
        {
            bool hasProps = false;

            using (var container = Elnerex.ComUtilities.CreateComObjectWrapper(aTopic.DataContainer))
            {
                hasProps = container.Item.DataContainerType != MM8.MmDataContainerType.mmDataContainerTypeNone;
            }

            return hasProps;
        }

        /// <summary>
        /// Returns false without opening the property set when the topic has no data container
        /// properties.
        /// </summary>
        static public bool DoesTopicCustPropExist(MM8.Topic aTopic, string internalPropName)
        {
            bool propExists = false;

            if (HasDataContainerProperties(aTopic))
            {
                using (var container = Elnerex.ComUtilities.CreateComObjectWrapper(aTopic.DataContainer))
                using (var customProps = Elnerex.ComUtilities.CreateComObjectWrapper(container.Item.CustomProperties))
                {
                    propExists = DoesTopicCustPropExist(customProps.Item, internalPropName);
                }
            }

            return propExists;
        }

        static public bool DoesTopicCustPropExist(MM8.CustomProperties customProps, string internalPropName)
        {
            bool propExists = false;
            // Matching uses string Equals, so the built URI must agree with the stored URI
            // exactly, including case.
            var propUri = MMUtils.CreateCustomPropUri(internalPropName);

            foreach (MM8.CustomProperty prop in customProps.CustomPropertyCollection)
            {
                if (propUri.Equals(prop.Uri))
                    propExists = true;

                // Every enumerated property is released, the matching one included, because only a
                // yes/no answer leaves this method.
                Elnerex.ComUtilities.Release(prop);

                if (propExists)
                    break;
            }

            return propExists;
        }

        /// <summary>
        /// Returns null when the topic has no data container properties or no property has the
        /// matching URI.
        /// </summary>
        static public MM8.CustomProperty GetCustProp(MM8.Topic aTopic, string internalName)
        {
            MM8.CustomProperty foundProp = null;

            if (HasDataContainerProperties(aTopic))
            {
                using (var container = Elnerex.ComUtilities.CreateComObjectWrapper(aTopic.DataContainer))
                using (var tempProps = Elnerex.ComUtilities.CreateComObjectWrapper(container.Item.CustomProperties))
                {
                    foundProp = GetCustProp(tempProps.Item, internalName);
                }
            }
            
            return foundProp;
        }

        static public MM8.CustomProperty GetCustProp(MM8.CustomProperties customProps, string internalName)
        {
            MM8.CustomProperty foundProp = null;

            using (var spProps = Elnerex.ComUtilities.CreateComObjectWrapper(customProps.CustomPropertyCollection))
            {
               
                var propUri = MMUtils.CreateCustomPropUri(internalName);


                // Non-matching properties are released as the loop passes them. The match is
                // returned unreleased, so the caller owns that COM reference and must release it.
                foreach (MM8.CustomProperty prop in spProps.Item)
                {
                    if (propUri.Equals(prop.Uri))
                    {
                        foundProp = prop;
                        break;
                    }

                    Elnerex.ComUtilities.Release(prop);
                }
            }

            return foundProp;
        }

        /// <summary>
        /// Adds a property typed from the field mapping's topic field, then tunes its format only
        /// when the column kind agrees with that format type. For example, a choice column mapped
        /// to a text topic field gets a text format. The choice branch is then skipped, and because
        /// the column is not single text, no tuning happens at all. The new property is returned
        /// unreleased.
        /// </summary>
        static public MM8.CustomProperty AddCustProp(MM8.CustomProperties customProps, OMN.List spList, OMC.BaseColumn column, SPFieldMapping fieldMapping, bool isBasic = true)
        {
            MM8.CustomProperty prop = CreateCustomProperty(customProps, fieldMapping);

            using (var propFormat = Elnerex.ComUtilities.CreateComObjectWrapper(prop.CustomPropertyFormat))
            {
                // The format type is read back from the new property, so each branch below tests
                // the format the property reports rather than the requested topic field.
                MM8.MmCustomPropertyFormatType formatType = propFormat.Item.FormatType;

                // Build out property based on data type.
                if( column is OMC.Choice && formatType == MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeList)
                {
                    OMC.Choice tempChoice = column as OMC.Choice;

                    // If not use fill is defined OMC counts this as false.
                    // For MM, if not user fill is specified, that means don't accept choices not in the list,
                    //   therefore, we need to do the opposite here.
                    propFormat.Item.EnableEdit = true;

                    // A choice column with a null or empty choice list leaves the list format with
                    // no options, still editable.
                    if (tempChoice.Choices != null && tempChoice.Choices.Count > 0)
                    {
                        foreach (string choice in tempChoice.Choices)
                        {
                            propFormat.Item.AddListOption(choice);
                        }
                    }
                    else
                    {
                        propFormat.Item.EnableEdit = true;
                    }
                }
                else if (column is OMC.SingleText && formatType == MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText)
                {
                    OMC.SingleText tempChoice = column as OMC.SingleText;

                    // A positive limit is copied; zero or a negative value sets -1 on the
                    // property.
                    if (tempChoice.MaxCharacters > 0)
                    {
                        propFormat.Item.MaximumTextLength = tempChoice.MaxCharacters;
                    }
                    else
                    {
                        propFormat.Item.MaximumTextLength = -1;
                    }
                }
                else if (column is OMC.NumberBase)
                {
                    // Only currency, percentage and real formats take decimal places, so a number
                    // column mapped to an integer property keeps its default. A negative decimal
                    // count from the column is ignored.
                    if( formatType == MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeCurrency ||
                        formatType == MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypePercentage ||
                        formatType == MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeReal)
                    {
                        OMC.NumberBase tempChoice = column as OMC.NumberBase;

                        if (tempChoice.NumberOfDecimalPlaces >= 0)
                        {
                            propFormat.Item.DecimalPlaces = tempChoice.NumberOfDecimalPlaces;
                        }
                    }
                }
                else if(column is OMC.PersonOrGroup && formatType == MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeList)
                {
                    // ...Allow this, but there is no guarentee that these lists should remain in sync with SP.
                    propFormat.Item.EnableEdit = false;

                    // This assumes that we will never delete users from the site.
                    // We could compare with a neutered and more static list to see if we should add the current user.
                    // If the user changes though, this means we have to recompute all users.
                    OMN.Site site = spList?.Container as OMN.Site;
                    // When the list is null or its container is not a site, the person list gets
                    // no options. Members are added first, then groups only if the column allows
                    // group selection.
                    if (site != null)
                    {
                        site.Members.ForEach(member => {
                            propFormat.Item.AddListOption(member.DisplayName);
                        });

                        if ((column as OMC.PersonOrGroup).AllowGroupSelection)
                        {
                            site.Groups.ForEach(group => {
                                propFormat.Item.AddListOption(group.DisplayName);
                            });
                        }
                    }
                }

            }

            // Do this last or whatever has been set above will be cleared.
            prop.Basic = isBasic;

            return prop;
        }
       
        /// <summary>
        /// Failures anywhere, including COM errors while opening the container, are logged and
        /// swallowed, so callers get no result that tells them removal failed.
        /// </summary>
        static public void RemoveCustPropIfExist(MM8.Topic aTopic, string internalName )
        {
            try
            {
                if (HasDataContainerProperties(aTopic))
                {
                    using (var container = Elnerex.ComUtilities.CreateComObjectWrapper(aTopic.DataContainer))
                    using( var customProps = Elnerex.ComUtilities.CreateComObjectWrapper(container.Item.CustomProperties))
                    {

                        RemoveCustPropIfExist(customProps.Item, internalName);
                    }
                }
            }
            catch (Exception exp)
            {
                Logging.LogException(exp, "Error removing MM custom property.");
            }
        }

        static public void RemoveCustPropIfExist(MM8.CustomProperties customProps, string internalName)
        {
            
            try
            {
                // The collection is scanned first so that RemoveCustomProperty is only called with
                // a URI known to be present.
                if (DoesTopicCustPropExist(customProps, internalName))
                {
                    using (var spProps = Elnerex.ComUtilities.CreateComObjectWrapper(customProps.CustomPropertyCollection))
                    {
                        string propUri = MMUtils.CreateCustomPropUri(internalName);
                        spProps.Item.RemoveCustomProperty(propUri);
                    }
                }
            }
            catch (Exception exp)
            {
                Logging.LogException(exp, "Error removing MM custom property.");
            }
        }


        /// <summary>
        /// Removing any blank space and replacing with an appropriate char sequence.
        /// </summary>
        /// <param name="dispName"></param>
        /// <returns></returns>
        static public string NameToSafePropName(string dispName)
        {
            // Replaces each space with the replacement token; for example, "Due Date" becomes
            // "Due_x0020_Date". A null name throws.
            return dispName.Replace(" ", BlankStrReplacement);
        }

        /// <summary>
        /// Replace the key phrase needed for MM custom property names and replace with an appropriate char sequence.
        /// </summary>
        /// <param name="propName"></param>
        /// <returns></returns>
        static public string PropNameToDispName(string propName)
        {
            // Reverses NameToSafePropName, so "Due_x0020_Date" returns to "Due Date". A display
            // name that already contained the token also comes back with a space in its place.
            return propName.Replace(BlankStrReplacement, " ");
        }


        /// <summary>
        /// Text is the default, so the non-property topic fields listed below and any unlisted
        /// value all map to the text format.
        /// </summary>
        internal static MM8.MmCustomPropertyFormatType TopicFieldToPropertyType(Elnerex.RemoteData.TopicField topicField)
        {
            MM8.MmCustomPropertyFormatType propType = MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText;

            switch(topicField)
            {
                case Elnerex.RemoteData.TopicField.PropertyText:
                    propType = MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeText;
                    break;

                case Elnerex.RemoteData.TopicField.PropertyMultilineText:
                    propType = MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeMultiLineText;
                    break;
                case Elnerex.RemoteData.TopicField.PropertyDate:
                    propType = MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDate;
                    break;
                case Elnerex.RemoteData.TopicField.PropertyDateTime:
                    propType = MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDateAndTime;  // DateAndTime
                    break;
                case Elnerex.RemoteData.TopicField.PropertyNumber:
                    propType = MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeReal;  // Real
                    break;
                case Elnerex.RemoteData.TopicField.PropertyInteger:
                    propType = MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeInteger;  // integer
                    break;
                case Elnerex.RemoteData.TopicField.PropertyPercentage:
                    propType = MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypePercentage; // Percentage
                    break;
                case Elnerex.RemoteData.TopicField.PropertyCurrency:
                    propType = MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeCurrency; // Currency
                    break;
                case Elnerex.RemoteData.TopicField.PropertyList:
                    propType = MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeList; // List
                    break;
                case Elnerex.RemoteData.TopicField.PropertyBoolean:
                    propType = MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeBoolean; // Boolean
                    break;
                case Elnerex.RemoteData.TopicField.TopicFieldNone:
                    break;
                case Elnerex.RemoteData.TopicField.TopicFieldNotes:
                    break;
                case Elnerex.RemoteData.TopicField.TopicFieldText1:
                    break;
                case Elnerex.RemoteData.TopicField.TopicFieldText2:
                    break;
                case Elnerex.RemoteData.TopicField.TopicFieldText3:
                    break;
                case Elnerex.RemoteData.TopicField.TopicFieldText4:
                    break;
                case Elnerex.RemoteData.TopicField.TopicFieldText5:
                    break;
                case Elnerex.RemoteData.TopicField.TopicFieldText6:
                    break;
                case Elnerex.RemoteData.TopicField.TopicFieldText7:
                    break;
                case Elnerex.RemoteData.TopicField.TopicFieldText8:
                    break;
                case Elnerex.RemoteData.TopicField.TopicFieldUrl:
                    break;
            }

            return propType;
        }

        static internal bool IsDateOrTimeProperty(MM8.CustomProperty prop)
        {
            // Time-only formats count alongside date and date-and-time, so all three go through
            // the date conversion in GetCustomPropertyValue.
            MM8.MmCustomPropertyFormatType formatType = prop.CustomPropertyFormat.FormatType;

            return formatType == MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDate ||
                formatType == MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeDateAndTime ||
                formatType == MM8.MmCustomPropertyFormatType.mmCustomPropertyFormatTypeTime;
        }


        static internal DateTime GetCustomPropDateTimeValue(MM8.CustomProperty prop)
        {
            // The value must be a boxed DateTime or the cast throws. An Unspecified kind is
            // relabelled Local with the same ticks, so 14:30 stays 14:30 and is not shifted.
            // Values already marked Utc or Local pass through unchanged.
            DateTime propDate = (DateTime)prop.Value;

            if (propDate.Kind == DateTimeKind.Unspecified)
            {
                propDate = new DateTime(propDate.Ticks, DateTimeKind.Local);
            }

            return propDate;
        }

        static internal object GetCustomPropertyValue(MM8.CustomProperty prop)
        {

            object propVal = null;

            // A property without a value yields null, so the date cast never runs on a missing
            // value.
            if (prop.HasValue)
            {
                if (IsDateOrTimeProperty(prop))
                {
                    propVal = GetCustomPropDateTimeValue(prop);
                }
                else
                {
                    propVal = prop.Value;
                }
            }

            return propVal;
        }

        static internal void EnsureCustomProperties(MM8.Topic aTopic)
        {
            // Inserts the property set only when the container type is none, so repeated calls do
            // not insert twice.
            if (HasDataContainerProperties(aTopic) == false)
            {
                using (var container = Elnerex.ComUtilities.CreateComObjectWrapper(aTopic.DataContainer))
                {
                    container.Item.InsertCustomProperties();
                }
            }
        }

        /// <summary>
        /// Token substituted for each space by NameToSafePropName and turned back into a space by
        /// PropNameToDispName.
        /// </summary>
        public const string BlankStrReplacement = "_x0020_";

        /// <summary>
        /// Collects the display name, URI and value of each basic property on the topic, releasing
        /// each COM property after its data is copied out. With bidirectionalPropertiesOnly set,
        /// the topic must pass CanContainBidirectionalCustomProperties and read-only properties are
        /// skipped. With spPropertiesOnly set, which is the default, only URIs starting with
        /// SpaiAttrNameSpace are kept. A topic without properties gives an empty list.
        /// </summary>
        static internal List<MMSharePointConnector.MMHelpers.CustomPropertyInfo> GetCustomPropertiesInfo(MM8.Topic aTopic, bool bidirectionalPropertiesOnly = false, bool spPropertiesOnly = true)
        {
            var propInfoList = new List<MMSharePointConnector.MMHelpers.CustomPropertyInfo>();

            if (HasDataContainerProperties(aTopic))
            {
                if( bidirectionalPropertiesOnly == false || MMSharePointConnector.MMHelpers.MMTopic.CanContainBidirectionalCustomProperties(aTopic))
                {
                    using (var container = Elnerex.ComUtilities.CreateComObjectWrapper(aTopic.DataContainer))
                    using (var customProps = Elnerex.ComUtilities.CreateComObjectWrapper(container.Item.CustomProperties))
                    using (var tempProps = Elnerex.ComUtilities.CreateComObjectWrapper(customProps.Item.CustomPropertyCollection))
                    {
                        foreach (MM8.CustomProperty prop in tempProps.Item)
                        {
                            if (!bidirectionalPropertiesOnly || !prop.ReadOnly)
                            {
                                if (prop.Basic)
                                {
                                    // A null URI makes the comparison null rather than true, so it
                                    // is excluded whenever spPropertiesOnly is set.
                                    if(!spPropertiesOnly || prop.Uri?.StartsWith(MMUtils.SpaiAttrNameSpace) == true)
                                    {
                                        var propInfo = new MMSharePointConnector.MMHelpers.CustomPropertyInfo();

                                        propInfo.DisplayName = prop.CustomPropertyName;
                                        propInfo.Uri = prop.Uri;
                                        propInfo.Value = GetCustomPropertyValue(prop);

                                        propInfoList.Add(propInfo);
                                    }
                                }
                            }

                            Elnerex.ComUtilities.Release(prop);
                        }
                    }
                }
            }

            return propInfoList;
        }

        /// <param name="customProps">This Param is passed in so we can use a wrapper that has already been built.</param>
        static private MM8.CustomProperty CreateCustomProperty(MM8.CustomProperties customProps, SPFieldMapping fieldMapping)
        {
            // The URI is built from the mapping's internal name the same way the lookups build it,
            // so GetCustProp and RemoveCustPropIfExist can find this property again. The new
            // property is not released here.
            MM8.CustomProperty prop = null;

            using (var spProps = Elnerex.ComUtilities.CreateComObjectWrapper(customProps.CustomPropertyCollection))
            {
                MM8.MmCustomPropertyFormatType propType = TopicFieldToPropertyType(fieldMapping.TopicField);
                string propName = MMUtils.CreateCustomPropUri(fieldMapping.InternalName);

                prop = spProps.Item.AddCustomProperty(propName, fieldMapping.DisplayName, propType);
            }

            return prop;
        }

    }
}
