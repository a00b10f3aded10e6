/*
 * Helpers for remote data sources. It holds a table of localized default names for the topic
 * fields, and a lookup of a field's name in that table. It also has a builder and a test for asset
 * URIs that sit under a source type URI. BuildSourceAssetUri joins segments with UriPath.Combine,
 * and IsSourceAssetUri checks a URI against the same source type prefix with
 * UriPath.IsPathStartWith.
 */
using System;
using Elnerex.IO.Utilities;
using static System.FormattableString;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Remote data utilities
    /// </summary>
    public static class RemoteDataUtilities
    {
        /// <summary>
        /// Gets topic field names dictionary
        /// </summary>
        public static System.Collections.Generic.IReadOnlyDictionary<Elnerex.RemoteData.TopicField, string> TopicFieldDefaultNames { get; } = new System.Collections.Generic.Dictionary<Elnerex.RemoteData.TopicField, string>()
        {
            { Elnerex.RemoteData.TopicField.Text, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldText },
            { Elnerex.RemoteData.TopicField.Tag, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldTag },
            { Elnerex.RemoteData.TopicField.Icon, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldIcon },
            { Elnerex.RemoteData.TopicField.Hyperlink, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldHyperlink },
            { Elnerex.RemoteData.TopicField.PropertyText, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldPropertyText },
            { Elnerex.RemoteData.TopicField.PropertyMultilineText, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldPropertyMultilineText },
            { Elnerex.RemoteData.TopicField.PropertyDate, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldPropertyDate },
            { Elnerex.RemoteData.TopicField.PropertyDateTime, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldPropertyDateTime },
            { Elnerex.RemoteData.TopicField.PropertyNumber, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldPropertyNumber },
            { Elnerex.RemoteData.TopicField.PropertyInteger, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldPropertyInteger },
            { Elnerex.RemoteData.TopicField.PropertyPercentage, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldPropertyPercentage },
            { Elnerex.RemoteData.TopicField.PropertyCurrency, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldPropertyCurrency },
            { Elnerex.RemoteData.TopicField.PropertyList, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldPropertyList },
            { Elnerex.RemoteData.TopicField.PropertyBoolean, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldPropertyBoolean },
            { Elnerex.RemoteData.TopicField.Priority, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldPriority },
            { Elnerex.RemoteData.TopicField.Progress, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldProgress },
            { Elnerex.RemoteData.TopicField.StartDate, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldStartDate },
            { Elnerex.RemoteData.TopicField.DueDate, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldDueDate },
            { Elnerex.RemoteData.TopicField.Resource, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldResource },
            { Elnerex.RemoteData.TopicField.Notes, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldNotes },
            { Elnerex.RemoteData.TopicField.Comments, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldComments },
            { Elnerex.RemoteData.TopicField.Subtopics, Elnerex.Wildcat.RestClient.Properties.Resources.TopicFieldSubtopics },
        };

        /// <summary>
        /// Gives sourceTypeUri, sourceId and asset joined in that order, or only sourceTypeUri and
        /// asset when sourceId is null or empty.
        /// </summary>
        internal static string BuildSourceAssetUri(string sourceTypeUri, string sourceId, string asset)
        {
            if (string.IsNullOrEmpty(sourceId))
            {
                // Most likely that this client is dummy.
                return UriPath.Combine(sourceTypeUri, asset);
            }

            return UriPath.Combine(sourceTypeUri, sourceId, asset);
        }

        /// <summary>
        /// Tells whether uri lies under the path of sourceTypeUri.
        /// </summary>
        internal static bool IsSourceAssetUri(string sourceTypeUri, string uri)
        {
            // Null, empty, relative or malformed input returns false before any Uri object is
            // built.
            if (string.IsNullOrEmpty(uri) || !Uri.IsWellFormedUriString(uri, UriKind.Absolute))
            {
                return false;
            }

            // sourceTypeUri must be an absolute URI, since the Uri constructor throws for a
            // relative or malformed string.
            return UriPath.IsPathStartWith(new Uri(uri), new Uri(sourceTypeUri));
        }

        /// <summary>
        /// Looks up the localized default name of the field in TopicFieldDefaultNames.
        /// </summary>
        internal static string GetTopicFieldName(Elnerex.RemoteData.TopicField topicField)
        {
            // Dictionary.TryGetValue overwrites the out value with null when the key is missing.
            // An unmapped field therefore yields null, not this empty string.
            var fieldName = string.Empty;
            TopicFieldDefaultNames.TryGetValue(topicField, out fieldName);
            return fieldName;
        }
    }
}
