// Stand-in for O365Comm (the SharePoint client library 001 calls): its one setting, the folder on this
// machine that holds the SharePoint sites the stand-in serves.
using System;
using System.IO;

namespace O365Comm
{
    /// <summary>
    /// Where the sites live. A site https://host/path/ is the folder SitesFolder/host/path/ (lower case) holding
    /// site.json (title, description, members, groups), its lists as lists/*.json and its sub-sites as
    /// sub-folders. Set by the environment variable O365COMM_SITES, or by code.
    /// </summary>
    public static class Settings
    {
        private static string sSitesFolder;

        public static string SitesFolder
        {
            get
            {
                return sSitesFolder ?? (sSitesFolder = Environment.GetEnvironmentVariable("O365COMM_SITES")
                    ?? Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "O365Comm", "Sites"));
            }
            set { sSitesFolder = value; }
        }
    }
}
