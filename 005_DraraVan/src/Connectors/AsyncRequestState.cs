using System;
using System.ComponentModel;
using System.Net;

using Dimensions = DraraVan.Utilities.Size;

namespace DraraVan.Connectors
{
    /// <summary>
    /// Carries a plain web request through its asynchronous answer, together with what the answer tells about
    /// the browser sign-in (its page, return address and window size).
    /// </summary>
    public class AsyncRequestState
    {
        public AsyncRequestState(HttpWebRequest request, object state)
        {
            Request = request;
            State = state;
        }

        public HttpWebRequest Request { get; }
        public object State { get; }
        public AsyncOperation ExtendedOperation { get; set; }
        public Uri AuthorizeUri { get; set; }
        public Uri AuthorizeReturnUri { get; set; }
        public Dimensions Dimensions { get; set; }
    }
}
