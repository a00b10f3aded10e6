/*
 * Read-only user identity fields; the WildcatUser constructor copies each one into a settable
 * property, and IWildcatAccountUserData extends this interface.
 */
namespace Elnerex.Wildcat.RestClient
{
    // Interface for user data.
    internal interface IWildcatUserData
    {
        string DisplayName { get; }
        string EmailAddress { get; }
        string UserRefId { get; }
        string FirstName { get; }
        string LastName { get; }
        string UserStatus { get; }
    }
}
