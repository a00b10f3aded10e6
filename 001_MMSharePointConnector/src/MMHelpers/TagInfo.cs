/*
 * Value snapshot of a text label's name and group id; Equals and GetHashCode use both fields.
 */
using System;
using Elnerex;
using Elnerex.MindManager.Interop;

namespace MMSharePointConnector.MMHelpers
{
    internal class TagInfo
    {
        internal string Name = string.Empty;

        internal string GroupId = string.Empty;

        internal TagInfo()
        {
        }

        internal TagInfo(TextLabel tag)
        {
            // Null values from the label become empty strings, so a null name and an empty name
            // compare equal.
            Name = tag.Name ?? string.Empty;
            GroupId = tag.GroupId ?? string.Empty;
        }

        public override bool Equals(object o)
        {
            bool result = ReferenceEquals(this, o);
            if (!result && o is TagInfo)
            {
                TagInfo otherInfo = o as TagInfo;
                result = Name == otherInfo.Name && GroupId == otherInfo.GroupId;
            }

            return result;
        }

        public override int GetHashCode()
        {
            return HashCode.Combine(Name, GroupId);
        }
    }
}
