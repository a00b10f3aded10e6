using System;
using System.Runtime.Serialization;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// The OAuth tokens of a Jira connection, as stored in the client settings.
    /// </summary>
    [DataContract]
    public class JiraTokens
    {
        [DataMember(Name = "accessToken")]
        public string AccessToken { get; set; } = string.Empty;

        [DataMember(Name = "refreshToken")]
        public string RefreshToken { get; set; } = string.Empty;

        /// <summary>
        /// UTC time at which the access token runs out.
        /// </summary>
        [DataMember(Name = "expiresAt")]
        public DateTime ExpiresAt { get; set; } = DateTime.MinValue;

        [IgnoreDataMember]
        public bool HasRefreshToken => !string.IsNullOrEmpty(RefreshToken);

        [IgnoreDataMember]
        public bool IsAccessTokenValid => !string.IsNullOrEmpty(AccessToken) && DateTime.UtcNow < ExpiresAt;

        [IgnoreDataMember]
        public static JiraTokens Empty => new JiraTokens();

        /// <summary>
        /// Reads a token endpoint answer (access_token, refresh_token, expires_in seconds).
        /// </summary>
        public static JiraTokens CreateTokensFromAuthResponce(JObject response)
        {
            var expiresIn = response?["expires_in"]?.Value<double?>() ?? 0;
            return new JiraTokens
            {
                AccessToken = response?["access_token"]?.ToString() ?? string.Empty,
                RefreshToken = response?["refresh_token"]?.ToString() ?? string.Empty,
                ExpiresAt = DateTime.UtcNow.AddSeconds(expiresIn),
            };
        }
    }
}
