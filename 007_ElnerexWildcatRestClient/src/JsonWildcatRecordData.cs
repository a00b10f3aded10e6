/*
 * Carries the fields common to Wildcat files and folders. They are filled from JSON through the
 * private data-contract fields and exposed read-only through IWildcatRecord. Dates stay as raw
 * longs and are converted on each read.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient
{
	[DataContract]
	internal class JsonWildcatRecordData : IWildcatRecord
	{
		[DataMember]
		private string id;
		[DataMember]
		private string parentId;
		[DataMember]
		private string accountRefId;
		[DataMember]
		private string parentPath;

		[DataMember]
		private string name;

		[DataMember]
		private long createdDate;
		[DataMember]
		private long modifiedDate;
		[DataMember]
		public string createdBy;
		[DataMember]
		private string modifiedBy;

		[DataMember]
		private List<string> permissions;
		[DataMember]
		private List<string> veto;

		[DataMember]
		private bool softDeleted;

		public string Id
		{
			get { return id; }
		}

		public string ParentId
		{
			get { return parentId; }
		}

		public string AccountRefId
		{
			get { return accountRefId; }
		}

		/// <summary>
		/// Path returns the parentPath field as it stands, not a path built with the name.
		/// </summary>
		public string Path
		{
			get { return parentPath; }
		}

		public string Name
		{
			get { return name; }
		}

		public DateTime CreatedDate
		{
			get
			{
				return JsonUtilities.ConvertTimeDate(createdDate);
			}
		}

		public DateTime ModifiedDate
		{
			get
			{
				return JsonUtilities.ConvertTimeDate(modifiedDate);
			}
		}

		public string CreatedBy
		{
			get { return createdBy; }
		}

		public string ModifiedBy
		{
			get { return modifiedBy; }
		}

		public List<string> Permissions
		{
			get { return permissions; }
		}

		public Boolean SoftDeleted
		{
			get { return softDeleted; }
		}

		/// <summary>
		/// The list is built lazily because data-contract deserialization skips field initializers,
		/// so a missing veto list would otherwise stay null. Permissions has no such guard and can
		/// return null.
		/// </summary>
		public List<string> Veto
		{
			get
			{
				if (veto == null) {
					veto = new List<string>();
				}
				return veto;
			}
		}
	}
}
