/*
 * Describes a topic marker group and links it to a SharePoint column or to the categories group.
 * One constructor builds it from a column, placing it in the connector's attribute namespace and
 * taking names, id and exclusivity from the column. Another reads a MindManager marker group: it
 * picks the URI from whichever of two known attribute namespaces the group carries, then reads
 * ColumnId and InternalName from that namespace's attributes. IsValid and IsCategories then decide
 * whether the result can be used; a categories group needs no column data.
 */
using System;
using MMSharePointConnector.Data;
using Elnerex;
using Elnerex.MindManager.Interop;
using O365Comm.Columns;

namespace MMSharePointConnector.MMHelpers
{
    internal class MarkerGroupInfo
    {
        internal string Uri { get; set; } = string.Empty;

        internal string DisplayName { get; set; } = string.Empty;

        internal string InternalName { get; set; } = string.Empty;

        internal string ColumnId { get; set; } = string.Empty;

        internal string GroupId { get; set; } = string.Empty;

        internal MmMapMarkerGroupType GroupType { get; set; } = MmMapMarkerGroupType.mmMapMarkerGroupTypeTextLabel;

        internal bool MutuallyExclusive { get; set; }

        internal MarkerGroupInfo()
        {
        }

        internal MarkerGroupInfo(BaseColumn column, MmMapMarkerGroupType groupType = MmMapMarkerGroupType.mmMapMarkerGroupTypeTextLabel)
        {
            Uri = MMUtils.SpaiAttrNameSpace;
            DisplayName = column.DisplayName;
            InternalName = column.Name;
            ColumnId = column.Id;
            GroupType = groupType;
            // Only a Choice column that disallows multiple values is exclusive; any other column
            // type yields true from the ?? and so is not exclusive.
            MutuallyExclusive = !((column as Choice)?.AllowMultiValue ?? true);
        }

        internal MarkerGroupInfo(MapMarkerGroup group)
        {
            // The connector namespace is checked before the categories namespace; a group with
            // neither gets an empty URI, which skips the attribute read below and makes IsValid
            // false.
            Uri = group.ContainsAttributesNamespace(MMUtils.SpaiAttrNameSpace) ? MMUtils.SpaiAttrNameSpace
                        : group.ContainsAttributesNamespace("http://schemas.elnerex.com/MindManager/MsOutlookLinker/2005") ? "http://schemas.elnerex.com/MindManager/MsOutlookLinker/2005" : string.Empty;

            DisplayName = group.Name;
            GroupId = group.GroupId;
            GroupType = group.Type;
            MutuallyExclusive = group.MutuallyExclusive;

            if (!string.IsNullOrEmpty(Uri))
            {
                // Attributes that are absent leave ColumnId and InternalName empty, so such a
                // group fails IsValid unless it is the categories group.
                using(var groupAttrWrapper = ComUtilities.CreateComObjectWrapper(group.GetAttributes(Uri)))
                {
                    if (groupAttrWrapper.IsValid)
                    {
                        // Read all the standard attributes
                        if (groupAttrWrapper.Item.HasAttribute("ColumnId"))
                            ColumnId = groupAttrWrapper.Item.GetAttributeValue("ColumnId");
                        if (groupAttrWrapper.Item.HasAttribute("InternalName"))
                            InternalName = groupAttrWrapper.Item.GetAttributeValue("InternalName");
                    }
                }
            }
        }

        /// <summary>
        /// Requires a URI and, when allowEmptyName is false, a display name; a non-categories group
        /// also needs both InternalName and ColumnId. For example, a group built from a column
        /// whose Id is empty is invalid.
        /// </summary>
        internal bool IsValid(bool allowEmptyName = true)
        {
            return !string.IsNullOrEmpty(Uri) && (allowEmptyName || !string.IsNullOrEmpty(DisplayName))
                && (IsCategories() || (!string.IsNullOrEmpty(InternalName) && !string.IsNullOrEmpty(ColumnId)));
        }

        internal bool IsCategories()
        {
            return Uri == "http://schemas.elnerex.com/MindManager/MsOutlookLinker/2005";
        }

        /// <summary>
        /// Valid through IsCategories even though it carries no column id or internal name.
        /// </summary>
        internal static MarkerGroupInfo CreateCategoriesGroupInfo()
        {
            return new MarkerGroupInfo() { Uri = "http://schemas.elnerex.com/MindManager/MsOutlookLinker/2005", DisplayName = Properties.Resources.Tag_Categories };
        }
    }
}
