/*
 * Describes one exported map object as JSON for Newtonsoft.Json. The JsonProperty attributes bring
 * these internal properties into serialization, Required.Default lets any of them be missing, and
 * MapObjectType is written as its enum name instead of a number. The two label constants sit
 * beside this record.
 */
using Newtonsoft.Json;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.MmWordAddIn.Data
{
    internal class ExportInfo
    {
        internal const string TopicStartLabel = "TopicStart";
        internal const string TopicInfoEndLabel = "TopicInfoEnd";

        [JsonProperty(Required = Newtonsoft.Json.Required.Default)]
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        internal MapObjectType MapObjectType { get; set; }
        [JsonProperty(Required = Required.Default)]
        internal string SubType { get; set; }
        [JsonProperty(Required = Required.Default)]
        internal string Id { get; set; }
        [JsonProperty(Required = Required.Default)]
        internal string Parent { get; set; }
        [JsonProperty(Required = Required.Default)]
        internal string PointTo { get; set; }
        [JsonProperty(Required = Required.Default)] 
        internal string Description { get; set; }
    }
}
