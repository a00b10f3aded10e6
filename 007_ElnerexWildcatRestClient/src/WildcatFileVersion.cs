/*
 * Describes one file version, with its public properties marked as data members so instances can
 * be serialized. The parameterless constructor lets callers build one directly, and the internal
 * constructor copies every field from IWildcatFileVersionData.
 */
using System;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient
{
	[DataContract]
	public class WildcatFileVersion
	{
		public WildcatFileVersion()
		{
		}

		internal WildcatFileVersion(IWildcatFileVersionData versionData)
		{
			VersionId = versionData.VersionId;
			VersionNumber = versionData.VersionNumber;
			VersionDescription = versionData.VersionDescription;
			VersionCreatedBy = versionData.VersionCreatedBy;
			VersionCreatedDate = versionData.VersionCreatedDate;
		}

		[DataMember]
		public string VersionId { get; set; }

		[DataMember]
		public string VersionNumber { get; set; }

		[DataMember]
		public string VersionDescription { get; set; }

		[DataMember]
		public string VersionCreatedBy { get; set; }

		[DataMember]
		public DateTime VersionCreatedDate { get; set; }
	}
}
