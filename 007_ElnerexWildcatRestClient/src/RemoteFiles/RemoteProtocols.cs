/*
 * Enumerates remote protocol kinds; None is first, so it is the enum's default value.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public enum RemoteProtocols
    {
        None,
        WebDav,
        Sharepoint
    }
}
