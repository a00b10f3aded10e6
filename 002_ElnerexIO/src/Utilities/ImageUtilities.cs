using Svg;
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace Elnerex.IO.Utilities
{
    public static class ImageUtilities
    {
        /// <summary>
        /// Renders SVG bytes at the given size and returns the PNG, positioned at its start.
        /// </summary>
        public static Stream SvgToPng(byte[] svg, Size size)
        {
            var result = new MemoryStream();
            using (var bitmap = svg.RenderSvg(size))
            {
                bitmap.Save(result, ImageFormat.Png);
            }
            result.Position = 0;
            return result;
        }

        public static Bitmap RenderSvg(this byte[] svg, Size size)
        {
            using (var stream = new MemoryStream(svg))
            {
                return SvgDocument.Open<SvgDocument>(stream).Draw(size.Width, size.Height);
            }
        }
    }

    public static class SvgUtilities
    {
        /// <summary>
        /// Reads an SVG file into a bitmap of its own size; false when it is not readable SVG.
        /// </summary>
        public static bool TryReadSvg(string path, out Bitmap bitmap)
        {
            bitmap = null;
            try
            {
                bitmap = SvgDocument.Open(path).Draw();
                return bitmap != null;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
