// The completed-event arguments that the web-reference proxies' operations share: each operation
// answers one XmlNode.
using System;
using System.ComponentModel;
using System.Xml;

namespace DraraVan
{
    public abstract class XmlNodeCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        protected XmlNodeCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public XmlNode Result
        {
            get
            {
                this.RaiseExceptionIfNecessary();
                return ((XmlNode)(this.results[0]));
            }
        }
    }
}
