/*
 * Exposes a single status string and nothing else.
 */
namespace Elnerex.Wildcat.RestClient
{
    internal interface IWildcatStatusData
    {
        string Status { get; }
    }
}
