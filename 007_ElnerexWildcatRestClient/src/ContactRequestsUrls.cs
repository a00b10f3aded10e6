/*
 * Supplies the contacts endpoint path, api/contacts, which takes no id or query and is returned as
 * the constant on every call.
 */
namespace Elnerex.Wildcat.RestClient
{
    internal static class ContactRequestsUrls
    {
        #region Private Members

        private const string _basePath = "api/contacts";

        #endregion // Private Members

        #region Public Properties

        public static string GetContactsUrl()
        {
            return _basePath;
        }

        #endregion // Public Properties
    }
}
