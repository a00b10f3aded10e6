using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Elnerex.IO.Utilities;
using Newtonsoft.Json;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// A Jira query as the host stores it: the filter whose issues are imported, the options of the
    /// topic tree and the field-to-topic mappings.
    /// </summary>
    [DataContract]
    public class JiraQuery : JiraItem, IRemoteDataQuery
    {
        [DataMember(Name = RemoteDataConstants.Filter)]
        public JiraQueryFilter Filter { get; set; } = new JiraQueryFilter();

        [DataMember(Name = RemoteDataConstants.Options)]
        public JiraQueryOptions Options { get; set; } = JiraQueryOptions.Empty;

        [DataMember(Name = RemoteDataConstants.Mappings)]
        public List<JiraQueryFieldMapping> Mappings { get; set; } = new List<JiraQueryFieldMapping>();

        /// <summary>
        /// A new query with a fresh id.
        /// </summary>
        public static JiraQuery Create(string name)
        {
            return new JiraQuery { Id = Guid.NewGuid().ToString("N"), Name = name };
        }
    }

    /// <summary>
    /// The Jira filter of a query. FilterType tells where the filter was chosen from (starred,
    /// a project's filters, own filters or another user's); FilterId is what the refresh searches.
    /// </summary>
    [DataContract]
    public class JiraQueryFilter
    {
        [DataMember(Name = "type")]
        [JsonConverter(typeof(StringEnumConverterWithDefault<JiraQueryFilterType>))]
        public JiraQueryFilterType FilterType { get; set; }

        [DataMember(Name = "filterId")]
        public string FilterId { get; set; } = string.Empty;

        [DataMember(Name = "projectId")]
        public string ProjectId { get; set; } = string.Empty;

        [DataMember(Name = "ownerId")]
        public string OwnerId { get; set; } = string.Empty;
    }
}
