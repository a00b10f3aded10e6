using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// A Jira object known by id and name: project, filter, group, column, field, user.
    /// </summary>
    [DataContract]
    public class JiraItem : IRemoteDataItem
    {
        [DataMember(Name = "id")]
        public string Id { get; set; } = string.Empty;

        [DataMember(Name = "name")]
        public string Name { get; set; } = string.Empty;
    }
}
