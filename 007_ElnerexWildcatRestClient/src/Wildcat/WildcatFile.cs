using System;
using System.Runtime.Serialization;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    [DataContract]
    public class WildcatFile : WildcatRecord
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public WildcatFile()
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="jObject"></param>
        internal WildcatFile(JObject jObject) : base(jObject)
        {
            ContentUrl = (string) jObject["contentUrl"];
            // An explicit cast that throws if checkedOut or syncVersion is missing or null.
            CheckedOut = (bool) jObject["checkedOut"];
            SyncVersion = (int) jObject["syncVersion"];

            // The checkout fields are read only when the file is checked out; otherwise they keep
            // their defaults, null for each.
            if (CheckedOut)
            {
                CheckedOutBy = (string)jObject["checkedOutBy"];
                CheckedOutDate = jObject["checkedOutDate"].ToDateTime();
                CheckoutToken = (string)jObject["checkoutToken"];
                CheckoutUserAgent = (string)jObject["checkoutUserAgent"];
            }
        }

        /// <summary>
        /// Content Url
        /// </summary>
        [DataMember]
        public string ContentUrl { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether file is checked out.
        /// </summary>
        [DataMember]
        public bool CheckedOut { get; set; }

        /// <summary>
        /// The date the user checked the file out
        /// </summary>
        [DataMember]
        public DateTime? CheckedOutDate { get; set; }
        
        /// <summary>
        /// The ID of the user that has this file checked out.
        /// </summary>
        [DataMember]
        public string CheckedOutBy { get; set; }

        /// <summary>
        /// Gets or sets the sync version which is incremeneted every time the file is changed.
        /// </summary>
        /// <value>
        /// The sync version.
        /// </value>
        public int SyncVersion { get; set; }

        /// <summary>
        /// The security token for the check-out
        /// </summary>
        [DataMember]
        public string CheckoutToken { get; set; }

        /// <summary>
        /// The user agent that checked out the file.
        /// </summary>
        [DataMember]
        public string CheckoutUserAgent { get; set; }
    }

    /// <summary>
    /// This class encapsulates a file version.
    /// </summary>
    [DataContract]
    public class WildcatFileVersion
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public WildcatFileVersion()
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        internal WildcatFileVersion(JObject jObject)
        {
            FileId = (string)jObject["fileId"];
            VersionId = (string)jObject["versionId"];
            VersionNumber = (string)jObject["versionNumber"];
            VersionDescription = (string)jObject["versionDescription"];
            VersionCreatedBy = (string)jObject["versionCreatedBy"];
            // A non-nullable property, unlike CheckedOutDate, so the date must be present in the
            // JSON.
            VersionCreatedDate = jObject["versionCreatedDate"].ToDateTime();
        }

        /// <summary>
        /// The fileId that the version corresponds to.
        /// </summary>
        [DataMember]
        public string FileId { get; set; }

        /// <summary>
        /// Identifier of the fileID version.
        /// </summary>
        [DataMember]
        public string VersionId { get; set; }

        /// <summary>
        /// Number of the fileID version.
        /// </summary>
        [DataMember]
        public string VersionNumber { get; set; }

        /// <summary>
        /// Description of the changes in this version.
        /// </summary>
        [DataMember]
        public string VersionDescription { get; set; }

        /// <summary>
        /// The ID of the user that created the version.
        /// </summary>
        [DataMember]
        public string VersionCreatedBy { get; set; }

        /// <summary>
        /// Date version was created.
        /// </summary>
        [DataMember]
        public DateTime VersionCreatedDate { get; set; }
    }
}
