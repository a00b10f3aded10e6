/*
 * Describes a Jira connection resource as a data contract whose members serialize under camelCase
 * names, and derives an id for an on-premises site from its URL. JiraResource.Empty returns a
 * fresh instance on every read.
 */
using System;
using System.Runtime.Serialization;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using System.Web;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    [DataContract]
    public class JiraResource
    {
        [DataMember(Name = "connectionType")]
        public EmjRemoteConnectionType ConnectionType { get; set; }

        /// <summary>
        /// String members and Scopes start empty rather than null on a constructed instance.
        /// </summary>
        [DataMember(Name = "id")]
        public string Id { get; set; } = string.Empty;

        [DataMember(Name = "name")]
        public string Name { get; set; } = string.Empty;

        [DataMember(Name = "url")]
        public string Url { get; set; } = string.Empty;

        [DataMember(Name = "avatarUrl")]
        public string AvatarUrl { get; set; } = string.Empty;

        [DataMember(Name = "scopes")]
        public string[] Scopes { get; set; } = Array.Empty<string>();

        [DataMember(Name = "clientId")]
        public string ClientId { get; set; } = string.Empty;

        [DataMember(Name = "clientSecret")]
        public string ClientSecret { get; set; } = string.Empty;

        // Empty resource can be used to create new connection to Jira Server
        [IgnoreDataMember]
        public static JiraResource Empty => new JiraResource();
    }

    public static class JiraResourceUtilities
    {
        /// <summary>
        /// Keeps host, path and port, lowercased and escaped, and drops scheme, user info, query
        /// and fragment. StrongPort includes the default port, so a URL with or without an explicit
        /// default port gives the same id. The result is the UTF-8 bytes in URL-safe Base64, and a
        /// relative or malformed URL makes the Uri constructor throw.
        /// </summary>
        public static string BuildOnPremisesId(string siteUri)
        {
            // normalize the site URL 
            var jiraBaseUrl = new Uri(siteUri);

            var cleanedSource = jiraBaseUrl.GetComponents(
                    UriComponents.Host | UriComponents.Path | UriComponents.StrongPort,
                    UriFormat.UriEscaped).ToLower();

            // encode the normalized site URL as UTF8 in URL-safe Base64
            cleanedSource = IO.Utilities.Converters.Base64.ToRFC4648Section5(Encoding.UTF8.GetBytes(cleanedSource));

            return cleanedSource;
        }
    }
}
