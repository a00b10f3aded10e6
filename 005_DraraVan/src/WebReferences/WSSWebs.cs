// Web-reference proxy for SharePoint's Webs service (_vti_bin/Webs.asmx), in the shape "Add Web Reference"
// generates; it holds only the operations DraraVan calls.
using System;
using System.ComponentModel;
using System.Threading;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;

namespace DraraVan.WSSWebs
{
    [WebServiceBinding(Name = "WebsSoap", Namespace = "http://schemas.microsoft.com/sharepoint/soap/")]
    public partial class Webs : SoapHttpClientProtocol
    {
        /// <summary>
        /// Created by the first GetWebAsync call and reused by later ones, so every asynchronous
        /// GetWeb reports back through OnGetWebOperationCompleted.
        /// </summary>
        private SendOrPostCallback GetWebOperationCompleted;
        private SendOrPostCallback GetWebCollectionOperationCompleted;

        /// <summary>
        /// Raised once for each GetWebAsync call, whether the call succeeds, fails or is cancelled;
        /// if no handler is attached, the outcome is dropped.
        /// </summary>
        public event GetWebCompletedEventHandler GetWebCompleted;
        public event GetWebCollectionCompletedEventHandler GetWebCollectionCompleted;

        /// <summary>
        /// The SOAP action, both namespaces and the literal, wrapped style must match the service's
        /// binding, or the server rejects the call or the reply cannot be read back as an XmlNode.
        /// </summary>
        [SoapDocumentMethod("http://schemas.microsoft.com/sharepoint/soap/GetWeb", RequestNamespace = "http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace = "http://schemas.microsoft.com/sharepoint/soap/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public XmlNode GetWeb(string webUrl)
        {
            // Invoke finds this method's SoapDocumentMethod attribute by the name "GetWeb", so the
            // string must match the method name; the single return element comes back as
            // results[0].
            object[] results = this.Invoke("GetWeb", new object[] { webUrl });
            return ((XmlNode)(results[0]));
        }

        public void GetWebAsync(string webUrl, object userState)
        {
            if ((this.GetWebOperationCompleted == null))
                this.GetWebOperationCompleted = new SendOrPostCallback(this.OnGetWebOperationCompleted);
            // userState comes back unchanged as the completed event's UserState, which lets a
            // caller tell overlapping calls apart.
            this.InvokeAsync("GetWeb", new object[] { webUrl }, this.GetWebOperationCompleted, userState);
        }

        private void OnGetWebOperationCompleted(object arg)
        {
            // If no handler is attached, the results are never unpacked, so an error from the call
            // goes unreported.
            if ((this.GetWebCompleted != null))
            {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                // The event args hold the raw results; reading their Result property first throws
                // the stored error or cancellation, and only then casts results[0].
                this.GetWebCompleted(this, new GetWebCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        [SoapDocumentMethod("http://schemas.microsoft.com/sharepoint/soap/GetWebCollection", RequestNamespace = "http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace = "http://schemas.microsoft.com/sharepoint/soap/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public XmlNode GetWebCollection()
        {
            // GetWebCollection takes no parameters, so it sends an empty argument array.
            object[] results = this.Invoke("GetWebCollection", new object[0]);
            return ((XmlNode)(results[0]));
        }

        public void GetWebCollectionAsync(object userState)
        {
            // This follows the same lazy, reused callback as GetWebAsync.
            if ((this.GetWebCollectionOperationCompleted == null))
                this.GetWebCollectionOperationCompleted = new SendOrPostCallback(this.OnGetWebCollectionOperationCompleted);
            this.InvokeAsync("GetWebCollection", new object[0], this.GetWebCollectionOperationCompleted, userState);
        }

        private void OnGetWebCollectionOperationCompleted(object arg)
        {
            if ((this.GetWebCollectionCompleted != null))
            {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                this.GetWebCollectionCompleted(this, new GetWebCollectionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
    }

    public delegate void GetWebCompletedEventHandler(object sender, GetWebCompletedEventArgs e);

    public partial class GetWebCompletedEventArgs : XmlNodeCompletedEventArgs
    {
        /// <summary>
        /// The constructor is internal, so only the proxy's completion handler creates these args.
        /// </summary>
        internal GetWebCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState)
        {
        }
    }

    public delegate void GetWebCollectionCompletedEventHandler(object sender, GetWebCollectionCompletedEventArgs e);

    public partial class GetWebCollectionCompletedEventArgs : XmlNodeCompletedEventArgs
    {
        internal GetWebCollectionCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState)
        {
        }
    }
}
