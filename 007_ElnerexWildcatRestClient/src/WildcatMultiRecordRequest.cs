/*
 * Base for copy and move operations that PUT a single JSON object to the records base path. The
 * object names the operation, the target folder, the ids and any new names. A subclass sets
 * RequestData and calls Execute, and ResendInternal serializes that same RequestData again, so
 * subclasses store nothing of their own for a resend.
 */
using System.Collections.Generic;
using Microsoft.Http;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Wildcat Rest API Access
    /// </summary>
    public abstract class WildcatMultiRecordRequest : WildcatRequest
    {
        #region constructor

        protected WildcatMultiRecordRequest(RestRequestCallback callback)
            : base(callback)
        {
        }
        #endregion

        #region properties

        /// <summary>
        /// Must be set before Execute, because CreateJsonString throws on null.
        /// </summary>
        protected internal MultiRecordRequestData RequestData { get; set; }

        #endregion

        #region protected methods

        protected bool Execute()
        {
            string requestDataString = JsonUtilities.CreateJsonString(RequestData);
            HttpContent content = HttpContent.Create(requestDataString, wwwFormUrlencodedContentTypeString);
            return SendPutRequest(RecordRequestsUrls.BasePath, content);
        }
        #endregion

        #region internal methods

        internal override bool ResendInternal()
        {
            return Execute();
        }
        #endregion

		#region internal classes

        [DataContract]
        protected internal class MultiRecordRequestData
        {
            /// <summary>
            /// The JSON keys come from the Name values, so the body carries operation, parentId,
            /// ids and newFileNames instead of the field names.
            /// </summary>
            [DataMember(Name="operation")]
            protected string _operation;
            
            [DataMember(Name="parentId")]
            protected string _folderId;
            
            [DataMember(Name = "ids")]
            protected List<string> _ids;

            /// <summary>
            /// With EmitDefaultValue false, the newFileNames key is left out when the list is null;
            /// only the list constructor can produce that case.
            /// </summary>
            [DataMember(Name = "newFileNames", EmitDefaultValue = false)]
            private List<string> _newItemNames;
            
            public MultiRecordRequestData(string operation, string folderId, List<string> ids, List<string> newItemNames)
            {
                _operation = operation;
                _folderId = folderId;
                _ids = ids;
                _newItemNames = newItemNames;
            }

            /// <summary>
            /// Always builds one-element lists. A null newItemName therefore yields a newFileNames
            /// value holding a single null.
            /// </summary>
            public MultiRecordRequestData(string operation, string folderId, string itemId, string newItemName)
            {
                _operation = operation;
                _folderId = folderId;
                _ids = new List<string>();
                _ids.Add(itemId);
                _newItemNames = new List<string>();
                _newItemNames.Add(newItemName);
            }
        }
		#endregion
    }
}
