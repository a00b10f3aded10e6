/*
 * Wraps an info reply whose info field carries a single cloud item, or null when absent.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;
using static Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.CloudApi;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    [DataContract]
    public class CloudItemInfo
    {
        [DataMember(Name = CloudApi.Info)]
        public CloudItem? Info { get; set; }
    }
}
