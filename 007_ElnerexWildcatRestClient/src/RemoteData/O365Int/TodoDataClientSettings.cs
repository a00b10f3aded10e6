/*
 * Data-contract settings for the to-do client: a display name, which defaults to "To-do", and the
 * saved queries, which default to an empty sequence.
 */
using System.Collections.Generic;
using System.Linq;

using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    [DataContract]
    public class TodoDataClientSettings : BaseDataClientSettings
    {
        [DataMember(Name = "name")]
        public string Name { get; set; } = "To-do";

        [DataMember(Name = "queries")]
        public IEnumerable<TodoQuery> Queries { get; set; } = Enumerable.Empty<TodoQuery>();
    }
}
