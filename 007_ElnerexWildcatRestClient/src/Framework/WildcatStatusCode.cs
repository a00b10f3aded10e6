namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Service codes that the server puts in the "status" field of a failed reply and that mean
    /// the session is lost or invalid, whatever the HTTP status.
    /// </summary>
    public enum WildcatStatusCode
    {
        InvalidAuthentication = 4000,
        AuthenticationInProcess = 4001,
        SessionIdInvalid = 10033,
        SessionTimedOut = 10054,
        MissingAppIdHeader = 30001,
        UnknownApp = 30005,
        CertExpired = 30007,
        MissingUserCertRole = 30008
    }
}
