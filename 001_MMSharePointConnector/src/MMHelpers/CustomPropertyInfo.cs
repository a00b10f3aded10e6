/*
 * Plain holder for one custom property: its value, plus a display name and URI that default to
 * empty strings.
 */
using System;
using Elnerex.RemoteData;

namespace MMSharePointConnector.MMHelpers
{
    internal class CustomPropertyInfo
    {
        internal object Value { get; set; }

        internal string DisplayName { get; set; } = string.Empty;

        internal string Uri { get; set; } = string.Empty;

        public CustomPropertyInfo()
        {
        }
    }
}
