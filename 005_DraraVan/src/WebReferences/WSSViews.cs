// Web-reference proxy for SharePoint's Views service (_vti_bin/Views.asmx), in the shape "Add Web Reference"
// generates; it holds only the operations DraraVan calls.
using System;
using System.ComponentModel;
using System.Threading;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;

namespace DraraVan.WSSViews
{
    [WebServiceBinding(Name = "ViewsSoap", Namespace = "http://schemas.microsoft.com/sharepoint/soap/")]
    public partial class Views : SoapHttpClientProtocol
    {
        /// <summary>
        /// Created on the first GetViewCollectionAsync call and reused afterwards.
        /// </summary>
        private SendOrPostCallback GetViewCollectionOperationCompleted;

        /// <summary>
        /// Raised once per GetViewCollectionAsync call; if no handler is attached, its reply or
        /// error is dropped.
        /// </summary>
        public event GetViewCollectionCompletedEventHandler GetViewCollectionCompleted;

        /// <summary>
        /// Wrapped with Literal: the body is a GetViewCollection element holding listName as its
        /// one child.
        /// </summary>
        [SoapDocumentMethod("http://schemas.microsoft.com/sharepoint/soap/GetViewCollection", RequestNamespace = "http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace = "http://schemas.microsoft.com/sharepoint/soap/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public XmlNode GetViewCollection(string listName)
        {
            // The string must equal this method's name for Invoke to find the SOAP settings; a
            // fault is thrown as a SoapException.
            object[] results = this.Invoke("GetViewCollection", new object[] { listName });
            return ((XmlNode)(results[0]));
        }

        /// <summary>
        /// userState is handed back as UserState so that replies for different lists can be told
        /// apart.
        /// </summary>
        public void GetViewCollectionAsync(string listName, object userState)
        {
            if ((this.GetViewCollectionOperationCompleted == null))
                this.GetViewCollectionOperationCompleted = new SendOrPostCallback(this.OnGetViewCollectionOperationCompleted);
            this.InvokeAsync("GetViewCollection", new object[] { listName }, this.GetViewCollectionOperationCompleted, userState);
        }

        /// <summary>
        /// Runs on the synchronization context that was current when GetViewCollectionAsync was
        /// called.
        /// </summary>
        private void OnGetViewCollectionOperationCompleted(object arg)
        {
            if ((this.GetViewCollectionCompleted != null))
            {
                // Error and Cancelled travel with Results, so a handler checks them first.
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                this.GetViewCollectionCompleted(this, new GetViewCollectionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
    }

    public delegate void GetViewCollectionCompletedEventHandler(object sender, GetViewCollectionCompletedEventArgs e);

    public partial class GetViewCollectionCompletedEventArgs : XmlNodeCompletedEventArgs
    {
        /// <summary>
        /// Internal; the values come straight from InvokeCompletedEventArgs.
        /// </summary>
        internal GetViewCollectionCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState)
        {
        }
    }
}
