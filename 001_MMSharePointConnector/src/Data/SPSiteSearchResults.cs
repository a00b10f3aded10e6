using System.Collections.Generic;
using O365Comm.Connectors;

namespace MMSharePointConnector.Data
{
    /// <summary>
    /// Defines a single row of search results data from a search on a site.
    /// </summary>
    public class SPSiteSearchResults
    {
        /// <summary>
        /// Not marked Serializable, so a SharePointContext built from it keeps only the copied
        /// strings.
        /// </summary>
        private Site _spSite;
        private List<QueryResultItem> _results;

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="spSite">The site on which the search was issued.</param>
        /// <param name="results">Result items from the search.</param>
        public SPSiteSearchResults(Site spSite, List<QueryResultItem> results)
        {
            _spSite = spSite;
            _results = results;
        }

        public Site SPSite
        {
            get { return _spSite; }
            set { _spSite = value; }
        }


        public List<QueryResultItem> Results
        {
            get { return _results; }
            set { _results = value; }
        }
    }
}
