/*
 * Wraps a share reply whose info field holds the share record checked by the share extensions.
 */
using System.Runtime.Serialization;

using Newtonsoft.Json;

using static Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.CloudApi;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    [DataContract]
    public class CloudShareInfo
    {
        [DataMember(Name = CloudApi.Info)]
        public CloudShare? Info { get; set; }
    }
}
