// Web-reference proxy for SharePoint's UserGroup service (_vti_bin/UserGroup.asmx), in the shape "Add Web Reference"
// generates; it holds only the operations DraraVan calls.
using System;
using System.ComponentModel;
using System.Threading;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;

namespace DraraVan.WSSUserGroup
{
    [WebServiceBinding(Name = "UserGroupSoap", Namespace = "http://schemas.microsoft.com/sharepoint/soap/directory/")]
    public partial class UserGroup : SoapHttpClientProtocol
    {
        /// <summary>
        /// One completion callback per operation, each created on the first Async call of that
        /// operation and then kept; because the four fields are separate, calls of different
        /// operations can be in flight at the same time.
        /// </summary>
        private SendOrPostCallback GetUserLoginFromEmailOperationCompleted;
        private SendOrPostCallback GetAllUserCollectionFromWebOperationCompleted;
        private SendOrPostCallback GetUserCollectionFromSiteOperationCompleted;
        private SendOrPostCallback GetGroupCollectionFromWebOperationCompleted;

        /// <summary>
        /// Handlers get the reply of each GetUserLoginFromEmailAsync call, on the context where
        /// that call was started.
        /// </summary>
        public event GetUserLoginFromEmailCompletedEventHandler GetUserLoginFromEmailCompleted;
        public event GetAllUserCollectionFromWebCompletedEventHandler GetAllUserCollectionFromWebCompleted;
        public event GetUserCollectionFromSiteCompletedEventHandler GetUserCollectionFromSiteCompleted;
        public event GetGroupCollectionFromWebCompletedEventHandler GetGroupCollectionFromWebCompleted;

        /// <summary>
        /// All four operations here use the directory namespace of this binding, not the one Lists
        /// and Views use; the request element and its parameters are written in that namespace.
        /// </summary>
        [SoapDocumentMethod("http://schemas.microsoft.com/sharepoint/soap/directory/GetUserLoginFromEmail", RequestNamespace = "http://schemas.microsoft.com/sharepoint/soap/directory/", ResponseNamespace = "http://schemas.microsoft.com/sharepoint/soap/directory/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public XmlNode GetUserLoginFromEmail(XmlNode emailXml)
        {
            // emailXml is an XmlNode, so the serializer writes it as literal XML inside the
            // parameter element; the caller builds that element and what it holds.
            object[] results = this.Invoke("GetUserLoginFromEmail", new object[] { emailXml });
            // The reply comes back as unparsed XML; on a SOAP fault Invoke throws instead, so this
            // line is not reached.
            return ((XmlNode)(results[0]));
        }

        public void GetUserLoginFromEmailAsync(XmlNode emailXml, object userState)
        {
            if ((this.GetUserLoginFromEmailOperationCompleted == null))
                this.GetUserLoginFromEmailOperationCompleted = new SendOrPostCallback(this.OnGetUserLoginFromEmailOperationCompleted);
            // The argument array must hold the parameters in the order of this method's signature,
            // here the one emailXml node.
            this.InvokeAsync("GetUserLoginFromEmail", new object[] { emailXml }, this.GetUserLoginFromEmailOperationCompleted, userState);
        }

        /// <summary>
        /// If nobody has subscribed, the finished call is ignored, so an error from an asynchronous
        /// call is then never seen.
        /// </summary>
        private void OnGetUserLoginFromEmailOperationCompleted(object arg)
        {
            if ((this.GetUserLoginFromEmailCompleted != null))
            {
                // InvokeAsync always posts an InvokeCompletedEventArgs here; its Error and
                // Cancelled are passed on with Results so a handler can check them before reading
                // a reply.
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                this.GetUserLoginFromEmailCompleted(this, new GetUserLoginFromEmailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <summary>
        /// This operation takes no arguments, so the request body is an empty wrapper element.
        /// </summary>
        [SoapDocumentMethod("http://schemas.microsoft.com/sharepoint/soap/directory/GetAllUserCollectionFromWeb", RequestNamespace = "http://schemas.microsoft.com/sharepoint/soap/directory/", ResponseNamespace = "http://schemas.microsoft.com/sharepoint/soap/directory/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public XmlNode GetAllUserCollectionFromWeb()
        {
            // The empty array matches the empty parameter list; adding a parameter to the
            // signature means adding it here in the same position.
            object[] results = this.Invoke("GetAllUserCollectionFromWeb", new object[0]);
            return ((XmlNode)(results[0]));
        }

        /// <summary>
        /// userState returns unchanged as UserState in the event args and is the only link between
        /// this call and its reply.
        /// </summary>
        public void GetAllUserCollectionFromWebAsync(object userState)
        {
            if ((this.GetAllUserCollectionFromWebOperationCompleted == null))
                this.GetAllUserCollectionFromWebOperationCompleted = new SendOrPostCallback(this.OnGetAllUserCollectionFromWebOperationCompleted);
            this.InvokeAsync("GetAllUserCollectionFromWeb", new object[0], this.GetAllUserCollectionFromWebOperationCompleted, userState);
        }

        /// <summary>
        /// Same pattern as the other completion handlers: without a subscriber the result is
        /// discarded.
        /// </summary>
        private void OnGetAllUserCollectionFromWebOperationCompleted(object arg)
        {
            if ((this.GetAllUserCollectionFromWebCompleted != null))
            {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                this.GetAllUserCollectionFromWebCompleted(this, new GetAllUserCollectionFromWebCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <summary>
        /// Also parameterless; only the action URI and the operation name distinguish this request
        /// from GetAllUserCollectionFromWeb.
        /// </summary>
        [SoapDocumentMethod("http://schemas.microsoft.com/sharepoint/soap/directory/GetUserCollectionFromSite", RequestNamespace = "http://schemas.microsoft.com/sharepoint/soap/directory/", ResponseNamespace = "http://schemas.microsoft.com/sharepoint/soap/directory/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public XmlNode GetUserCollectionFromSite()
        {
            // The string is matched against this method's name to find the SOAP settings above.
            object[] results = this.Invoke("GetUserCollectionFromSite", new object[0]);
            return ((XmlNode)(results[0]));
        }

        /// <summary>
        /// Several calls may run at once; each raises its own GetUserCollectionFromSiteCompleted
        /// with the userState it was given.
        /// </summary>
        public void GetUserCollectionFromSiteAsync(object userState)
        {
            if ((this.GetUserCollectionFromSiteOperationCompleted == null))
                this.GetUserCollectionFromSiteOperationCompleted = new SendOrPostCallback(this.OnGetUserCollectionFromSiteOperationCompleted);
            this.InvokeAsync("GetUserCollectionFromSite", new object[0], this.GetUserCollectionFromSiteOperationCompleted, userState);
        }

        private void OnGetUserCollectionFromSiteOperationCompleted(object arg)
        {
            if ((this.GetUserCollectionFromSiteCompleted != null))
            {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                this.GetUserCollectionFromSiteCompleted(this, new GetUserCollectionFromSiteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <summary>
        /// Parameterless request in the directory namespace; the reply is returned as raw XML.
        /// </summary>
        [SoapDocumentMethod("http://schemas.microsoft.com/sharepoint/soap/directory/GetGroupCollectionFromWeb", RequestNamespace = "http://schemas.microsoft.com/sharepoint/soap/directory/", ResponseNamespace = "http://schemas.microsoft.com/sharepoint/soap/directory/", Use = System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public XmlNode GetGroupCollectionFromWeb()
        {
            // A fault from the server is thrown here as a SoapException rather than returned.
            object[] results = this.Invoke("GetGroupCollectionFromWeb", new object[0]);
            return ((XmlNode)(results[0]));
        }

        /// <summary>
        /// The callback field is filled once and shared by all later calls of this operation.
        /// </summary>
        public void GetGroupCollectionFromWebAsync(object userState)
        {
            if ((this.GetGroupCollectionFromWebOperationCompleted == null))
                this.GetGroupCollectionFromWebOperationCompleted = new SendOrPostCallback(this.OnGetGroupCollectionFromWebOperationCompleted);
            this.InvokeAsync("GetGroupCollectionFromWeb", new object[0], this.GetGroupCollectionFromWebOperationCompleted, userState);
        }

        /// <summary>
        /// Runs on the context captured when GetGroupCollectionFromWebAsync was called.
        /// </summary>
        private void OnGetGroupCollectionFromWebOperationCompleted(object arg)
        {
            if ((this.GetGroupCollectionFromWebCompleted != null))
            {
                InvokeCompletedEventArgs invokeArgs = ((InvokeCompletedEventArgs)(arg));
                this.GetGroupCollectionFromWebCompleted(this, new GetGroupCollectionFromWebCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
    }

    /// <summary>
    /// Sender is the UserGroup proxy that made the call; e carries the reply or the error, the
    /// cancelled flag and the userState.
    /// </summary>
    public delegate void GetUserLoginFromEmailCompletedEventHandler(object sender, GetUserLoginFromEmailCompletedEventArgs e);

    public partial class GetUserLoginFromEmailCompletedEventArgs : XmlNodeCompletedEventArgs
    {
        /// <summary>
        /// Internal, so only this proxy creates it; the arguments pass straight to the base
        /// constructor.
        /// </summary>
        internal GetUserLoginFromEmailCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState)
        {
        }
    }

    /// <summary>
    /// Handler type of GetAllUserCollectionFromWebCompleted; sender is the proxy instance.
    /// </summary>
    public delegate void GetAllUserCollectionFromWebCompletedEventHandler(object sender, GetAllUserCollectionFromWebCompletedEventArgs e);

    public partial class GetAllUserCollectionFromWebCompletedEventArgs : XmlNodeCompletedEventArgs
    {
        /// <summary>
        /// Built only by OnGetAllUserCollectionFromWebOperationCompleted from the values of
        /// InvokeCompletedEventArgs.
        /// </summary>
        internal GetAllUserCollectionFromWebCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState)
        {
        }
    }

    /// <summary>
    /// Handler type of GetUserCollectionFromSiteCompleted.
    /// </summary>
    public delegate void GetUserCollectionFromSiteCompletedEventHandler(object sender, GetUserCollectionFromSiteCompletedEventArgs e);

    public partial class GetUserCollectionFromSiteCompletedEventArgs : XmlNodeCompletedEventArgs
    {
        /// <summary>
        /// Each of the four values comes unchanged from InvokeCompletedEventArgs.
        /// </summary>
        internal GetUserCollectionFromSiteCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState)
        {
        }
    }

    /// <summary>
    /// Handler type of GetGroupCollectionFromWebCompleted; sender is the proxy.
    /// </summary>
    public delegate void GetGroupCollectionFromWebCompletedEventHandler(object sender, GetGroupCollectionFromWebCompletedEventArgs e);

    public partial class GetGroupCollectionFromWebCompletedEventArgs : XmlNodeCompletedEventArgs
    {
        /// <summary>
        /// Constructed only in this proxy's completion handler for GetGroupCollectionFromWeb.
        /// </summary>
        internal GetGroupCollectionFromWebCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(results, exception, cancelled, userState)
        {
        }
    }
}
