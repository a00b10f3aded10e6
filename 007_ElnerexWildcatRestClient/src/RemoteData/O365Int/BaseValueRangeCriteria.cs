/*
 * Filters values of a comparable value type by an inclusive range, serialized as "from" and "to".
 * Each bound setter raises a change notification only when the value really changes. Pass tests a
 * value against whichever bounds are set.
 */
using System;
using System.Runtime.Serialization;
using Elnerex.UI.WPF.ViewModels;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// An inclusive range of values; a missing bound is open, and a range with no bounds is empty
    /// and passes every value.
    /// </summary>
    [DataContract]
    public class BaseValueRangeCriteria<T> : ObservableModel where T : struct, IComparable<T>
    {
        private T? m_from;
        private T? m_to;

        [DataMember(Name = "from")]
        public T? From
        {
            get { return m_from; }
            set
            {
                if (!Nullable.Equals(m_from, value))
                {
                    m_from = value;
                    NotifyPropertyChanged();
                }
            }
        }

        [DataMember(Name = "to")]
        public T? To
        {
            get { return m_to; }
            set
            {
                if (!Nullable.Equals(m_to, value))
                {
                    m_to = value;
                    NotifyPropertyChanged();
                }
            }
        }

        [IgnoreDataMember]
        public bool IsEmpty => !From.HasValue && !To.HasValue;

        public bool Pass(T? value)
        {
            if (IsEmpty)
                return true;
            // Once any bound is set, a missing value fails.
            if (!value.HasValue)
                return false;
            // With From 3 and To 7, the values 3 and 7 pass and 8 fails; with only To 7, any value
            // up to 7 passes.
            return (!From.HasValue || value.Value.CompareTo(From.Value) >= 0)
                && (!To.HasValue || value.Value.CompareTo(To.Value) <= 0);
        }
    }
}
