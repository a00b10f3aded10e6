namespace Elnerex.AddInLibrary.Data
{
    /// <summary>
    /// A markers group of the map (icons, tags, priorities or progress). The default group of its
    /// kind has an empty Id.
    /// </summary>
    public class MarkersGroup
    {
        public string Id { get; set; } = string.Empty;
        public string Name { get; set; } = string.Empty;
    }

    /// <summary>
    /// A marker of a group, known by its name (label).
    /// </summary>
    public class Marker
    {
        /// <summary>
        /// The longest group or marker name the import offers to type.
        /// </summary>
        public const int DefaultMaxGroupNameLength = 255;

        public string Name { get; set; } = string.Empty;
    }

    public class PriorityMarker : Marker
    {
        public Priority Priority { get; set; }
    }

    public class ProgressMarker : Marker
    {
        /// <summary>
        /// Percent complete, 0 to 100.
        /// </summary>
        public int Progress { get; set; }
    }

    public class IconMarker : Marker
    {
        /// <summary>
        /// The icon's universal signature (see MmUtils.IconUniversalSignature).
        /// </summary>
        public string Signature { get; set; } = string.Empty;
    }
}
