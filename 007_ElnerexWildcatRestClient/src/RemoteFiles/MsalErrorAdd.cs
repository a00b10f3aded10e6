/*
 * Holds two string constants, access_denied and consent_required, for matching error codes.
 */
namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public static class MsalErrorAdd
    {
        public const string AccessDenied = "access_denied";
        public const string ConsentRequired = "consent_required";
    }
}
