using Elnerex.Wildcat.RestClient.Properties;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// Value conversions shared by the task mappings: remote values to the values of topic fields
    /// and back.
    /// </summary>
    internal class BaseMapping
    {
        private protected string MapToText(string text) => text ?? string.Empty;

        /// <summary>
        /// Dates go to the topic in local time; a missing date gives a null value.
        /// </summary>
        private protected JToken MapToLocalDateTime(DateTimeOffset? dateTime) =>
            dateTime.HasValue ? new JValue(dateTime.Value.LocalDateTime) : JValue.CreateNull();

        private protected JToken MapToBoolean(bool? value) => new JValue(value);

        /// <summary>
        /// A note as its plain text and its HTML.
        /// </summary>
        private protected JObject MapToNotes(BaseBody body)
        {
            if (body == null)
                return MapToNotes(string.Empty);
            if (body.ContentType == EmjContentType.Html)
                return new JObject { { "text", HtmlToText(body.Content) }, { RemoteDataConstants.Html, body.Content ?? string.Empty } };
            return MapToNotes(body.Content);
        }

        private protected JObject MapToNotes(string text)
        {
            text ??= string.Empty;
            var html = string.Join("<br/>", text.Replace("\r\n", "\n").Split('\n').Select(WebUtility.HtmlEncode));
            return new JObject { { "text", text }, { RemoteDataConstants.Html, html } };
        }

        /// <summary>
        /// The labels a check item's state is shown with: checked, then unchecked.
        /// </summary>
        private protected IEnumerable<string> GetCheckItemLabelNames() => new[] { Resources.ItemCompletedLabel, Resources.ItemOpenLabel };

        private protected string MapToCheckItemLabel(bool? isChecked) =>
            isChecked == true ? Resources.ItemCompletedLabel : Resources.ItemOpenLabel;

        /// <summary>
        /// A label is read by its place in the allowed labels the topic sent (checked first), else
        /// by the own labels; an unknown label gives null.
        /// </summary>
        private protected bool? MapToCheckItemState(string label, IEnumerable<string> allowedLabels)
        {
            var labels = allowedLabels?.ToList() ?? new List<string>();
            var index = labels.IndexOf(label);
            if (index < 0)
            {
                labels = GetCheckItemLabelNames().ToList();
                index = labels.FindIndex(l => string.Equals(l, label, StringComparison.CurrentCultureIgnoreCase));
            }
            switch (index)
            {
                case 0:
                    return true;
                case 1:
                    return false;
                default:
                    return null;
            }
        }

        private static string HtmlToText(string html) =>
            WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(
                System.Text.RegularExpressions.Regex.Replace(html ?? string.Empty, @"<br\s*/?>|</p>", "\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase),
                "<[^>]*>", string.Empty)).Trim();
    }
}
