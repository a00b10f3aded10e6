/*
 * Holds the outcome of a delete, undelete or destroy request as two lists of item ids, read from
 * the reply's successfulItems and failedItems arrays. A caller can check which ids ended in each
 * list.
 */
using System.Collections.Generic;
using Elnerex.Wildcat.RestClient.Extensions;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public class DeleteWildcatRecordsResults
    {
        internal DeleteWildcatRecordsResults(JObject jObject)
        {
            SuccessfulItems = jObject.JTokensToList<string>("successfulItems");
            FailedItems = jObject.JTokensToList<string>("failedItems");
        }

        public List<string> SuccessfulItems { get; private set; }
        public List<string> FailedItems { get; private set; }
    }
}
