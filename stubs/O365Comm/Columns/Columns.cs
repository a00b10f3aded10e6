// Stand-in for O365Comm (the SharePoint client library 001 calls): the column (field) types of a list's
// schema, built from the column entries of the stand-in's list files.
using System;
using System.Collections.Generic;
using System.Globalization;
using O365Comm.Connectors;

namespace O365Comm.Columns
{
    /// <summary>One column of a list; Type is SharePoint's type name (Text, Note, Number, DateTime, User, ...).</summary>
    public class BaseColumn : IComparable<BaseColumn>, IComparable
    {
        /// <summary>The LCID of a column that names no locale.</summary>
        public const int NoLocale = -100;

        // Columns SharePoint keeps for itself (not the list's own data).
        private static readonly HashSet<string> sSystemColumns = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "ID", "Created", "Modified", "Author", "Editor", "ContentType", "ContentTypeId", "FileLeafRef", "FileRef",
            "FileDirRef", "FSObjType", "LinkTitle", "LinkTitleNoMenu", "LinkTitle2", "LinkFilename", "LinkFilenameNoMenu",
            "DocIcon", "ItemChildCount", "FolderChildCount", "Attachments", "_UIVersionString", "GUID", "UniqueId",
            "FilenameMenuNoLink", "FilenameNoLink", "URLNoMenu", "URLwMenu", "URLwMenu2", "Edit", "SelectTitle"
        };

        public BaseColumn()
        {
        }

        /// <summary>A column known only by its internal name and SharePoint type (as a filter names it).</summary>
        public BaseColumn(string name, string type)
        {
            Data = new ColumnData { Name = name, Type = type };
        }

        internal ColumnData Data { get; private set; }

        public string Name { get { return Data.Name; } }
        public string DisplayName { get { return string.IsNullOrEmpty(Data.DisplayName) ? Data.Name : Data.DisplayName; } }
        public string Id { get { return "{" + DeterministicId(Data.Name) + "}"; } }
        public string Type { get { return Data.Type; } }
        public bool ReadOnly { get { return Data.ReadOnly; } }
        public bool Hidden { get { return Data.Hidden; } }
        public bool Required { get { return Data.Required; } }
        public bool IsCalculated { get { return Data.Type == "Calculated"; } }
        public bool IsText { get { return Data.Type == "Text" || Data.Type == "Note" || Data.Type == "File"; } }
        public int LCID { get { return Data.LCID; } }
        /// <summary>For a calculated column: the column it shows (its display source), if any.</summary>
        public string DisplayNameSrcField { get { return Data.SourceField ?? string.Empty; } }

        public bool IsSystemColumn()
        {
            return sSystemColumns.Contains(Name);
        }

        public BaseColumn Clone()
        {
            BaseColumn copy = (BaseColumn)MemberwiseClone();
            copy.Data = Newtonsoft.Json.JsonConvert.DeserializeObject<ColumnData>(Newtonsoft.Json.JsonConvert.SerializeObject(Data));
            return copy;
        }

        public int CompareTo(BaseColumn other)
        {
            return string.Compare(Name, other?.Name, StringComparison.Ordinal);
        }

        int IComparable.CompareTo(object obj)
        {
            return CompareTo(obj as BaseColumn);
        }

        public override string ToString() { return DisplayName; }

        /// <summary>The column for a schema entry, by its SharePoint type.</summary>
        internal static BaseColumn Create(ColumnData data)
        {
            BaseColumn column;
            switch (data.Type)
            {
                case "Text":
                case "File": column = new SingleText(); break;
                case "Note": column = new MultipleText(); break;
                case "Choice":
                case "MultiChoice": column = new Choice(); break;
                case "Number": column = new Number(); break;
                case "Integer":
                case "Counter": column = new Integer(); break;
                case "Currency": column = new Currency(); break;
                case "DateTime": column = new DateAndTime(); break;
                case "User":
                case "UserMulti": column = new PersonOrGroup(); break;
                case "Lookup":
                case "LookupMulti": column = new LookupColumn(); break;
                case "Computed":
                case "Calculated": column = new Computed(); break;
                case "URL": column = new HyperlinkOrPicture(); break;
                case "Attachments": column = new Attachments(); break;
                case "Geolocation": column = new Geolocation(); break;
                case "Location": column = new Location(); break;
                case "Thumbnail": column = new Thumbnail(); break;
                default: column = new BaseColumn(); break;
            }
            column.Data = data;
            return column;
        }

        private static Guid DeterministicId(string name)
        {
            using (var md5 = System.Security.Cryptography.MD5.Create())
                return new Guid(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(name ?? string.Empty)));
        }
    }

    public class SingleText : BaseColumn
    {
        public int MaxCharacters { get { return Data.MaxLength; } }
    }

    public class MultipleText : BaseColumn
    {
        public enum TextTypes { PlainText, RichText, EnhancedRichText }

        public TextTypes TextType
        {
            get
            {
                TextTypes type;
                return Enum.TryParse(Data.TextType, true, out type) ? type : TextTypes.PlainText;
            }
        }
    }

    public class Choice : BaseColumn
    {
        public List<string> Choices { get { return Data.Choices; } set { Data.Choices = value; } }
        public bool AllowFillIn { get { return Data.FillIn; } set { Data.FillIn = value; } }
        public bool AllowMultiValue { get { return Data.Type == "MultiChoice" || Data.Multi; } }
    }

    /// <summary>Number-like columns; their values travel as invariant-culture text.</summary>
    public class NumberBase : BaseColumn
    {
        /// <summary>-1: as many decimal places as the value has.</summary>
        public int NumberOfDecimalPlaces { get { return Data.Decimals; } }
        public bool MinValueActive { get { return Data.Min.HasValue; } }
        public bool MaxValueActive { get { return Data.Max.HasValue; } }
        public double ActualMinValue { get { return Data.Min ?? double.MinValue; } }
        public double ActualMaxValue { get { return Data.Max ?? double.MaxValue; } }

        /// <summary>The number a SharePoint value holds, rounded to decimalPlaces (-1: not rounded); 0 for no number.</summary>
        public static double SPNumberToDouble(string spValue, int decimalPlaces)
        {
            double value;
            if (!double.TryParse(spValue, NumberStyles.Float, CultureInfo.InvariantCulture, out value))
                return 0;
            return decimalPlaces >= 0 ? Math.Round(value, decimalPlaces) : value;
        }

        /// <summary>The SharePoint text of a number, rounded to decimalPlaces (-1: not rounded).</summary>
        public static string DoubleToSPNumber(double value, int decimalPlaces)
        {
            return (decimalPlaces >= 0 ? Math.Round(value, decimalPlaces) : value).ToString(CultureInfo.InvariantCulture);
        }
    }

    public class Number : NumberBase
    {
        public bool Percentage { get { return Data.Percentage; } }
        public bool IsCustomCurrency { get { return !string.IsNullOrEmpty(Data.CurrencySymbol); } }
        public string CustomCurrencySymbol { get { return Data.CurrencySymbol ?? string.Empty; } }
        public bool IsCustomCurrencySymbolOnRight { get { return false; } }
        public int CustomLCID { get { return IsCustomCurrency ? Data.LCID : NoLocale; } }

        /// <summary>A % Complete value (the fraction 0..1) as SharePoint text.</summary>
        public static string PercentCompleteToSPNumber(double fraction)
        {
            return fraction.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>The fraction a % Complete value holds (0.45 for 45 %).</summary>
        public static double SPNumberToPercentComplete(string spValue)
        {
            return SPNumberToDouble(spValue, -1);
        }
    }

    public class Integer : NumberBase { }

    public class Currency : NumberBase { }

    public class DateAndTime : BaseColumn
    {
        /// <summary>True: the column shows date and time; false: the date only.</summary>
        public bool DisplayDateAndTime { get { return Data.Format != "DateOnly"; } }
    }

    public class Computed : BaseColumn
    {
        public string ResultType { get { return Data.ResultType ?? string.Empty; } }
        public string Format { get { return Data.Format ?? string.Empty; } }
        public string Percentage { get { return Data.Percentage ? "TRUE" : "FALSE"; } }
    }

    public class PersonOrGroup : BaseColumn
    {
        public bool SupportsMultipleAssignments { get { return Data.Type == "UserMulti" || Data.Multi; } }
        public bool AllowGroupSelection { get { return Data.AllowGroups; } set { Data.AllowGroups = value; } }

        public static bool IsValidColumnType(string type)
        {
            return type == "User" || type == "UserMulti";
        }
    }

    public class Lookup : BaseColumn { }

    public class LookupColumn : Lookup { }

    public class HyperlinkOrPicture : BaseColumn { }

    public class Attachments : BaseColumn { }

    public class Geolocation : BaseColumn { }

    public class Location : BaseColumn { }

    public class Thumbnail : BaseColumn { }

    /// <summary>A column as a view sees it: whether the view shows it and whether the service returns it.</summary>
    public class FieldSwitch
    {
        public FieldSwitch(string spName, string displayName, bool inView, bool fromService)
        {
            SPName = spName;
            DisplayName = displayName;
            InView = inView;
            FromService = fromService;
        }

        public string SPName { get; }
        public string DisplayName { get; }
        public bool InView { get; set; }
        public bool FromService { get; }
    }
}
