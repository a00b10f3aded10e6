// Stand-in for O365Comm (the SharePoint client library 001 calls): what every SharePoint object shares.
using System;

namespace O365Comm.Connectors
{
    /// <summary>What the caller hands to every connector to follow its activity.</summary>
    public interface IActivityReporter
    {
        void ReportActivity(string message);
        void ReportError(string message);
    }

    /// <summary>Uri, names, the container it belongs to, and the outcome of its last call.</summary>
    public class BaseConnector
    {
        public enum LoginTypes
        {
            WindowsAuthentication,
            SharePointForms,
            Claims
        }

        protected BaseConnector(IActivityReporter activityReporter, Uri uri)
        {
            ActivityReporter = activityReporter;
            Uri = uri;
        }

        public IActivityReporter ActivityReporter { get; set; }
        public virtual Uri Uri { get; protected set; }
        public string ID { get; protected set; } = string.Empty;
        public virtual string DisplayName { get; protected set; } = string.Empty;
        public BaseConnector Container { get; protected set; }
        public DateTime CreatedOn { get; protected set; } = DateTime.Now;
        public bool Success { get; protected set; } = true;
        public bool Cancelled { get; protected set; }
        public string Message { get; protected set; } = string.Empty;
        public Exception LastException { get; set; }

        /// <summary>The name of the server the object lives on, for the top container of a chain.</summary>
        public string DynamicContainerDisplayName
        {
            get { return Uri?.Host ?? DisplayName; }
        }

        protected void Report(string message)
        {
            ActivityReporter?.ReportActivity(message);
        }

        /// <summary>Records the outcome of a call: success clears the message, a failure keeps its exception.</summary>
        protected bool Done(Exception failure)
        {
            Success = failure == null;
            LastException = failure;
            Message = failure?.Message ?? string.Empty;
            if (failure != null)
                ActivityReporter?.ReportError(GetType().Name + " " + DisplayName + ": " + failure.Message);
            return Success;
        }
    }
}
