#region Using
using System;
using Elnerex.MindManager.Interop;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Linq;
using System.Globalization;

using Microsoft.Win32;
#endregion

namespace Elnerex
{
    /// <summary>
    /// Contains utility methods for working with COM objects
    /// </summary>
    internal static class ComUtilities
    {
        /// <summary>
        /// Releases a COM object
        /// </summary>
        /// <param name="reference">A reference to the COM object</param>
        internal static int Release(object reference)
        {
            // Returns the remaining reference count from ReleaseComObject, or 0 when nothing was
            // released.
            int result = 0;

            // Plain managed objects and null are ignored, so any value can be passed safely.
            if (reference != null && reference.GetType().IsCOMObject)
            {
                result = Marshal.ReleaseComObject(reference);
            }

            return result;
        }

        /// <summary>
        /// Finds the topics from the selection that must be added to the XML.
        /// Topics that have an ancestor selected are not added to the XML.
        /// </summary>
        /// <param name="document"></param>
        /// <returns></returns>
        internal static List<Topic> GetTopicSelectionRoot(Document document)
        {
            // Walks the selection twice: first to gather every selected GUID, then to drop topics
            // whose ancestor is among them, so a branch is not exported twice.
            List<Topic> outputTopics = new List<Topic>();
            List<string> selectionGuids = new List<string>();
            foreach (DocumentObject o in document.Selection)
            {
                selectionGuids.Add(o.Guid);
            }

            // Selected non-topic objects have their GUIDs collected but are never returned.
            foreach (object o in document.Selection)
            {
                Topic topic = o as Topic;
                if (topic != null)
                {
                    if (!IsTopicAncestorInList(topic, selectionGuids))
                    {
                        outputTopics.Add(topic);
                    }
                }
            }

            return outputTopics;
        }

        /// <summary>
        /// Determines if a topic has an ancestor in selection or not
        /// </summary>
        /// <param name="topic">the topic we want to check the ancestor for</param>
        /// <param name="guidList">The list of guids we want to check agains</param>
        /// <returns></returns>
        internal static bool IsTopicAncestorInList(Topic topic, List<string> guidList)
        {
            // Walks up the parent chain recursively, one call per level, so the depth equals the
            // topic's depth in the map.
            bool found = false;
            Topic parent = topic.ParentTopic;
            // A topic with no parent (the central or a floating root) has no ancestor to match.
            if (parent != null)
            {
                if (guidList.Contains(parent.Guid))
                {
                    found = true;
                }
                else
                {
                    found = IsTopicAncestorInList(parent, guidList);
                }
            }

            return found;
        }

        /// <summary>
        /// Creates a COM object wrapper that is automatically disposed at the end of a using statement.
        /// </summary>
        /// <typeparam name="T">The type of COM reference.</typeparam>
        /// <param name="rawObject">The object to wrap.</param>
        /// <returns>The wrapper for the specified COM reference.</returns>
        internal static ComObjectWrapper<T> CreateComObjectWrapper<T>(T rawObject) where T : class
        {
            return new ComObjectWrapper<T>(rawObject);
        }

        /// <summary>
        /// Determines if the passed in application is a valid MindManager application instance
        /// </summary>
        /// <param name="app"></param>
        /// <returns></returns>
        internal static bool IsApplicatonValid(Object app)
        {
            System.Type mmType = typeof(Elnerex.MindManager.Interop.Application);
            // Rejects null and objects that are not the interop Application type before reading
            // Version.
            bool result = (app != null && mmType.IsInstanceOfType(app));

            if (result)
            {
                string majorStr = (app as Elnerex.MindManager.Interop.Application).Version.Split('.').FirstOrDefault();

                // When either version cannot be parsed or the type library is not registered, the
                // type check alone decides validity.
                int major = 0, typeLibVersion = 0;
                // compare the version
                if (Int32.TryParse(majorStr, out major) && ComUtilities.TryFindTypeLibVersion(mmType.GUID, out typeLibVersion))
                {
                    // The registered type library's major version must be at least the running
                    // host's major version; an older registration fails the check.
                    result = (typeLibVersion >= major);
                }
            }

            return result;
        }

        /// <summary>
        /// Tries to find the version of the ITypeLib for the passed in type uid
        /// </summary>
        /// <param name="uid">The type guid.</param>
        /// <param name="ver">The (out) version.</param>
        /// <returns>True if found false if not.</returns>
        private static bool TryFindTypeLibVersion(Guid uid, out int ver)
        {
            bool result = false;
            ver = 0;
            RegistryKey rk = null;
            try
            {
                // Double braces in the format string produce literal braces around the GUID, as
                // the registry key names require.
                string interfaceKey = string.Format(@"Interface\{{{0}}}\TypeLib", uid);
                rk = (Registry.ClassesRoot).OpenSubKey(interfaceKey);
                string version = rk?.GetValue("Version")?.ToString();

                // checking in the 32 bit registry keys
                if (String.IsNullOrEmpty(version))
                {
                    // On 64-bit Windows, a 32-bit registration lives only under the WOW6432Node
                    // view.
                    interfaceKey = @"WOW6432Node\" + interfaceKey;
                    // Reassigning rk here does not dispose the first key opened above.
                    rk = (Registry.ClassesRoot).OpenSubKey(interfaceKey);
                    version = rk?.GetValue("Version")?.ToString();
                }

                if (!string.IsNullOrEmpty(version))
                {
                    version = version.Split('.').FirstOrDefault();
                    // Type library versions are stored as hex, so "1a.0" parses to 26.
                    result = int.TryParse(version, NumberStyles.AllowHexSpecifier, null, out ver);
                }
            }
            catch (Exception)
            {
                // No sweat, nothing to do.
            }
            finally
            {
                rk?.Dispose();
            }
            return result;
        }
    }
}
