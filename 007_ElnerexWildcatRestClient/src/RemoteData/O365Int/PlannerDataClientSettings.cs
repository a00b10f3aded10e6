using System.Runtime.Serialization;
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// A Data client settings object for working with Planner data sources. 
    /// </summary>
    [DataContract]
    public class PlannerDataClientSettings : BaseDataClientSettings
    {
		#region PROPERTIES
        /// <summary>
        /// Gets or sets the name of the data source. 
        /// </summary>
        [DataMember(Name = "name")]
        public string Name { get; set; } = "Planner";

        
        /// <summary>
        /// Gets or sets the queries associated with the data source.
        /// </summary>
        [DataMember(Name = "queries")]
        public IEnumerable<PlannerQuery> Queries { get; set; } = Enumerable.Empty<PlannerQuery>();
		#endregion
    }
}
