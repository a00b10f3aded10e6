// Stand-in for the host's map markers: marker groups (priority, progress, icons, text labels) with their
// markers and icons, and formulas. Each document starts with the host's default groups.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.MindManager.Interop
{
    public class Icon
    {
        internal Icon(MmStockIcon stockIcon) { Type = MmIconType.mmStockIcon; StockIcon = stockIcon; Name = stockIcon.ToString(); }
        internal Icon(string customSignature, string name) { Type = MmIconType.mmCustomIcon; CustomIconSignature = customSignature; Name = name; }
        public MmIconType Type { get; }
        public MmStockIcon StockIcon { get; }
        public string CustomIconSignature { get; } = string.Empty;
        public string Name { get; }
        /// <summary>The picture the host shows for the icon (PNG).</summary>
        public byte[] Image { get { return MarkerImages.Draw(Type == MmIconType.mmStockIcon ? StockIcon.ToString() : CustomIconSignature); } }

        public static Icon Stock(MmStockIcon stockIcon) { return new Icon(stockIcon); }
        public static Icon Custom(string signature, string name) { return new Icon(signature, name); }
    }

    public class MapMarkerIcon
    {
        private readonly Icon _icon;
        internal MapMarkerIcon(Icon icon) { _icon = icon; }
        public MmIconType Type { get { return _icon.Type; } }
        public MmStockIcon StockIcon { get { return _icon.StockIcon; } }
        public string CustomIconSignature { get { return _icon.CustomIconSignature; } }
        public string Name { get { return _icon.Name; } }
        public byte[] Image { get { return _icon.Image; } }
    }

    public class MapMarkerPriority
    {
        public MmTaskPriority Priority { get; internal set; }
    }

    public class MapMarkerPercentage
    {
        public int Percentage { get; internal set; }
    }

    public class MapMarker : IMapMarker
    {
        internal MapMarker(MapMarkerGroup group, string label) { Group = group; Label = label; }
        public MapMarkerGroup Group { get; }
        public string Label { get; set; }
        public bool IsValid { get { return true; } }
        public MmMapMarkerGroupType Type { get { return Group.Type; } }
        public MapMarkerIcon Icon { get; internal set; }
        public MapMarkerPriority Priority { get; internal set; }
        public MapMarkerPercentage Percentage { get; internal set; }
        /// <summary>The marker's picture (PNG): its icon's, or the priority's or progress's; null for a text label.</summary>
        public byte[] Image
        {
            get { return Icon != null ? Icon.Image : Priority != null || Percentage != null ? MarkerImages.Draw(Label) : null; }
        }
    }

    public class MapMarkerGroup : IMapMarkerGroup
    {
        internal readonly List<MapMarker> Items = new List<MapMarker>();
        internal readonly AttributeStore AttributeStore = new AttributeStore();

        internal MapMarkerGroup(MmMapMarkerGroupType type, string name)
        {
            Type = type;
            Name = name;
        }

        public MmMapMarkerGroupType Type { get; }
        public string Name { get; set; }
        public string GroupId { get; internal set; } = System.Guid.NewGuid().ToString("D").ToUpperInvariant();
        public bool IsValid { get { return true; } }
        public bool MutuallyExclusive { get; set; }
        public int Count { get { return Items.Count; } }
        public MapMarker this[int index] { get { return Items[index - 1]; } }

        public MapMarker AddTextLabelMarker(string label)
        {
            MapMarker marker = Items.FirstOrDefault(m => m.Label == label);
            if (marker == null)
            {
                marker = new MapMarker(this, label);
                Items.Add(marker);
            }
            return marker;
        }

        public MapMarker AddIconMarker(Icon icon, string label)
        {
            MapMarker marker = new MapMarker(this, label) { Icon = new MapMarkerIcon(icon) };
            Items.Add(marker);
            return marker;
        }

        public bool ContainsAttributesNamespace(string attributesNamespace) { return AttributeStore.ContainsKey(attributesNamespace); }

        public CustomAttributes GetAttributes(string attributesNamespace) { return AttributeStore.Get(attributesNamespace); }

        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class MapMarkerGroups : IEnumerable
    {
        internal readonly List<MapMarkerGroup> Items = new List<MapMarkerGroup>();

        internal MapMarkerGroups(Document document)
        {
            MapMarkerGroup priority = Add(MmMapMarkerGroupType.mmMapMarkerGroupTypePriority, "Priority");
            for (int p = 1; p <= 9; p++)
            {
                priority.Items.Add(new MapMarker(priority, "Priority " + p) { Priority = new MapMarkerPriority { Priority = (MmTaskPriority)p } });
            }
            MapMarkerGroup progress = Add(MmMapMarkerGroupType.mmMapMarkerGroupTypePercentageComplete, "Progress");
            foreach (int percent in new[] { 0, 25, 50, 75, 100 })
            {
                progress.Items.Add(new MapMarker(progress, percent + "% done") { Percentage = new MapMarkerPercentage { Percentage = percent } });
            }
            Add(MmMapMarkerGroupType.mmMapMarkerGroupTypeSingleIcon, "Single Icons");
            Add(MmMapMarkerGroupType.mmMapMarkerGroupTypeSingleTextLabel, "Tags");
        }

        public int Count { get { return Items.Count; } }
        public bool IsValid { get { return true; } }
        public MapMarkerGroup this[int index] { get { return Items[index - 1]; } }

        internal MapMarkerGroup Add(MmMapMarkerGroupType type, string name)
        {
            MapMarkerGroup group = new MapMarkerGroup(type, name);
            Items.Add(group);
            return group;
        }

        public MapMarkerGroup AddTextLabelMarkerGroup(string name)
        {
            return Add(MmMapMarkerGroupType.mmMapMarkerGroupTypeTextLabel, name);
        }

        public MapMarkerGroup AddIconMarkerGroup(string name)
        {
            return Add(MmMapMarkerGroupType.mmMapMarkerGroupTypeIcon, name);
        }

        public MapMarker FindStockIconMarker(MmStockIcon stockIcon)
        {
            return Items.SelectMany(g => g.Items).FirstOrDefault(m => m.Icon != null && m.Icon.Type == MmIconType.mmStockIcon && m.Icon.StockIcon == stockIcon);
        }

        public MapMarker FindCustomIconMarker(string signature)
        {
            return Items.SelectMany(g => g.Items).FirstOrDefault(m => m.Icon != null && m.Icon.Type == MmIconType.mmCustomIcon && m.Icon.CustomIconSignature == signature);
        }

        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }

    public class Formula
    {
        public Formula(string text) { Text = text; }
        public string Text { get; set; }
    }

    public class Formulas : IEnumerable
    {
        internal readonly List<Formula> Items = new List<Formula>();
        public int Count { get { return Items.Count; } }
        public Formula Add(string text) { Formula f = new Formula(text); Items.Add(f); return f; }
        public void Remove(Formula formula) { Items.Remove(formula); }
        public IEnumerator GetEnumerator() { return Items.ToList().GetEnumerator(); }
    }
}
