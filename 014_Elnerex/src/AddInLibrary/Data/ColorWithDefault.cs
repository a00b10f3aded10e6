using System.Drawing;

namespace Elnerex.AddInLibrary.Data
{
    /// <summary>
    /// A topic's colour and whether it is the map's default rather than set on the topic.
    /// </summary>
    public class ColorWithDefault
    {
        public Color Color { get; set; }
        public bool IsDefault { get; set; }
    }

    /// <summary>
    /// A topic's font and whether it is the map's default rather than set on the topic.
    /// </summary>
    public class FontWithDefault
    {
        public string Name { get; set; }
        public float Size { get; set; }
        public bool Bold { get; set; }
        public bool Italic { get; set; }
        public bool Strikethrough { get; set; }
        public bool Underline { get; set; }
        public bool IsDefault { get; set; }
    }
}
