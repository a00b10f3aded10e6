/*
 * Serializes any object to JSON with Json.NET and wraps it as request content for the REST calls.
 */
using System.Net.Http;
using System.Text;
using Newtonsoft.Json;
using Elnerex.Wildcat.RestClient;

namespace Elnerex.Wildcat.RestClient
{
    internal static class HttpContentUtilities
    {
        #region Public Methods
        
        public static HttpContent CreateJsonContent(object source, bool ignoreDefaults = false)
        {
            string jsonContent;
            // With ignoreDefaults, properties holding their type's default value are left out; for
            // example, an object with Name = null, Count = 0 and Id = "7" becomes {"Id":"7"}.
            if (ignoreDefaults)
            {
                JsonSerializerSettings settings = new JsonSerializerSettings();
                settings.DefaultValueHandling = DefaultValueHandling.Ignore;
                jsonContent = JsonConvert.SerializeObject(source, settings);
            }
            else
            {
                jsonContent = JsonConvert.SerializeObject(source);
            }
            // A new UTF8Encoding() writes no byte order mark. StringContent labels the body as
            // application/json with utf-8.
            return new StringContent(jsonContent, new UTF8Encoding(), "application/json");
        }
        
        #endregion
    }
}
