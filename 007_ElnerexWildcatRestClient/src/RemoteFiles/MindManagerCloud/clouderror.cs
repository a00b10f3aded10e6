/*
 * Data contract for an error reply, reading its code and message from the error_code and
 * error_message fields.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    [DataContract]
    public class CloudError
    {
        [DataMember(Name = CloudApi.ErrorCode)]
        public string Code { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.ErrorMessage)]
        public string Message { get; set; } = string.Empty;
    }
}
