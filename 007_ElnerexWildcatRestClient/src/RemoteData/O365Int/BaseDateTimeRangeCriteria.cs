/*
 * Models a date range filter made of a criteria choice, optional From and To ends and a date-only
 * flag, and raises change notifications as it goes. Picking a Criteria rebuilds the range relative
 * to today, while From and To setters normalize each value through BuildFrom/BuildTo before
 * storing it. The NotifyPropertyChanged override chains these effects: a From change checks To, a
 * To change checks From, and flipping IsDateOnly re-runs both setters. The extension methods turn
 * a range into an OData-style filter string and test single values against the same bounds.
 */
using Elnerex.IO.Utilities;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using Elnerex.UI.WPF.ViewModels;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    [DataContract]
    public class BaseDateTimeRangeCriteria : ObservableModel
    {
        /// <summary>
        /// Defaults to true, so a new instance snaps its ends to whole days until the flag is
        /// turned off.
        /// </summary>
        private bool m_dateOnly = true;

        private EmjDateTimeCriteria m_criteria;
        [DataMember(Name = "criteria")]
        [JsonConverter(typeof(StringEnumConverterWithDefault<EmjDateTimeCriteria>))]
        public EmjDateTimeCriteria Criteria
        {
            get { return m_criteria; }
            set
            {
                if (m_criteria != value)
                {
                    m_criteria = value;
                    NotifyPropertyChanged();
                }
            }
        }

        private DateTime? m_from;
        [DataMember(Name = "from")]
        public DateTime? From
        {
            get { return m_from; }
            set
            {
                // Normalizing before the comparison means that, while date-only, assigning another
                // time on the same day yields the same stored value and raises no notification.
                DateTime? t = BuildFrom(value);
                if (m_from != t)
                {
                    m_from = t;
                    NotifyPropertyChanged();
                }
            }
        }

        private DateTime? m_to;
        [DataMember(Name = "to")]
        public DateTime? To
        {
            get { return m_to; }
            set
            {
                DateTime? t = BuildTo(value);
                if (m_to != t)
                {
                    m_to = t;
                    NotifyPropertyChanged();
                }
            }
        }

        [DataMember(Name = "dateOnly")]
        public bool IsDateOnly
        {
            get { return m_dateOnly; }
            set
            {
                if (m_dateOnly != value)
                {
                    m_dateOnly = value;
                    NotifyPropertyChanged();
                }
            }
        }

        [IgnoreDataMember]
        public bool AnyDate
        {
            get
            {
                // The stored ends are already normalized, so the constants must go through
                // BuildFrom/BuildTo before comparing, or a date-only range would never match.
                if (!IsEmpty)
                    if (From != null && From.Value == BuildFrom(RemoteDataConstants.c_minFilterDate))
                        if (To != null && To.Value == BuildTo(RemoteDataConstants.c_maxFilterDate))
                            return true;

                return false;
            }
            set
            {
                // Setting AnyDate to the state it already has does nothing, so it never clears or
                // overwrites a range the caller did not ask to change.
                if (value != AnyDate)
                {
                    if (value == true)
                    {
                        From = RemoteDataConstants.c_minFilterDate;
                        To = RemoteDataConstants.c_maxFilterDate;
                    }
                    else
                    {
                        From = null;
                        To = null;
                    }

                    // AnyDate has no backing field, so it has to announce its own change after
                    // From and To have raised theirs.
                    NotifyPropertyChanged();
                }
            }
        }

        [IgnoreDataMember]
        public bool IsEmpty { get { return (From.HasValue == false && To.HasValue == false); } }

        public override void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            // The base notification goes out first; the derived effects below then run from inside
            // the same call chain.
            base.NotifyPropertyChanged(propertyName);

            if (propertyName == nameof(Criteria))
                CalculateStandardRange();
            else if (propertyName == nameof(From))
            {
                /// Rules:
                ///     - from == null, to == null => empty range means any date
                ///     - from == dateTime, to == dateTime => normal range
                ///     - from == dateTime, to == null => means any date in from side
                ///     - from == null, to == dateTime => maens any date in to side
                ///
                ValidateTo();

                // IsEmpty is computed, so it needs an explicit notification; that recursive call
                // matches none of these branches and stops.
                NotifyPropertyChanged(nameof(IsEmpty));
            }
            else if (propertyName == nameof(To))
            {
                /// Rules:
                ///     - from == null, to == null => empty range means any date
                ///     - from == dateTime, to == dateTime => normal range
                ///     - from == dateTime, to == null => means any date in from side
                ///     - from == null, to == dateTime => maens any date in to side
                ///
                ValidateFrom();

                NotifyPropertyChanged(nameof(IsEmpty));
            }
            else if (propertyName == nameof(IsDateOnly))
            {
                // this is a bit hacky. Should go from not to notifing property to whack in the assignment technique.
                //
                From = From;
                To = To;
                return;
            }
        }

        /// <summary>
        /// Rebuilds From and To for the chosen Criteria, with weeks running Monday to Sunday.
        /// </summary>
        private protected virtual void CalculateStandardRange()
        {
            DateTime today = DateTime.Today;

            // scrap filter...and rebuild
            //
            if (Criteria == EmjDateTimeCriteria.Custom)
            {
                // Custom starts over as the single day today. Both fields are written before
                // either notification, so the ValidateTo/ValidateFrom checks those notifications
                // trigger compare the new pair, not one new end against an old one.
                m_from = BuildFrom(today);
                m_to = BuildTo(today);
                NotifyPropertyChanged(nameof(From));
                NotifyPropertyChanged(nameof(To));
                return;
            }

            // A criteria value with no case in the switch leaves both ends null, so the range ends
            // up empty.
            DateTime? from = null, to = null;

            switch (Criteria)
            {
                case EmjDateTimeCriteria.Today:
                    from = to = today;
                    break;

                case EmjDateTimeCriteria.ThisWeek:
                    // Gives days since Monday; Sunday is 0 in DayOfWeek and wraps from -1 to 6. On
                    // a Wednesday it is 2, so the range runs from two days back (Monday) to Monday
                    // plus 6 (Sunday).
                    int dayOfWeek = (int) today.DayOfWeek - 1;
                    if (dayOfWeek < 0)
                        dayOfWeek += 7;
                    from = today.AddDays(-dayOfWeek);
                    to = from.Value.AddDays(6);
                    break;

                case EmjDateTimeCriteria.NextWeek:
                    int dayOfWeekNext = (int) today.DayOfWeek - 1;
                        
                    if (dayOfWeekNext < 0)
                        dayOfWeekNext += 7;

                    DateTime nextDateFrom = today.AddDays(-dayOfWeekNext);
                    // Goes to this week's Monday and adds 7, giving the following Monday through
                    // Sunday.
                    from = nextDateFrom.AddDays(7);
                    to = from.Value.AddDays(6);

                    break;

                case EmjDateTimeCriteria.Next2Weeks:
                    from = today;
                    // Today plus 13 days covers 14 calendar days including today.
                    to = today.AddDays(13);
                    break;

                case EmjDateTimeCriteria.LastWeek:                    
                    int lastWeekDayOfWeek = (int) today.DayOfWeek - 1;
                    if (lastWeekDayOfWeek < 0)
                        lastWeekDayOfWeek += 7;

                    // This week's Monday minus one day is the Sunday before it. On a Wednesday:
                    // today minus 2 is Monday, minus 1 is Sunday, and From is that Sunday minus 6,
                    // a Monday.
                    to = today.AddDays(-lastWeekDayOfWeek).AddDays(-1);
                    from = to.Value.AddDays(-6);
                    break;

                case EmjDateTimeCriteria.Last2Weeks:
                    // Ends yesterday and reaches 13 days further back, so the range holds 14 whole
                    // days and leaves out today.
                    to = today.AddDays(-1);
                    from = to.Value.AddDays(-13);
                    break;

                case EmjDateTimeCriteria.ThisMonth:
                    from = new DateTime(today.Year, today.Month, 1);
                    // The first of next month minus one day is the last day of this month. For a
                    // 30-day month: the 1st, plus one month, minus a day gives the 30th.
                    to = from.Value.AddMonths(1).AddDays(-1);
                    break;

                case EmjDateTimeCriteria.LastMonth:
                    DateTime firstOfMonth = new DateTime(today.Year, today.Month, 1);
                    from = firstOfMonth.AddMonths(-1);
                    // The day before the first of this month is the last day of the previous
                    // month, whatever its length.
                    to = firstOfMonth.AddDays(-1);
                    break;

                case EmjDateTimeCriteria.ThisYear:
                    from = new DateTime(today.Year, 1, 1);
                    to = new DateTime(today.Year, 12, 31);
                    break;

                case EmjDateTimeCriteria.NextYear:
                    from = new DateTime(today.Year + 1, 1, 1);
                    to = new DateTime(today.Year + 1, 12, 31);
                    break;

                case EmjDateTimeCriteria.LastYear:
                    from = new DateTime(today.Year - 1, 1, 1);
                    to = new DateTime(today.Year - 1, 12, 31);
                    break;

            }

            // calculate date based on today
            //
            m_from = BuildFrom(from);
            // The fields are set directly rather than through the setters, so the notifications
            // below always fire, even when a bound is unchanged.
            m_to = BuildTo(to);

            NotifyPropertyChanged(nameof(From));
            NotifyPropertyChanged(nameof(To));
        }

        /// <summary>
        /// Only set Kind property but will not convert the date to other kind. From and To properties are always local kind.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private protected DateTime? BuildTo(DateTime? value)
        {
            // Null passes through unchanged; an Unspecified kind is only relabeled Local, and the
            // clock value stays the same.
            if (value.HasValue && value.Value.Kind == DateTimeKind.Unspecified)
                value = DateTime.SpecifyKind(value.Value, DateTimeKind.Local);

            if (value.HasValue && IsDateOnly)
                value = value.Value.EndOfDayDate();

            return value;
        }

        /// <summary>
        /// Only set Kind property but will not convert the date to other kind. From and To properties are always local kind.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private protected DateTime? BuildFrom(DateTime? value)
        {
            if (value.HasValue && value.Value.Kind == DateTimeKind.Unspecified)
                value = DateTime.SpecifyKind(value.Value, DateTimeKind.Local);

            if (value.HasValue && IsDateOnly)
                value = value.Value.BeginOfDayDate();

            return value;
        }

        private protected virtual void ValidateTo()
        {
            if (Criteria != EmjDateTimeCriteria.Custom)
                return;

            // Only Custom ranges are corrected; if To falls before From, To is set to From through
            // the setter. When date-only, that makes To the end of From's day. The To notification
            // then runs ValidateFrom, which finds the pair in order, so the chain stops.
            if (To.HasValue && From.HasValue && To.Value < From.Value)
                To = From;
        }

        private protected virtual void ValidateFrom()
        {
            if (Criteria != EmjDateTimeCriteria.Custom)
                return;

            // Mirrors ValidateTo: From is pulled back to To through its setter, and the follow-up
            // ValidateTo finds nothing to correct.
            if (From.HasValue && To.HasValue && From.Value > To.Value)
                From = To;

        }
    }

    /// <summary>
    /// Pairs a criteria value with text to show for it.
    /// </summary>
    public class DateCriteriaItem
    {
        public EmjDateTimeCriteria Value { get; set; }
        public string Display { get; set; }
    }

    /// <summary>
    /// A class to contain extension methods for BaseDateTimeRangeCriteria.
    /// </summary>
    static class BaseDateTimeRangeCriteriaExtensions
    {
        /// <summary>
        /// Builds filter based on settings of date time range criteria. A missing from date is replaced by
        /// the min filter date of the default date range criteria.
        /// </summary>
        /// <param name="dateCriteria"></param>
        /// <param name="dateTimeFieldName"></param>
        /// <returns></returns>
        internal static string BuildFilter(this BaseDateTimeRangeCriteria dateCriteria, string dateTimeFieldName)
        {
            // An empty range adds no condition, so callers get an empty string rather than a
            // clause.
            if (dateCriteria.IsEmpty)
                return string.Empty;

            List<string> filters = new List<string>();

            if (dateCriteria.AnyDate)
            {
                // The full min-to-max range becomes a single not-null test instead of two bound
                // comparisons.
                filters.Add(dateTimeFieldName + "/dateTime ne null");
            }
            else
            {
                // Bounds are inclusive, and the parts are joined by " and ". With a field named
                // start and both ends set, the result is start/dateTime ge 'from' and
                // start/dateTime le 'to'. A missing From becomes a strict greater-than on the
                // minimum filter date.
                if (dateCriteria.From.HasValue)
                    filters.Add(dateTimeFieldName + "/dateTime ge '" + dateCriteria.From.Value.ToISO8601String() + "'");
                else
                    filters.Add(dateTimeFieldName + "/dateTime gt '" + RemoteDataConstants.c_minFilterDate.ToISO8601String() + "'");

                if (dateCriteria.To.HasValue)
                    filters.Add(dateTimeFieldName + "/dateTime le '" + dateCriteria.To.Value.ToISO8601String() + "'");
            }

            return string.Join(" and ", filters);
        }

        internal static bool Pass(this BaseDateTimeRangeCriteria dateCriteria, DateTime? dateTime)
        {
            // An empty range accepts everything, null included; AnyDate accepts any non-null
            // value; otherwise null fails and both bounds are inclusive.
            if (dateCriteria.IsEmpty)
                return true;

            if (dateCriteria.AnyDate)
                return (dateTime != null);

            if (dateTime == null)
                return false;

            bool pass = dateCriteria.From.HasValue ? dateTime.Value >= dateCriteria.From.Value : dateTime.Value >= RemoteDataConstants.c_minFilterDate;
            if (pass && dateCriteria.To.HasValue)
                pass = dateTime.Value <= dateCriteria.To.Value;

            return pass;
        }

        internal static bool Pass(this BaseDateTimeRangeCriteria dateCriteria, DateTimeOffset? dateTime)
        {
            if (dateCriteria.IsEmpty)
                return true;

            if (dateTime == null)
                return false;

            // The offset value is turned into local clock time and the offset dropped, so it is
            // compared on the same local footing as From and To.
            return Pass(dateCriteria, dateTime.Value.ToLocalTime().DateTime);
        }
    }
}
