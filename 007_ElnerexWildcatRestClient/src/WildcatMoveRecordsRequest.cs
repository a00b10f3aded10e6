/*
 * Moves one or several records into a folder, optionally renaming them, by filling RequestData
 * with a "move" operation. Sending is done by the base PUT sender, whose ResendInternal sends the
 * same RequestData again. Unlike the copy request, this class keeps the base response handling.
 */
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
    public class WildcatMoveRecordsRequest : WildcatMultiRecordRequest
    {
        #region constructor

        public WildcatMoveRecordsRequest(RestRequestCallback callback)
            : base(callback)
        {
        }
        #endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.MoveRecords; }
        }
        #endregion

        #region public methods

        public bool Execute(List<string> ids, List<string> newItemNames, string folderId)
        {
            this.RequestData = new MultiRecordRequestData("move", folderId, ids, newItemNames);
            return this.Execute();
        }

        public bool Execute(string itemId, string newItemName, string folderId)
        {
            this.RequestData = new MultiRecordRequestData("move", folderId, itemId, newItemName);
            return this.Execute();
        }
        #endregion
    }
}
