using System.Runtime.Serialization;
using Newtonsoft.Json;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    // Account data for logged in user.
    // For user see MindManagerCloud.CloudUser

    // {
    //   "id": "b8547738-533c-4935-981a-a8158719f75c",
    //   "username": "user01",
    //   "email": "email",
    //   "timeZoneOffset": -240
    // }

    [DataContract]
    public class CloudAccount
    {
        /// <summary>
        /// Unlike items and users, the account is keyed by "id".
        /// </summary>
        [DataMember(Name = CloudApi.Id)]
        public string Id { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.Username)]
        public string UserName { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.Email)]
        public string Email { get; set; } = string.Empty;
    }
}
