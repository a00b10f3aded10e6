/*
 * Holds the file-specific fields of a Wildcat record as read from JSON, adding check-out state and
 * sync version to the shared record fields.
 */
using System;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient
{
	[DataContract]
	internal class JsonFileData : JsonWildcatRecordData, IWildcatFileData
	{
		[DataMember]
		private string contentUrl;
		[DataMember]
		private Boolean checkedOut;
		[DataMember]
		private string checkedOutBy;
		[DataMember]
		private long? checkedOutDate;
		[DataMember]
		private int syncVersion;

		public string ContentUrl
		{
			get { return contentUrl; }
		}

		public Boolean CheckedOut
		{
			get { return checkedOut; }
		}

		/// <summary>
		/// The nullable check-out timestamp is converted again on every read.
		/// </summary>
		public DateTime CheckedOutDate
		{
			get { return JsonUtilities.ConvertTimeDate(checkedOutDate); }
		}

		public string CheckedOutBy
		{
			get { return checkedOutBy; }
		}

		public int SyncVersion
		{
			get { return syncVersion; }
		}
	}
}
