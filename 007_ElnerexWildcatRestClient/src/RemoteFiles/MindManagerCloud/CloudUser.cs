/*
 * Data contract for a user as the service reports one: email, first name and last name, each
 * initialized to an empty string.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    [DataContract]
    public class CloudUser
    {
        [DataMember(Name = CloudApi.Email)]
        public string Email { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.FirstName)]
        public string FirstName { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.LastName)]
        public string LastName { get; set; } = string.Empty;
    }
}
