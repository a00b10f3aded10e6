using System;
using System.Collections.Generic;
using System.Drawing;

using Elnerex.AddInLibrary;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.MmExcel.Core
{
    /// <summary>
    /// Rules on map data that the export columns and the import views share.
    /// </summary>
    internal static class DataUtils
    {
        // The range of dates the host and the spreadsheet both hold.
        private static readonly DateTime c_minDate = new DateTime(1900, 1, 1);
        private static readonly DateTime c_maxDate = new DateTime(9999, 12, 31);

        /// <summary>
        /// The header's default colours are the central topic's colours, or these when it has none
        /// of its own.
        /// </summary>
        internal static Color GetHeaderDefaultFillColor(IMapReader reader)
        {
            return GetCentralTopicColor(reader, t => t.FillColor) ?? Color.FromArgb(0xDD, 0xEB, 0xF7);
        }

        internal static Color GetHeaderDefaultLineColor(IMapReader reader)
        {
            return GetCentralTopicColor(reader, t => t.LineColor) ?? Color.FromArgb(0x5B, 0x9B, 0xD5);
        }

        internal static Color GetHeaderDefaultTextColor(IMapReader reader)
        {
            return GetCentralTopicColor(reader, t => t.TextColor) ?? Color.Black;
        }

        /// <summary>
        /// Properties of the same name and format share one column.
        /// </summary>
        internal static string GetPropertyGroupId(TopicData.Property property)
        {
            return property.Name + "|" + property.Format;
        }

        /// <summary>
        /// A relationship is bidirectional when both ends look alike: an arrow at each end, or at
        /// neither.
        /// </summary>
        internal static bool IsBidirectionalRelationship(RelationshipConnectionType connection1, RelationshipConnectionType connection2)
        {
            return (connection1 == RelationshipConnectionType.NoArrow) == (connection2 == RelationshipConnectionType.NoArrow);
        }

        /// <summary>
        /// A relationship comes into a topic when the topic's own end has the arrow.
        /// </summary>
        internal static bool IsInputRelationship(RelationshipConnectionType ownConnection)
        {
            return ownConnection != RelationshipConnectionType.NoArrow;
        }

        internal static DateTime ClampDateTime(DateTime value)
        {
            return value < c_minDate ? c_minDate : (value > c_maxDate ? c_maxDate : value);
        }

        internal static DateTime ClampDate(DateTime value)
        {
            return ClampDateTime(value).Date;
        }

        internal static DateTime? ClampDate(DateTime? value)
        {
            return value.HasValue ? ClampDate(value.Value) : (DateTime?)null;
        }

        /// <summary>
        /// A time keeps its time of day on the first day of the range.
        /// </summary>
        internal static DateTime ClampTime(DateTime value)
        {
            return c_minDate + value.TimeOfDay;
        }

        /// <summary>
        /// The auto-calc functions a property format offers: all for numbers, Count, Min and Max for
        /// dates and times, Count for the rest.
        /// </summary>
        internal static IEnumerable<AutoCalcFunction> AccessibleAutoCalcFunctions(PropertyFormat format)
        {
            switch (format)
            {
                case PropertyFormat.Integer:
                case PropertyFormat.Decimal:
                case PropertyFormat.Currency:
                case PropertyFormat.Percentage:
                    return new[] { AutoCalcFunction.Sum, AutoCalcFunction.Average, AutoCalcFunction.Count, AutoCalcFunction.Min, AutoCalcFunction.Max };
                case PropertyFormat.Date:
                case PropertyFormat.Time:
                case PropertyFormat.DateAndTime:
                    return new[] { AutoCalcFunction.Count, AutoCalcFunction.Min, AutoCalcFunction.Max };
                default:
                    return new[] { AutoCalcFunction.Count };
            }
        }

        /// <summary>
        /// The format of an auto-calc result that does not take its source's format.
        /// </summary>
        internal static PropertyFormat DefaultPropertyFormat(AutoCalcFunction function)
        {
            return function == AutoCalcFunction.Count ? PropertyFormat.Integer : PropertyFormat.Decimal;
        }

        internal static bool HasFormattingOptions(PropertyFormat format)
        {
            return format == PropertyFormat.Currency || format == PropertyFormat.Percentage;
        }

        /// <summary>
        /// Sum, Min and Max give values of their source's kind, so their result takes the source's
        /// format; Count and Average do not.
        /// </summary>
        internal static bool IsInheritPropertyFormat(AutoCalcFunction function)
        {
            return function == AutoCalcFunction.Sum || function == AutoCalcFunction.Min || function == AutoCalcFunction.Max;
        }

        private static Color? GetCentralTopicColor(IMapReader reader, Func<ITopicReader, ColorWithDefault> color)
        {
            using (var topic = reader?.VisibleCentralTopic)
            {
                var value = topic == null ? null : color(topic);
                return (value == null || value.IsDefault) ? (Color?)null : value.Color;
            }
        }
    }

    /// <summary>
    /// Sizes and colours of the pictures the export writes.
    /// </summary>
    internal static class GraphicsUtils
    {
        /// <summary>
        /// An icon is written 4.5 mm square (about 16 pixels at 96 DPI).
        /// </summary>
        internal static readonly SizeF m_iconSize_mm = new SizeF(4.5f, 4.5f);

        /// <summary>
        /// Black or white, whichever reads better on the colour.
        /// </summary>
        internal static Color GetContrastBW(Color background)
        {
            double luminance = (0.299 * background.R + 0.587 * background.G + 0.114 * background.B) / 255;
            return luminance > 0.5 ? Color.Black : Color.White;
        }
    }

    /// <summary>
    /// Values as the CSV export of earlier versions wrote them.
    /// </summary>
    internal static class LegacyCSVUtils
    {
        /// <summary>
        /// A percentage as text, e.g. 50 gives "50%".
        /// </summary>
        internal static string ProgressString(double progress)
        {
            return progress.ToString("0.##", System.Globalization.CultureInfo.CurrentCulture) + "%";
        }
    }
}
