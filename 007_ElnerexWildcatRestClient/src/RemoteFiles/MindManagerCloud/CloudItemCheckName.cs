/*
 * Holds the reply to a name check, reading the valid name the service proposes from its
 * fileNameBase field.
 */
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    [DataContract]
    public class CloudItemCheckName
    {
        [DataMember(Name = CloudApi.FileNameBase)]
        public string ValidName { get; set; } = string.Empty;
    }
}
