/*
 * Shape of the signed-in user returned by CloudService.Me. Login is read from the username key,
 * and Id comes from Entity.
 */
using Newtonsoft.Json;

namespace Elnerex.Cloud
{
    public class CloudUser : Entity
    {
        [JsonProperty(PropertyName = Constants.FieldEmail)]
        public string Email { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldName)]
        public string Name { get; protected set; }
        [JsonProperty(PropertyName = Constants.FieldUsername)]
        public string Login { get; protected set; }
    }
}
