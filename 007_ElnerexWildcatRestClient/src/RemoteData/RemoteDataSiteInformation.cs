/*
 * Holds a remote data site's id, connection type and address; SiteId starts empty rather than
 * null.
 */
using System;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    public class RemoteDataSiteInformation
    {
        public string SiteId { get; set; } = string.Empty;
        public EmjRemoteConnectionType ConnectionType { get; set; }
        public Uri SiteUri { get; set; }
    }
}
