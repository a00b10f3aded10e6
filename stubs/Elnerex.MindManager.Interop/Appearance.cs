// Stand-in for the host's look of a map as add-ins read it: topic colours, shapes and numbering, the images
// the host shows for icon, priority and progress markers (a small generated picture per icon, not the host's
// art), and the host's options (measurement units). Plain values held in memory.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace Elnerex.MindManager.Interop
{
    public enum MmTopicShape
    {
        mmTopicShapeDefault = 0, mmTopicShapeRectangle, mmTopicShapeRoundedRectangle, mmTopicShapeOval,
        mmTopicShapeLine, mmTopicShapeNone
    }

    public enum MmMeasurementUnits { mmMeasurementUnitsMetric = 0, mmMeasurementUnitsImperial = 1 }

    /// <summary>A colour of a topic: automatic (the map's style gives it) until a value is set.</summary>
    public class ObjectColor
    {
        private int _value;
        public bool IsAutomatic { get; private set; } = true;
        /// <summary>The colour as 0xAARRGGBB.</summary>
        public int Value { get { return _value; } set { _value = value; IsAutomatic = false; } }
        public void SetAutomatic() { _value = 0; IsAutomatic = true; }
    }

    /// <summary>The host's options that add-ins read.</summary>
    public class HostOptions
    {
        public MmMeasurementUnits MeasurementUnits { get; set; } = MmMeasurementUnits.mmMeasurementUnitsMetric;
    }

    public partial class Topic
    {
        public ObjectColor FillColor { get; } = new ObjectColor();
        public ObjectColor LineColor { get; } = new ObjectColor();
        public ObjectColor TextColor { get; } = new ObjectColor();
        public MmTopicShape Shape { get; set; }
        /// <summary>Numbers this topic's subtopics and their branches ("1.", "1.2.", ...).</summary>
        public bool NumberSubTopics { get; set; }

        /// <summary>The number shown before the text ("2.1. "), empty when no ancestor numbers its subtopics.</summary>
        public string NumberingPrefix
        {
            get
            {
                string prefix = string.Empty;
                for (Topic t = this; t.ParentTopic != null; t = t.ParentTopic)
                {
                    prefix = (t.ParentTopic.SubTopicList.IndexOf(t) + 1) + "." + prefix;
                    if (t.ParentTopic.NumberSubTopics) return prefix + " ";
                }
                return string.Empty;
            }
        }
    }

    /// <summary>The pictures of markers: a small round image whose colour follows the icon's name.</summary>
    internal static class MarkerImages
    {
        internal static byte[] Draw(string name)
        {
            uint hash = 2166136261;
            foreach (char c in name ?? string.Empty) hash = (hash ^ c) * 16777619;
            using (Bitmap image = new Bitmap(16, 16))
            using (Graphics graphics = Graphics.FromImage(image))
            using (SolidBrush fill = new SolidBrush(Color.FromArgb(255, (int)(hash & 0xFF), (int)((hash >> 8) & 0xFF), (int)((hash >> 16) & 0xFF))))
            using (MemoryStream png = new MemoryStream())
            {
                graphics.FillEllipse(fill, 1, 1, 14, 14);
                graphics.DrawEllipse(Pens.Black, 1, 1, 14, 14);
                image.Save(png, ImageFormat.Png);
                return png.ToArray();
            }
        }
    }
}
