/*
 * Central strings for the cloud API: endpoint paths resolved against the api/v1/ base, JSON keys
 * that must match the server's exactly, the token header name and media types. Changing a key here
 * changes both the attribute-driven serialization of the model classes and the manual JObject
 * lookups in the service and the manager.
 */
namespace Elnerex.Cloud
{
    internal static class Constants
    {
        // Endpoints
        internal const string EndpointApi = "api";
        /// <summary>
        /// The endpoints have no leading slash. With one, Uri resolution would start from the host
        /// root and skip api/v1/.
        /// </summary>
        internal const string EndPointNewToken = "newtoken";
        internal const string EndPointMe = "me";
        internal const string EndPointStatus = "status";
        internal const string EndPointLogout = "logout";
        internal const string EndPointCapture = "capture";
        internal const string EndPointCollaborateUsers = "capture-share";
        internal const string EndPointCloudTeam = "capture-team";
        internal const string EndPointSubscriptionInfo = "subscription-verify";

        // Fields
        internal const string FieldIdToken = "id_token";
        internal const string FieldRefreshToken = "refresh_token";
        internal const string FieldSenders = "senders";
        internal const string FieldRecipients = "recipients";
        internal const string FieldId = "id";
        internal const string FieldName = "name";
        internal const string FieldStatus = "status";
        internal const string FieldRequestKey = "request_key";
        internal const string FieldEmail = "email";
        internal const string FieldUsername = "username";
        internal const string FieldUserId = "user_id";
        internal const string FieldType = "type";
        internal const string FieldSource = "source";
        internal const string FieldText = "text";
        internal const string FieldNote = "note";
        internal const string FieldLink = "link";
        internal const string FieldAttachment = "attachment";
        /// <summary>
        /// Read by CaptureItem.Created, which requires this key to be present in incoming capture
        /// JSON.
        /// </summary>
        internal const string FieldCreated = "created_at";
        internal const string FieldTeamId = "team_id";
        internal const string FieldOwnerUserId = "owner_user_id";
        internal const string FieldOwnerName = "owner_name";
        internal const string FieldOwnerEmail = "owner_email";
        internal const string FieldTeams = "teams";
        internal const string FieldEligible = "eligible";
        internal const string FieldProductVersion = "productVersion";
        internal const string ValueAccepted = "accepted";
        /// <summary>
        /// Sent under productVersion in the license eligibility query.
        /// </summary>
        internal const string ProductVersionSnapCollaboration = "SNAPCOLLABORATION";

        // Headers
        internal const string HeaderIdToken = "ID-Token";

        // Media types
        internal const string MediaTypeJson = "application/json";
        /// <summary>
        /// The part type for every plain text field in the capture multipart body.
        /// </summary>
        internal const string MediaTypeText = "text/html";
    }
}
