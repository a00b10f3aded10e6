// Stand-in for O365Comm (the SharePoint client library 001 calls): item queries (filters joined by
// conjunctions), kept as XML, and applied by the stand-in to the items of its list files.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using O365Comm.Columns;

namespace O365Comm.Connectors
{
    /// <summary>What a read of items asks for: a view, extra fields and a query.</summary>
    public class RequestParams
    {
        public string ViewId { get; set; }
        /// <summary>Comma-separated internal names of fields to return besides the view's.</summary>
        public string CustomViewFields { get; set; }
        public Query Query { get; set; }
    }

    /// <summary>One filter: a column, a comparison and a value.</summary>
    public class Predicate
    {
        /// <summary>The comparisons; the library's callers use two names for some of them (same values).</summary>
        public enum Comparisons
        {
            None = 0, Unspecified = None,
            Eq, Equals = Eq, EqualTo = Eq,
            NotEq, NotEquals = NotEq,
            Lt, LessThan = Lt,
            Lte, LessThanEquals = Lte,
            Gt, GreaterThan = Gt,
            Gte, GreaterThanEquals = Gte,
            BeginsWith,
            Contains, Like = Contains,
            IsNull,
            IsNotNull
        }

        /// <summary>A filter on a text value; isTemporal: the value names a date range relative to today.</summary>
        public Predicate(string name, string type, Comparisons comparison, string value, bool isTemporal)
        {
            Name = name;
            Type = type;
            Comparison = comparison;
            Value = value ?? string.Empty;
            IsTemporal = isTemporal;
        }

        /// <summary>A filter on a column's text value.</summary>
        public Predicate(BaseColumn column, Comparisons comparison, string value)
            : this(column.Name, column.Type, comparison, value, false)
        {
        }

        /// <summary>A filter on a date.</summary>
        public Predicate(string name, string type, Comparisons comparison, DateTime value)
            : this(name, type, comparison, Item.ToSPValue(value), false)
        {
        }

        public string Name { get; }
        public string Type { get; }
        public Comparisons Comparison { get; }
        public string Value { get; }
        public bool IsTemporal { get; }

        internal bool Matches(string itemValue)
        {
            bool isNull = string.IsNullOrEmpty(itemValue);
            switch (Comparison)
            {
                case Comparisons.IsNull: return isNull;
                case Comparisons.IsNotNull: return !isNull;
                case Comparisons.None: return true;
            }
            string actual = itemValue ?? string.Empty;
            string wanted = IsTemporal ? temporalValue(Value) : Value;
            switch (Comparison)
            {
                case Comparisons.BeginsWith: return actual.StartsWith(wanted, StringComparison.OrdinalIgnoreCase);
                case Comparisons.Contains: return actual.IndexOf(wanted, StringComparison.OrdinalIgnoreCase) >= 0;
            }
            int order = compare(actual, wanted);
            switch (Comparison)
            {
                case Comparisons.Eq: return order == 0;
                case Comparisons.NotEq: return order != 0;
                case Comparisons.Lt: return !isNull && order < 0;
                case Comparisons.Lte: return !isNull && order <= 0;
                case Comparisons.Gt: return !isNull && order > 0;
                case Comparisons.Gte: return !isNull && order >= 0;
            }
            return false;
        }

        // Numbers and dates compare by value, the rest as text (ignoring case); people and lookups by name.
        private int compare(string actual, string wanted)
        {
            double a, b;
            DateTime da, db;
            if (double.TryParse(actual, NumberStyles.Float, CultureInfo.InvariantCulture, out a)
                && double.TryParse(wanted, NumberStyles.Float, CultureInfo.InvariantCulture, out b))
                return a.CompareTo(b);
            if (Type == "DateTime" && DateTime.TryParse(actual, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out da)
                && DateTime.TryParse(wanted, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out db))
                return da.Date.CompareTo(db.Date);
            if (actual.Contains(";#"))
                return Utilities.General.SplitChoices(actual).Any(v => string.Equals(v, wanted, StringComparison.OrdinalIgnoreCase)) ? 0 : 1;
            return string.Compare(actual, wanted, StringComparison.OrdinalIgnoreCase);
        }

        // "Today", "Today+7", "Today-1" name days relative to today.
        private static string temporalValue(string value)
        {
            if (!value.StartsWith("Today", StringComparison.OrdinalIgnoreCase))
                return value;
            int days;
            int.TryParse(value.Substring(5), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out days);
            return DateTime.UtcNow.Date.AddDays(days).ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture);
        }
    }

    /// <summary>A filter with the conjunction that joins it to the filters before it.</summary>
    public class Condition
    {
        internal Condition(Query.Conjunctions conjunction, Predicate predicate)
        {
            Conjunction = conjunction;
            Predicate = predicate;
        }

        public Query.Conjunctions Conjunction { get; }
        public Predicate Predicate { get; }
    }

    /// <summary>Filters (and, for a search, keywords) joined left to right.</summary>
    public class Query
    {
        public enum Conjunctions { FirstPredicate, And, Or }

        private readonly List<Condition> _conditions = new List<Condition>();

        public Query()
        {
        }

        /// <summary>A query as ToXml wrote it.</summary>
        public Query(XmlElement element)
        {
            Keywords = element.GetAttribute("Keywords");
            SearchSiteOnly = element.GetAttribute("SearchSiteOnly") == "true";
            foreach (XmlElement condition in element.GetElementsByTagName("Condition"))
            {
                Conjunctions conjunction;
                Enum.TryParse(condition.GetAttribute("Conjunction"), out conjunction);
                Predicate.Comparisons comparison;
                Enum.TryParse(condition.GetAttribute("Comparison"), out comparison);
                AddPredicate(conjunction, new Predicate(condition.GetAttribute("Name"), condition.GetAttribute("Type"), comparison,
                    condition.GetAttribute("Value"), condition.GetAttribute("IsTemporal") == "true"));
            }
        }

        public string Keywords { get; set; } = string.Empty;
        public bool SearchSiteOnly { get; set; }
        public IEnumerable<Condition> Conditions { get { return _conditions; } }
        public IList<Predicate> Predicates { get { return _conditions.Select(c => c.Predicate).ToList(); } }

        public void AddPredicate(Conjunctions conjunction, Predicate predicate)
        {
            _conditions.Add(new Condition(_conditions.Count == 0 ? Conjunctions.FirstPredicate : conjunction, predicate));
        }

        /// <summary>Appends keywords as given (the caller puts the separating space or minus sign before each).</summary>
        public void AddKeywords(string keywords)
        {
            Keywords = (Keywords ?? string.Empty) + keywords;
        }

        public void RemoveAllPredicates()
        {
            _conditions.Clear();
        }

        public string ToXml()
        {
            var document = new XmlDocument();
            XmlElement root = document.CreateElement("Query");
            root.SetAttribute("Keywords", Keywords ?? string.Empty);
            root.SetAttribute("SearchSiteOnly", SearchSiteOnly ? "true" : "false");
            foreach (Condition condition in _conditions)
            {
                XmlElement element = document.CreateElement("Condition");
                element.SetAttribute("Conjunction", condition.Conjunction.ToString());
                element.SetAttribute("Name", condition.Predicate.Name ?? string.Empty);
                element.SetAttribute("Type", condition.Predicate.Type ?? string.Empty);
                element.SetAttribute("Comparison", ((int)condition.Predicate.Comparison).ToString(CultureInfo.InvariantCulture));
                element.SetAttribute("Value", condition.Predicate.Value);
                element.SetAttribute("IsTemporal", condition.Predicate.IsTemporal ? "true" : "false");
                root.AppendChild(element);
            }
            document.AppendChild(root);
            return document.OuterXml;
        }

        /// <summary>Whether an item's values pass the filters (and contain the keywords, if any).</summary>
        internal bool Matches(List list, IDictionary<string, string> values)
        {
            bool result = true;
            foreach (Condition condition in _conditions)
            {
                string value;
                values.TryGetValue(condition.Predicate.Name ?? string.Empty, out value);
                bool match = condition.Predicate.Matches(value);
                result = condition.Conjunction == Conjunctions.Or ? result || match
                    : condition.Conjunction == Conjunctions.And ? result && match : match;
            }
            if (result && !string.IsNullOrWhiteSpace(Keywords))
                result = Keywords.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)
                    .All(k => values.Values.Any(v => v != null && v.IndexOf(k, StringComparison.OrdinalIgnoreCase) >= 0));
            return result;
        }
    }
}
