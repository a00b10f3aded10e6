// Stand-in for Auth0.Windows (the Auth0 sign-in library for Windows desktop programs), which is not
// served. Its sign-in runs in an embedded browser whose cache keeps the session; no such browser runs
// here (sign-in is a plain stand-in that hands out tokens), so there is no cached session to clear.
namespace Auth0.Windows
{
    public static class WebBrowserHelpers
    {
        /// <summary>Forgets the sign-in browser's cached session.</summary>
        public static void ClearCache()
        {
        }
    }
}
