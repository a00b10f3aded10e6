/*
 * Adds folder child counts to the shared record fields; a count that is absent from the JSON stays
 * zero.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient
{
	[DataContract]
	internal class JsonFolderData : JsonWildcatRecordData, IWildcatFolderData
	{
		[DataMember]
		private int fileCount;
		[DataMember]
		private int subFolderCount;

		public int FileCount
		{
			get { return fileCount; }
		}

		public int SubFolderCount
		{
			get { return subFolderCount; }
		}
	}
}
