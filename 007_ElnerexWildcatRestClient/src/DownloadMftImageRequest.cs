/*
 * Downloads an image for an item to the file path given at construction, building the URL either
 * from a named image type or from a requested width and height. Each Execute overload records its
 * arguments in fields before passing the URL to the base Execute(string), so ResendInternal can
 * rebuild the same request.
 */
using Elnerex.MindManager.Wisdom;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    /// <summary>
    /// Wildcat Rest API Access
    /// </summary>
    public class DownloadMftImageRequest : DownloadMftItemRequest
    {
        #region fields

        /// <summary>
        /// Arguments of the most recent Execute call, read only by ResendInternal; width and height
        /// are set only by the sized overload.
        /// </summary>
        private string _itemRef;
        private string _imageType;
        private int _width;
        private int _height;
        #endregion

        #region constructor
        public DownloadMftImageRequest(RestRequestCallback callback, string filePath)
            : base(callback, filePath)
        {
        }
        #endregion

        #region properties

        public override RestRequestType RequestType
        {
            get { return RestRequestType.DownloadMftImage; }
        }
        
        #endregion

        #region public methods

        public bool Execute(string itemRef, string imageType)
        {
            _itemRef = itemRef;
            _imageType = imageType;
            string url = MftRequestsUrls.GetImageUrl(itemRef, imageType);
            return Execute(url);
        }

        public bool Execute(string itemRef, int width, int height)
        {
            _itemRef = itemRef;
            // "dynamic" marks the sized form so ResendInternal can tell the two overloads apart.
            // For example, Execute("r", 200, 100) stores 200 and 100, and a resend calls this
            // overload again with them.
            _imageType = "dynamic";
            _width = width;
            _height = height;
            string url = MftRequestsUrls.GetDynamicImageUrl(itemRef, width, height);
            return Execute(url);
        }

        #endregion

        #region internal methods

        internal override bool ResendInternal()
        {
            if (_imageType == "dynamic")
            {
                return Execute(_itemRef, _width, _height);
            }
            else
            {
                return Execute(_itemRef, _imageType);
            }
        }

        #endregion
    }
}
