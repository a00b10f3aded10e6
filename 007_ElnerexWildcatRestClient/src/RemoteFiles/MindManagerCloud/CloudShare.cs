using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    /// <summary>
    /// How a file is shared: the users it was shared with by e-mail, and the link's permission.
    /// </summary>
    [DataContract]
    public class CloudShare
    {
        [DataMember(Name = CloudApi.Emails)]
        public List<CloudSharedUser> Emails { get; set; } = new List<CloudSharedUser>();

        [DataMember(Name = CloudApi.Link)]
        public CloudShareLink Link { get; set; }
    }

    [DataContract]
    public class CloudShareLink
    {
        [DataMember(Name = CloudApi.Permission)]
        public CloudPermission Permission { get; set; }
    }
}
