using System.Drawing;
using System.Windows.Forms;

namespace Elnerex.MmExcel.UI
{
    /// <summary>
    /// The wizard's small images, drawn once: one glyph per command, in the order of the commands'
    /// enum (the enum values are the image indices).
    /// </summary>
    internal static class AssetsManager
    {
        private static ImageList s_levelCommandsSmallImages;

        /// <summary>
        /// Images of the LevelCommands: Down, Up, Remove, Add, Settings, AutoCalcOn, AutoCalcOff.
        /// </summary>
        internal static ImageList GetLevelCommandsSmallImages()
        {
            return s_levelCommandsSmallImages ?? (s_levelCommandsSmallImages = BuildImages("\u2193", "\u2191", "\u00D7", "+", "\u2026", "\u03A3", "\u2205"));
        }

        private static ImageList BuildImages(params string[] glyphs)
        {
            var images = new ImageList { ImageSize = new Size(16, 16), ColorDepth = ColorDepth.Depth32Bit };
            using (var font = new Font(FontFamily.GenericSansSerif, 9f, FontStyle.Bold))
            using (var format = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center })
            {
                foreach (string glyph in glyphs)
                {
                    var bitmap = new Bitmap(16, 16);
                    using (Graphics graphics = Graphics.FromImage(bitmap))
                    {
                        graphics.Clear(Color.Transparent);
                        graphics.DrawString(glyph, font, SystemBrushes.ControlText, new RectangleF(0, 0, 16, 16), format);
                    }
                    images.Images.Add(bitmap);
                }
            }
            return images;
        }
    }
}
