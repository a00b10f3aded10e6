/*
 * File record that extends WildcatRecord with a content URL, check-out state and a sync version,
 * copied from IWildcatFileData after the base constructor fills the common record fields.
 */
using System;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient
{
    [DataContract]
    public class WildcatFile : WildcatRecord
    {
        #region Constructors

        public WildcatFile()
        { }

        /// <summary>
        /// The base constructor copies id, names, dates and lists first; only the fields that
        /// belong to files are copied here.
        /// </summary>
        internal WildcatFile(IWildcatFileData fileData) : base(fileData)
        {
            ContentUrl = fileData.ContentUrl;
            CheckedOut = fileData.CheckedOut;
            CheckedOutDate = fileData.CheckedOutDate;
            CheckedOutBy = fileData.CheckedOutBy;
            SyncVersion = fileData.SyncVersion;
        } 
        #endregion

        #region Properties

        [DataMember]
        public string ContentUrl { get; set; }

        [DataMember]
        public bool CheckedOut { get; set; }

        [DataMember]
        public DateTime CheckedOutDate { get; set; }

        [DataMember]
        public string CheckedOutBy { get; set; }

        [DataMember]
        public int SyncVersion { get; set; } 
        #endregion
    }
}
