/*
 * Turns a failed Jira HTTP response into an HttpRequestException that also carries the error text
 * from the JSON body. A successful response comes back unchanged, so the call can be chained.
 * EnsureJiraSuccessStatusCodeAsync reads the body and picks its error part, formatting items with
 * FormatErrorObject. It then lets EnsureSuccessStatusCode throw and extends that message.
 */
using Elnerex.IO.Utilities;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Net.Http;
using System.Net.Mime;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    internal static class JiraHttpExtensions
    {
        #region Internal methods

        // Throws on a non-success status code, adding the error messages returned by Jira
        internal static async Task<HttpResponseMessage> EnsureJiraSuccessStatusCodeAsync(this HttpResponseMessage message)
        {
            if (!message.IsSuccessStatusCode)
            {
                string jsonError = string.Empty;
                // Any failure to read or parse the body is swallowed, leaving jsonError empty so
                // only the plain status error is thrown.
                try
                {
                    var joError = await message.Content.ReadAsJObjectAsync();
                    // Prefers errorMessages, then errors, and falls back to the whole object when
                    // both are missing or empty.
                    var jError = joError["errorMessages"];
                    if (jError == null || !jError.Any())
                    {
                        jError = joError["errors"];
                        if (jError == null || !jError.Any())
                        {
                            jError = joError;
                        }
                    }

                    if (jError != null)
                    {
                        if (jError is JArray jArray)
                        {
                            var jErrorMessages = jArray.Select(j => FormatErrorObject(j)).ToList();
                            jsonError = string.Join("\n", jErrorMessages);
                        }
                        else
                        {
                            jsonError = FormatErrorObject(jError);
                        }
                    }
                }
                catch
                {
                }

                try
                {
                    // A single-line error text fills a missing reason phrase instead, so it shows
                    // once in the standard message rather than being appended as well.
                    if (string.IsNullOrEmpty(message.ReasonPhrase) &&
                        !string.IsNullOrEmpty(jsonError) &&
                        !jsonError.Contains('\n') && !jsonError.Contains('\r'))
                    {
                        message.ReasonPhrase = jsonError;
                        jsonError = string.Empty;
                    }

                    message.EnsureSuccessStatusCode();
                }
                catch (Exception ex)
                {
                    if (string.IsNullOrEmpty(jsonError))
                    {
                        throw;
                    }

                    // Example: a body with errorMessages ["A","B"] yields the standard message
                    // followed by A and B, each on its own line.
                    throw new HttpRequestException(string.Join("\n", ex.Message, jsonError));
                }
            }

            return message;
        }

        #endregion

        #region Private methods

        private static string FormatErrorObject(JToken jError)
        {
            // For a token with children, takes its error_description member, else its error
            // member, else the token itself; a plain value is used as is.
            jError = jError.HasValues ?
                jError["error_description"] ?? jError["error"] ?? jError :
                jError;

            // A remaining container gives one line per non-null child; otherwise the token's own
            // text is returned.
            return jError.HasValues ? string.Join("\n", jError.Where(j => j != null).Select(j => j.ToString())) : jError.ToString();
        }

        #endregion
    }
}
