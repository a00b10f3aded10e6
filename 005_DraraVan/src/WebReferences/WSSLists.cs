// Web-reference proxy for SharePoint's Lists service (_vti_bin/Lists.asmx), in the shape "Add Web Reference"
// generates; it holds only the operations DraraVan calls.
using System;
using System.ComponentModel;
using System.Threading;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;

namespace DraraVan.WSSLists
{
    [WebServiceBinding(Name = "ListsSoap", Namespace = "http://schemas.microsoft.com/sharepoint/soap/")]
    public partial class Lists : SoapHttpClientProtocol
    {
        /// <summary>
        /// Built on the first GetListCollectionAsync call and reused for every later one on this
        /// proxy, so all such calls share one completion delegate.
        /// </summary>
        private SendOrPostCallback GetListCollectionOperationCompleted;
        private SendOrPostCallback GetListOperationCompleted;

        /// <summary>
        /// Raised once for each GetListCollectionAsync call when its reply, fault or cancellation
        /// arrives; if no handler is attached, the outcome is dropped, errors included.
        /// </summary>
        public event GetListCollectionCompletedEventHandler GetListCollectionCompleted;
        public event GetListCompletedEventHandler GetListCompleted;

        /// <summary>
        /// Wrapped with Literal means the request body is one element named GetListCollection in
        /// the request namespace, with each argument as a child element; here there are none.
        /// </summary>
        [SoapDocumentMethod("http://schemas.microsoft.com/sharepoint/soap/GetListCollection", RequestNamespace = "http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace = "http://schemas.microsoft.com/sharepoint/soap/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public XmlNode GetListCollection()
        {
            // Invoke looks up this method's SOAP settings by the name string, so the string must
            // stay equal to the method's own name; a server fault is thrown as a SoapException and
            // nothing is returned.
            object[] results = this.Invoke("GetListCollection", new object[0]);
            // Element 0 of the results is the operation's return value, handed back as raw XML for
            // the caller to read.
            return ((XmlNode)(results[0]));
        }

        public void GetListCollectionAsync(object userState)
        {
            if ((this.GetListCollectionOperationCompleted == null))
                this.GetListCollectionOperationCompleted = new SendOrPostCallback(this.OnGetListCollectionOperationCompleted);
            this.InvokeAsync("GetListCollection", new object[0], this.GetListCollectionOperationCompleted, userState);
        }

        /// <summary>
        /// InvokeAsync runs this through its AsyncOperation, so it runs on the synchronization
        /// context that was current when the call started.
        /// </summary>
        private void OnGetListCollectionOperationCompleted(object arg)
        {
            if ((this.GetListCollectionCompleted != null))
            {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                this.GetListCollectionCompleted(this, new GetListCollectionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        [SoapDocumentMethod("http://schemas.microsoft.com/sharepoint/soap/GetList", RequestNamespace = "http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace = "http://schemas.microsoft.com/sharepoint/soap/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public XmlNode GetList(string listName)
        {
            // listName is sent as the single child element of the GetList request.
            object[] results = this.Invoke("GetList", new object[] { listName });
            return ((XmlNode)(results[0]));
        }

        /// <summary>
        /// userState comes back unchanged as UserState in the event args, which lets a caller match
        /// each reply to one of several GetListAsync calls in flight.
        /// </summary>
        public void GetListAsync(string listName, object userState)
        {
            if ((this.GetListOperationCompleted == null))
                this.GetListOperationCompleted = new SendOrPostCallback(this.OnGetListOperationCompleted);
            this.InvokeAsync("GetList", new object[] { listName }, this.GetListOperationCompleted, userState);
        }

        private void OnGetListOperationCompleted(object arg)
        {
            if ((this.GetListCompleted != null))
            {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                this.GetListCompleted(this, new GetListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
    }

    public delegate void GetListCollectionCompletedEventHandler(object sender, GetListCollectionCompletedEventArgs e);

    public partial class GetListCollectionCompletedEventArgs : XmlNodeCompletedEventArgs
    {
        /// <summary>
        /// Internal, so only this proxy's completion handlers create these; the four values are
        /// copied straight from the InvokeCompletedEventArgs that InvokeAsync hands over.
        /// </summary>
        internal GetListCollectionCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState)
        {
        }
    }

    public delegate void GetListCompletedEventHandler(object sender, GetListCompletedEventArgs e);

    public partial class GetListCompletedEventArgs : XmlNodeCompletedEventArgs
    {
        internal GetListCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState)
        {
        }
    }
}
