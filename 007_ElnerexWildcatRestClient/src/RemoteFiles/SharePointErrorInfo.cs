/*
 * Wraps an error object as a standard-type IRemoteErrorInfo whose code and description are the
 * same text.
 */
using System;
using Elnerex.Wildcat.RestClient.Properties;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class SharePointErrorInfo : IRemoteErrorInfo
    {
        public SharePointErrorInfo(object code)
        {
            Init(code);
        }

        public virtual EmjErrorType Type { get; protected set; }
        public virtual string Code { get; protected set; }
        public virtual string Description { get; protected set; }
       
        /// <summary>
        /// Protected, so derived types can call it too. Description is a copy of Code.
        /// </summary>
        protected void Init(object code)
        {
            this.Type = EmjErrorType.StandardError;
            this.Code = GetErrorCodeName(code);
            this.Description = this.Code;
        }
        
        /// <summary>
        /// An Exception contributes its Message, and any other object its ToString() text. A null
        /// argument is not an Exception, so it reaches ToString() and throws
        /// NullReferenceException.
        /// </summary>
        protected static string GetErrorCodeName(object exception)
        {
            string errorCode = string.Empty;

            if (exception is Exception)
            {
                Exception internalException = (Exception)exception;

                errorCode = internalException.Message;
            }
            else
            {
                errorCode = exception.ToString();
            }

            return errorCode;
        }
    }
}
