/*
 * Provides COM helpers for the add-in. One reduces a document selection to its topmost selected
 * topics. Another checks that a host Application object matches a registered interop type library
 * at least as new as the running host. A wrapper holds a COM reference so it is handed to release
 * on Dispose. The selection helper depends on the recursive ancestor check, and the application
 * check depends on the registry lookup.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Elnerex.MindManager.Interop;
using MMSharePointConnector.Data;
using O365Comm.Connectors;
using Newtonsoft.Json;
using System.Windows;
using Microsoft.Win32;

namespace Elnerex
{
    public static partial class ComUtilities
    {
        /// <summary>
        /// Gathers the Guid of every selected object first, then keeps only the Topics that have no
        /// selected ancestor. Example: selecting A, its grandchild C and an unrelated B returns A
        /// and B, because walking up from C reaches A. An empty selection gives an empty list.
        /// Non-topic objects are skipped, but their Guids still count as possible ancestors.
        /// </summary>
        internal static List<Topic> GetTopicSelectionRoot(Document document)
        {
            List<Topic> topicList = new List<Topic>();
            List<string> guidList = new List<string>(); 

            foreach (DocumentObject docObj in document.Selection)
            {
                guidList.Add(docObj.Guid); 
            }

            foreach (Object currSelObj in document.Selection)
            {
                Topic topic = currSelObj as Topic;

                if (topic != null && !IsTopicAncestorInList(topic, guidList))
                {
                    topicList.Add(topic);
                }
            }

            return topicList; 
        }

        /// <summary>
        /// Walks ParentTopic links upward recursively until it finds a parent whose Guid is listed
        /// or passes the root. A topic with no parent returns false. Recursion depth equals the
        /// topic's nesting depth.
        /// </summary>
        internal static bool IsTopicAncestorInList(Topic topic, List<string> guidList)
        {
            bool bHasAncestor = false; 

            Topic parentTopic = topic.ParentTopic; 

            if (parentTopic != null)
            {
                if (guidList.Contains(parentTopic.Guid))
                    bHasAncestor = true;
                else 
                    bHasAncestor = IsTopicAncestorInList(parentTopic, guidList);
            }

            return bHasAncestor; 
        }

        internal static ComObjectWrapper<T> CreateComObjectWrapper<T>(this T rawObject) 
            where T : class
        {
            return new ComObjectWrapper<T>(rawObject); 
        }

        /// <summary>
        /// The object is valid only if it is the interop Application type. The host's major version
        /// (the text before the first dot of Version) is then compared with the registered type
        /// library's major version. If either value can't be read, the type check alone decides.
        /// Example: Version "23.1" gives 23, and a registry Version "17.0" read as hex also gives
        /// 23, so the app is valid.
        /// </summary>
        internal static bool IsApplicatonValid(object app)
        {
            Type type = typeof(Elnerex.MindManager.Interop.Application);
            bool valid = app != null && type.IsInstanceOfType(app);
            if (valid)
            {
                string majorVersion = (app as Elnerex.MindManager.Interop.Application).Version
                    .Split(".".ToCharArray()).FirstOrDefault();

                if (int.TryParse(majorVersion, out int appMajorVer) && TryFindTypeLibVersion(type.GUID, out int typeVer))
                    valid = typeVer >= appMajorVer;
            }
            return valid;
        }

        /// <summary>
        /// Reads the Version value under the interface's TypeLib key in HKEY_CLASSES_ROOT and falls
        /// back to the WOW6432Node copy when the first is missing or empty. The part before the
        /// first dot is parsed as hexadecimal, so "a.0" gives 10. Any exception leaves the result
        /// false and ver 0.
        /// </summary>
        private static bool TryFindTypeLibVersion(Guid guid, out int ver)
        {
            bool result = false;
            ver = 0;
            RegistryKey key = null;
            try
            {
                // The doubled braces put literal braces around the Guid, giving the braced form
                // used in registry key names.
                string subKey = String.Format(@"Interface\{{{0}}}\TypeLib", guid);
                key = Registry.ClassesRoot.OpenSubKey(subKey);
                string val = key?.GetValue("Version")?.ToString();
                if (String.IsNullOrEmpty(val))
                {
                    // check wow64 keys for x64 systems
                    subKey = @"WOW6432Node\" + subKey;
                    // Closes the first key before the variable is reassigned. The finally block
                    // only disposes whichever key is held last.
                    key?.Dispose();
                    key = Registry.ClassesRoot.OpenSubKey(subKey);
                    val = key?.GetValue("Version")?.ToString();
                }
                if (!String.IsNullOrEmpty(val))
                {
                    val = val.Split(".".ToCharArray()).FirstOrDefault();
                    result = int.TryParse(val, System.Globalization.NumberStyles.AllowHexSpecifier, null, out ver);
                }
            }
            catch (Exception)
            { }
            finally
            {
                key?.Dispose();
            }
            return result;
        }
    }

    /// <summary>
    /// Owns a COM reference until Dispose passes it to ComUtilities.Release and clears it. After
    /// that, Item is null and IsValid is false. There is no finalizer, so the release happens only
    /// through an explicit Dispose.
    /// </summary>
    internal class ComObjectWrapper<T> : IDisposable 
        where T : class
    {
        private T m_object;

        internal ComObjectWrapper(T reference)
        {
            m_object = reference;
        }

        public T Item
        {
            get { return m_object; }
        }

        public bool IsValid
        {
            get { return m_object != null;}
        }

        /// <summary>
        /// Unwraps through a cast. Casting a null wrapper throws NullReferenceException.
        /// </summary>
        public static explicit operator T(ComObjectWrapper<T> wrapper)
        {
            return wrapper.Item;
        }

        protected virtual void Dispose(bool disposing)
        {
                if(disposing)
                {

                    ComUtilities.Release(m_object);
                    m_object = null;
                }
        }

        public void Dispose()
        {
            Dispose(true);
        }
    }
}
