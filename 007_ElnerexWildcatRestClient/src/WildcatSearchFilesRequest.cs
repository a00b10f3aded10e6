/*
 * Searches files within an account by GETting a URL built from the account id and the query text.
 * The file-list base class parses the matches into WildcatFile objects, and both arguments are
 * kept for ResendInternal.
 */
namespace Elnerex.Wildcat.RestClient
{
    public class WildcatSearchFilesRequest : WildcatFileListRequest
    {
        #region fields

        private string _accountRefId;
        private string _query;

        #endregion

        #region constructor

        public WildcatSearchFilesRequest(RestRequestCallback callback)
            : base(callback)
        {
        }

		#endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.SearchFiles; }
        }
        #endregion

        #region public methods

        public bool Execute(string accountRefId, string query)
        {
            _accountRefId = accountRefId;
            _query = query;
            // The query is passed on exactly as given; this class does no escaping of its own.
            string searchString = RecordRequestsUrls.SearchFilesUrl(accountRefId, query);
            return SendGetRequest(searchString);
        }

        #endregion

		#region internal methods

        internal override bool ResendInternal()
        {
            return Execute(_accountRefId, _query);
        }
		#endregion
    }
}
