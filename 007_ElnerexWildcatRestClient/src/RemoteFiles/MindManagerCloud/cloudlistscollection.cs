/*
 * Data contracts for a list reply, which holds separate own and shared sections; each section
 * gives a path, a type and the child items found there.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using static Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.CloudApi;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    [DataContract]
    public class CloudPathCollection
    {
        [DataMember(Name = CloudApi.Path)]
        public string Path { get; set; } = string.Empty;

        [DataMember(Name = CloudApi.Type)]
        public string Type { get; set; } = string.Empty;

        /// <summary>
        /// Initialized to an empty sequence, so a new instance enumerates as empty.
        /// </summary>
        [DataMember(Name = CloudApi.Children)]
        public IEnumerable<CloudItem> Children { get; set; } = System.Linq.Enumerable.Empty<CloudItem>();
    }

    // {
    //   "own": {
    //   }, + (divided pagination)
    //   "shared": {
    //   }  + (divided pagination)
    // }

    [DataContract]
    public class CloudListsCollection
    {
        /// <summary>
        /// Either section may be null when the reply leaves it out.
        /// </summary>
        [DataMember(Name = CloudApi.TypeOwn)]
        public CloudPathCollection? Own { get; set; }

        [DataMember(Name = CloudApi.TypeShared)]
        public CloudPathCollection? Shared { get; set; }
    }
}
