/*
 * Base for requests whose response is a JSON array of files. It deserializes the array and wraps
 * each entry as a WildcatFile, leaving URL building and sending to subclasses.
 */
using Microsoft.Http;
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Wildcat Rest API Access
    /// </summary>
    public abstract class WildcatFileListRequest : WildcatRequest
    {
		#region constructor

        protected WildcatFileListRequest(RestRequestCallback callback)
            : base(callback)
        {
        }
		#endregion

        #region internal methods

        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            List<JsonFileData> jsonFiles = HttpResponseUtilities<List<JsonFileData>>.Deserialize(httpResponseMessage);
            List<WildcatFile> files = new List<WildcatFile>();
            // Output follows the JSON array order. A JSON null in place of an array makes this
            // loop throw NullReferenceException.
            foreach (JsonFileData jsonFile in jsonFiles)
            {
                files.Add(new WildcatFile(jsonFile));
            }
            return files;
        }
        #endregion
    }
}
