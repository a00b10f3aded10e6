using System.Globalization;
using System.Resources;

namespace Elnerex.IO.Properties
{
    /// <summary>
    /// The strings of Resources.resx.
    /// </summary>
    internal static class Resources
    {
        private static ResourceManager s_resourceManager;

        internal static ResourceManager ResourceManager => s_resourceManager ?? (s_resourceManager = new ResourceManager("Elnerex.IO.Properties.Resources", typeof(Resources).Assembly));

        internal static CultureInfo Culture { get; set; }

        /// <summary>
        /// "{0} ({1})": a sheet name made unique by a number.
        /// </summary>
        internal static string SheetName_Format => ResourceManager.GetString("SheetName_Format", Culture);
    }
}
