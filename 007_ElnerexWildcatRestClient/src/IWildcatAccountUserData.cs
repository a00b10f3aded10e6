/*
 * Adds invitation status, account role, account user status and user type to the base user fields.
 */
namespace Elnerex.Wildcat.RestClient
{
    // Interface for account user data.
    internal interface IWildcatAccountUserData : IWildcatUserData
    {
        string InvitationStatus { get; }
        string AccountRole { get; }
        string AccountUserStatus { get; }
        string UserType { get; }
    }
}
