using Newtonsoft.Json.Linq;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData.O365Int
{
    /// <summary>
    /// The stored settings of a Microsoft 365 client (the token cache), and the settings of where
    /// the clients sign in and which Graph they call.
    /// </summary>
    [DataContract]
    public class BaseDataClientSettings
    {
        /// <summary>
        /// The Graph service root the clients call.
        /// </summary>
        public static string GraphBaseUrl { get; set; } = "https://graph.microsoft.com/v1.0";

        /// <summary>
        /// The application (client) id the sign-in is registered under.
        /// </summary>
        public static string ClientId { get; set; } = "YOUR_O365_CLIENT_ID";

        [DataMember(Name = "tokenStream")]
        public string TokenStream { get; set; }

        public static JObject Serialize<T>(T settings) where T : BaseDataClientSettings => JObject.FromObject(settings);

        public static T Deserialize<T>(JObject settings) where T : BaseDataClientSettings => settings.ToObject<T>();
    }
}
