using System.Drawing;

namespace Elnerex.AddInLibrary.Extensions
{
    public static class ColorExtensions
    {
        /// <summary>
        /// A colour that shows nothing (fully transparent, e.g. a topic without fill).
        /// </summary>
        public static bool IsTransparent(this Color color) => color.A == 0;
    }
}
