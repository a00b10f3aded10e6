namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// These methods are available on the WildcatClient and are to be implmented by the class instantiating the WildcatClient.  These methods provide a means of notification for the WildcatClient.
    /// </summary>
    public interface IWildcatClientNotifications
    {
        /// <summary>
        /// Called with the new session id after authentication succeeds.
        /// </summary>
        void OnAuthenticated(string sessionId);
        void OnFailedToReauthenticate();
        void OnReconnecting();
    }
}
