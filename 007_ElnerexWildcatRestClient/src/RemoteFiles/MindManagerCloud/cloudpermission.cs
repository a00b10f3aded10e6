using System.Runtime.Serialization;
using Newtonsoft.Json;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    // {
    //   "permissions": {
    //     "uuid": "1a27a962-fbc6-45fd-9a8d-a7d2a9c31f7e",
    //     "name": "name",
    //     "firstName": "firstName",
    //     "lastName": "lastName",
    //     "username": "username",
    //     "email": "email",
    //     "canRead": true,
    //     "canWrite": true
    //   }
    // }

    [DataContract]
    public class CloudPermission
    {
        /// <summary>
        /// Absent flags deserialise as false, meaning no access.
        /// </summary>
        [DataMember(Name = CloudApi.CanRead)]
        public bool CanRead { get; set; }

        [DataMember(Name = CloudApi.CanWrite)]
        public bool CanWrite { get; set; }

        /// <summary>
        /// Nullable so a response that omits the key can be told apart from an explicit false.
        /// </summary>
        [DataMember(Name = CloudApi.IsOwner)]
        public bool? IsOwner { get; set; }
    }
}
