/*
 * Wraps a permission reply whose info field carries read, write and owner flags, or null when
 * absent.
 */
using System.Runtime.Serialization;

using static Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.CloudApi;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    [DataContract]
    public class CloudPermissionInfo
    {
        [DataMember(Name = CloudApi.Info)]
        public CloudPermission? Info { get; set; }
    }
}
