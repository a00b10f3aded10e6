/*
 * Fetches the signed-in user's profile as JSON from the configured userinfo endpoint, with the
 * access token in the query string, and clears the web browser cache on logout. A failed send or a
 * non-success status is logged and rethrown, so the returned task faults.
 */
using System.Net.Http;
using System.Threading.Tasks;
using Auth0.Windows;
using Elnerex.IO.Log;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.InnovationCloud
{
    public class Auth0Client
    {
        public Auth0Client()
        {
         
        }

        public Task<JObject> GetUserInfo(string accessToken)
        {
            HttpClient client = new HttpClient();
            // The sign-in provider's address comes from the settings (Auth0Url).
            string url = string.Format("{0}/userinfo?access_token={1}", Properties.Settings.Default.Auth0Url.TrimEnd('/'), accessToken);

            // ContinueWith yields a task of a task, because reading the body is itself
            // asynchronous; Unwrap below makes one task that finishes when the JSON is read.
            Task<Task<JObject>> task = client.GetAsync(url).ContinueWith(userInfoTask =>
            {
                try
                {
                    HttpResponseMessage response = userInfoTask.Result;
                    response.EnsureSuccessStatusCode();
                    return response.Content.ReadAsJObjectAsync();
                }
                catch (System.Exception ex)
                {
                    ClientLogManager.LogExceptionAsError(ex, "REST", $"{nameof(Auth0Client)}.{nameof(GetUserInfo)}");
                    throw ex;
                }
            });

            return task.Unwrap();
        }

        public void Logout()
        {
            WebBrowserHelpers.ClearCache();
        }
    }
}
