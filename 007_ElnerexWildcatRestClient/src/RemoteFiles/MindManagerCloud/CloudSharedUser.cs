/*
 * A cloud user record plus that user's optional permissions, read from the permissions field.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    [DataContract]
    public class CloudSharedUser : CloudUser
    {
        [DataMember(Name = "permissions")]
        public CloudPermission? Permissions { get; set; }
    }
}
