/*
 * Data contract type for one file version as the service returns it, exposed read-only through
 * IWildcatFileVersionData.
 */
using System;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient
{
    [DataContract]
    internal class JsonFileVersionData : IWildcatFileVersionData
    {
        public string VersionId { get { return versionId; } }
        public string VersionDescription { get { return versionDescription; } }
        public string VersionCreatedBy { get { return versionCreatedBy; } }
        public string VersionNumber { get { return versionNumber; } }
        /// <summary>
        /// The date is converted on every read by JsonUtilities.ConvertTimeDate; what a null value
        /// turns into is up to that helper.
        /// </summary>
        public DateTime VersionCreatedDate { get { return JsonUtilities.ConvertTimeDate(versionCreatedDate); } }

        #region Data members

        [DataMember]
        private string versionId;

        [DataMember]
        private string versionDescription;

        [DataMember]
        private string versionCreatedBy;

        [DataMember]
        private string versionNumber;

        /// <summary>
        /// Nullable, so a missing or null date in the JSON still deserializes.
        /// </summary>
        [DataMember]
        private long? versionCreatedDate;

        #endregion
    }
}
