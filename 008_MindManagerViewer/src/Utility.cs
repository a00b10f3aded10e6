using System;
using System.Diagnostics;
using System.Reflection;
using System.Resources;
using System.Runtime.InteropServices;
using MindManagerViewer.Log;

namespace MindManagerViewer
{
    /// <summary>
    /// Thrown when the viewer cannot set itself up; Initialize catches it.
    /// </summary>
    public class InitializeException : Exception
    {
    }

    public static class Utility
    {
        /// <summary>
        /// Releases a COM reference; null and plain .NET objects are left alone.
        /// </summary>
        public static void Release(object comObject)
        {
            if (comObject != null && Marshal.IsComObject(comObject))
                Marshal.ReleaseComObject(comObject);
        }

        public static string GetResourceString(string name)
        {
            ResourceManager resources = new ResourceManager("Mm8Browser.StringResources.ResStr", Assembly.GetExecutingAssembly());
            return resources.GetString(name);
        }

        /// <summary>
        /// Opens the address with the program the system has for it.
        /// </summary>
        public static void OpenExternally(string url)
        {
            try
            {
                Process.Start(new ProcessStartInfo(url) { UseShellExecute = true });
            }
            catch (Exception e)
            {
                Logger.Error("Error opening " + url + " externally [OpenExternally].", e);
            }
        }
    }
}
