namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Represents a WildcatContact object
    /// </summary>
    internal interface IWildcatContact
    {
        /// <summary>
        /// Read-only contact fields.
        /// </summary>
        string ContactRefId { get; }
        string FirstName { get; }
        string LastName { get; }
        string PrimaryEmailAddress { get; }
    }
}
