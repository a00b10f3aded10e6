/*
 * Specializes the record list request for files. It supplies the record type name file and builds
 * each listed record as a file, while the parent folder id and the deleted-items flag pass to the
 * base unchanged.
 */
using Elnerex.Wildcat.RestClient.Extensions;
using Elnerex.Wildcat.RestClient.Framework;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.Wildcat
{
    public class WildcatGetFileListRequest : WildcatGetRecordListRequest<WildcatFile>
    {
        public WildcatGetFileListRequest(string parentFolderId, bool showDeleted = false, RestRequestCallbacks callbacks = null)
            : base(parentFolderId, showDeleted, callbacks)
        {
        }

        protected override WildcatFile CreateRecord(JObject jObject)
        {
            return new WildcatFile(jObject);
        }

        protected override string RecordType
        {
            get { return "file"; }
        }
    }
}
