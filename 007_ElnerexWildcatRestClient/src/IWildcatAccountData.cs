/*
 * Read-only view of an account: reference id, name, description, type and owner email.
 */
namespace Elnerex.Wildcat.RestClient
{
    internal interface IWildcatAccountData
    {
        string AccountRefId { get; }
        string AccountName { get; }
        string Description { get; }
        string AccountType { get; }
        string OwnerEmail { get; }
    }
}
