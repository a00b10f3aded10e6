/*
 * Folder record that adds file and sub-folder counts to WildcatRecord, built either from a typed
 * data interface or from a raw JSON object.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient
{
    [DataContract]
    public class WildcatFolder : WildcatRecord
    {

        #region Constructors

        public WildcatFolder() { }

        internal WildcatFolder(IWildcatFolderData folderData) : base(folderData)
        {
            FileCount = folderData.FileCount;
            SubFolderCount = folderData.SubFolderCount;
        } 

        internal WildcatFolder(JObject jObject) : base(jObject)
        {
            // A missing or null count casts to a null int and becomes 0 through the
            // null-coalescing operator.
            FileCount = (int?)jObject["fileCount"] ?? 0;
            SubFolderCount = (int?)jObject["subFolderCount"] ?? 0;
        }
        #endregion

        #region Public properties

        [DataMember]
        public int FileCount { get; set; }

        [DataMember]
        public int SubFolderCount { get; set; } 
        #endregion
    }
}
