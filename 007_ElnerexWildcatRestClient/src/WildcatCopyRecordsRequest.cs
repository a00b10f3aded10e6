/*
 * Copies one or several records into a folder, optionally under new names. It fills the shared
 * RequestData with a "copy" operation and lets the base class send it, then turns the response
 * into a list of WildcatFile objects.
 */
using System.Collections.Generic;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    public class WildcatCopyRecordsRequest : WildcatMultiRecordRequest
    {
        #region constructor

        public WildcatCopyRecordsRequest(RestRequestCallback callback)
            : base(callback)
        {
        }
        #endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.CopyRecords; }
        }
        #endregion

        #region public methods

        public bool Execute(List<string> ids, List<string> newFileNames, string folderId)
        {
            // The ids and name lists are stored by reference, so a later resend serializes
            // whatever the lists hold at that time.
            this.RequestData = new MultiRecordRequestData("copy", folderId, ids, newFileNames);
            return this.Execute();
        }

        public bool Execute(string itemId, string newFileName, string folderId)
        {
            this.RequestData = new MultiRecordRequestData("copy", folderId, itemId, newFileName);
            return this.Execute();
        }
        #endregion

        #region internal methods

        internal override object DeserializeResponse(HttpResponseMessage httpResponseMessage)
        {
            // Each JSON file entry is wrapped in array order; an empty array gives an empty list.
            List<JsonFileData> jsonFiles = HttpResponseUtilities<List<JsonFileData>>.Deserialize(httpResponseMessage);
            List<WildcatFile> wildcatFiles = new List<WildcatFile>();
            foreach (JsonFileData file in jsonFiles)
            {
                wildcatFiles.Add(new WildcatFile(file));
            }
            return wildcatFiles;
        }
        #endregion
    }
}
