using System;
using System.Collections.Generic;
using Microsoft.Win32;

namespace MMSharePointConnector.Utilities
{
    /// <summary>
    /// The SharePoint sites Office knows for the user: the "Published" server links every Office version
    /// keeps under HKCU\Software\Microsoft\Office\&lt;version&gt;\Common\Server Links\Published.
    /// </summary>
    internal static class PublishedLinks
    {
        private const string OfficeKey = @"Software\Microsoft\Office";
        private const string PublishedKey = @"Common\Server Links\Published";

        internal static IEnumerable<string> SharePointLinks
        {
            get
            {
                var links = new List<string>();
                using (RegistryKey office = Registry.CurrentUser.OpenSubKey(OfficeKey))
                {
                    foreach (string version in office?.GetSubKeyNames() ?? new string[0])
                    {
                        using (RegistryKey published = office.OpenSubKey(version + @"\" + PublishedKey))
                        {
                            foreach (string name in published?.GetSubKeyNames() ?? new string[0])
                            {
                                using (RegistryKey link = published.OpenSubKey(name))
                                {
                                    string url = link?.GetValue("Url") as string;
                                    if (!string.IsNullOrEmpty(url) && !links.Contains(url))
                                        links.Add(url);
                                }
                            }
                        }
                    }
                }
                return links;
            }
        }
    }
}
