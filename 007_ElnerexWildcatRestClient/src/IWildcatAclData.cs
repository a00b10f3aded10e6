using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
    // Base interface for acl data.
	internal interface IWildcatAclData
	{
		/// <summary>
		/// The acl type tells which derived shape applies.
		/// </summary>
		string AclType { get; }
		List<string> Permissions { get; }
    }

    // Interface for a user acl
	internal interface IWildcatUserAclData : IWildcatAclData
	{
		/// <summary>
		/// Access entry for one user.
		/// </summary>
		string UserRefId { get; }
        string AccountRole { get; }
        string InvitationStatus { get; }
		string EmailAddress { get; }
        string FirstName { get; }
		string LastName { get; }

    }

    // Interface for a group acl.
    internal interface IWildcatGroupAclData : IWildcatAclData
    {
        /// <summary>
        /// Access entry for a named group.
        /// </summary>
        string AclGroupName { get; }
    }
}
