/*
 * Turns Microsoft Graph and MSAL failures, or bare code strings, into an IRemoteErrorInfo with a
 * type, a code name and a localized description. The constructor hands its argument to Init, which
 * tests it against a fixed, ordered list of Graph error codes and then MSAL-style snake_case
 * codes; the first match picks the description. IsTransientFault builds one of these objects and
 * reads its Type. FlattenException is separate: it walks an exception chain to the service or
 * sign-in error and rewrites it into a simpler exception for callers.
 */
using System;
using Microsoft.Graph;
using Microsoft.Graph.Models.ODataErrors;
using Elnerex.Wildcat.RestClient.Properties;
using Microsoft.Identity.Client;
using Microsoft.Kiota.Abstractions;
using Elnerex.Wildcat.RestClient.RemoteData.O365Int;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    /// <summary>
    /// This class converts a Microsoft.Graph Error code into a remote error info object
    /// </summary>
	public class OneDriveErrorInfo : IRemoteErrorInfo
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="OneDriveErrorInfo"/> class.
		/// </summary>
		/// <param name="code">The error code.</param>
		public OneDriveErrorInfo(object code)
		{
			// The argument may be an exception or a code string; Init sets all three properties,
			// so they are filled once construction finishes.
			Init(code);
		}
        
		/// <summary>
		/// Gets the error type.
		/// </summary>
		/// <value>The type.</value>
		public virtual EmjErrorType Type { get; protected set; }

		/// <summary>
		/// Gets the error code.
		/// </summary>
		/// <value>The code.</value>
		public virtual string Code { get; protected set; }

		/// <summary>
		/// Gets the description.
		/// </summary>
		/// <value>The description.</value>
		public virtual string Description { get; protected set; }

		/// <summary>
		/// Determines whether [is transient fault] [the specified error].
		/// </summary>
		/// <param name="e">This error to check</param>
		/// <returns>
		///   <c>true</c> if [is transient fault] [the specified code]; otherwise, <c>false</c>.
		/// </returns>
	    public static bool IsTransientFault(Exception e)
	    {
	        // The exception is classified as given, without FlattenException, so only the object
	        // passed in is tested, not its inner exceptions.
	        var errorInfo = new OneDriveErrorInfo(e);
            // Only ActivityLimitReached gives RateLimitError, and only ServiceNotAvailable or
            // "service_not_available" gives TemporaryError, so only those codes are treated as
            // transient.
            return errorInfo.Type == EmjErrorType.TemporaryError || errorInfo.Type == EmjErrorType.RateLimitError;
	    }

        /// <summary>
        /// Reduces the specified error to the service or sign-in error it wraps.
        /// </summary>
        /// <param name="e">This error to flatten</param>
        /// <returns>
        ///   The flattened exception.
        /// </returns>
	    public static Exception FlattenException(Exception e)
	    {
		    // If no ApiException or MsalException is found in the chain, the original exception is
		    // what gets converted below; a null input returns null.
		    var result = e;

		    while ( e != null )
		    {
			    // ODataError derives from ApiException, so a Graph error found anywhere in the
			    // chain stops the walk at the outermost match.
			    if ( e is ApiException || e is MsalException )
			    {
				    result = e;
				    break;
			    }

			    e = e.InnerException;
		    }

		    // ODataError must be tested before the MsalException and TimeoutException branches
		    // because it is the only one that can become a RemoteNameConflictException.
		    if ( result is ODataError )
		    {
			    var oe = (ODataError)result;

			    // A name conflict keeps the Graph error as inner exception; any other Graph error
			    // becomes a plain Exception whose message is just the service code, or null when
			    // Error is missing.
			    if ( oe.IsMatch( nameof( GraphErrorCode.NameAlreadyExists ) ) )
				    result = new RemoteNameConflictException( oe.Message, oe );
			    else
				    result = new Exception( oe.Error?.Code );
		    }
		    else
		    {
			    // The MSAL error code becomes the message, so Init can later match strings such as
			    // "access_denied" against it.
			    if ( result is MsalException )
				    result = new Exception( ( (MsalException)result ).ErrorCode );
			    else
			    {
				    // A timeout is only seen here when nothing in the chain was an ApiException or
				    // MsalException, because result otherwise holds that match; its message
				    // becomes the GraphErrorCode name Timeout, which Init maps to
				    // Resources.ErrorTimeout.
				    if ( result is TimeoutException )
					    result = new Exception( nameof( GraphErrorCode.Timeout ) );
			    }
		    }

		    return result;
	    }

		/// <summary>
		/// Initializes the specified wrapper.
		/// </summary>
		/// <param name="code">The wrapper.</param>
		private void Init(object code)
		{
			// These defaults survive for null or empty input: type StandardError and an empty
			// description.
			var errorType = EmjErrorType.StandardError;
			var errorDescription = string.Empty;

			try
			{
				// Strings must be non-empty and other objects non-null; either case enters the
				// matching chain.
				if (code is string ? !string.IsNullOrEmpty(code as string) : code != null)
				{
					// Branches are checked in order and the first match wins, so a code listed in
					// two branches takes the earlier description.
					if (IsExceptionMatch(code, GraphErrorCode.AccessDenied) ||
						IsExceptionMatch(code, GraphErrorCode.AuthenticationChallengeRequired))
					{
						errorDescription = Resources.ErrorAcessDenied;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.ActivityLimitReached))
					{
						errorDescription = Resources.ErrorActivityLimitReached;
						errorType = EmjErrorType.RateLimitError;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.AuthenticationCancelled))
					{
						errorDescription = Resources.ErrorAuthenticationCancelled;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.AuthenticationFailure))
					{
						errorDescription = Resources.ErrorAuthenticationFailure;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.ChildItemCountExceeded) ||
						IsExceptionMatch(code, GraphErrorCode.MaxDocumentCountExceeded) ||
						IsExceptionMatch(code, GraphErrorCode.MaxFolderCountExceeded) ||
						IsExceptionMatch(code, GraphErrorCode.MaxItemCountExceeded) ||
						IsExceptionMatch(code, GraphErrorCode.TotalAffectedItemCountExceeded))
					{
						errorDescription = Resources.ErrorMaxItemCountExceeded;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.GeneralException))
					{
						errorDescription = Resources.ErrorGeneralException;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.InvalidAcceptType) ||
						IsExceptionMatch(code, GraphErrorCode.InvalidParameterFormat) ||
						IsExceptionMatch(code, GraphErrorCode.InvalidQueryOption) ||
						IsExceptionMatch(code, GraphErrorCode.InvalidRange) ||
						IsExceptionMatch(code, GraphErrorCode.InvalidRequest) ||
						IsExceptionMatch(code, GraphErrorCode.InvalidStartIndex))
					{
						errorDescription = Resources.ErrorInvalidRequest;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.InvalidPath) ||
						IsExceptionMatch(code, GraphErrorCode.PathIsTooLong) ||
						IsExceptionMatch(code, GraphErrorCode.PathTooDeep))
					{
						errorDescription = Resources.ErrorInvalidPath;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.ItemNotFound))
					{
						errorDescription = Resources.ErrorItemNotFound;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.MaxFileSizeExceeded) ||
						IsExceptionMatch(code, GraphErrorCode.MaxFragmentLengthExceeded))
					{
						errorDescription = Resources.ErrorMaxFileSizeExceeded;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.NameAlreadyExists))
					{
						errorDescription = Resources.ErrorNameAlreadyExists;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.NotSupported))
					{
						errorDescription = Resources.ErrorNotSupported;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.NotAllowed))
					{
						errorDescription = Resources.ErrorNotAllowed;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.ServiceNotAvailable))
					{
						errorDescription = Resources.ErrorServiceNotAvailable;
						errorType = EmjErrorType.TemporaryError;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.Timeout))
					{
						errorDescription = Resources.ErrorTimeout;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.QuotaLimitReached))
					{
						errorDescription = Resources.ErrorQuotaLimitReached;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.Unauthenticated))
					{
						errorDescription = Resources.ErrorUnauthenticated;
					}
					else if (IsExceptionMatch(code, GraphErrorCode.UploadSessionFailed) ||
						IsExceptionMatch(code, GraphErrorCode.UploadSessionIncomplete) ||
						IsExceptionMatch(code, GraphErrorCode.UploadSessionNotFound))
					{
						errorDescription = Resources.ErrorUploadSessionFailed;
					}
					else if (IsExceptionMatch(code, "authentication_canceled"))
					{
						errorDescription = Resources.ErrorAuthenticationCancelled;
					}
					else if (IsExceptionMatch(code, "access_denied") ||
						IsExceptionMatch(code, "consent_required"))
					{
						errorDescription = Resources.ErrorAcessDenied;
					}
					else if (IsExceptionMatch(code, "authentication_ui_failed"))
					{
						errorDescription = Resources.ErrorAuthenticationFailure;
					}
					else if (IsExceptionMatch(code, "service_not_available"))
					{
						errorDescription = Resources.ErrorServiceNotAvailable;
						errorType = EmjErrorType.TemporaryError;
					}
					else if (IsExceptionMatch(code, "request_timeout"))
					{
						errorDescription = Resources.ErrorTimeout;
					}
					else if (IsExceptionMatch(code, "unknown_error"))
					{
						errorDescription = Resources.ErrorGeneralException;
					}
					else if (IsExceptionMatch(code, "duplicate_query_parameter"))
					{
						errorDescription = Resources.ErrorInvalidRequest;
					}
					else if (IsExceptionMatch(code, "non_https_redirect_failed"))
					{
						errorDescription = Resources.ErrorNotSupported;
					}
					else if (code is string)
					{
						errorDescription = code as string;
					}
					else
					{
						errorDescription = Resources.ErrorGeneralException;
					}
				}
			}
			catch (Exception)
			{
				errorDescription = Resources.ErrorGeneralException;
			}

			Type = errorType;
			// The code name is derived from the original argument, not from the branch that
			// matched, so it is filled even when the description is generic.
			Code = GetErrorCodeName(code);
			Description = errorDescription;
		}

		/// <summary>
		/// Determines whether the specified exception has the matching graph error code
		/// </summary>
		/// <param name="exception">The exception.</param>
		/// <param name="code">The graph error code.</param>
		private static bool IsExceptionMatch(object exception, GraphErrorCode code)
		{
			// The enum member name is the compared text, so GraphErrorCode.ItemNotFound is
			// compared as "ItemNotFound".
			return IsExceptionMatch(exception, code.ToString());
		}

		/// <summary>
		/// Determines whether [is match] [the specified e].
		/// </summary>
		/// <param name="exception">The e.</param>
		/// <param name="code">The code.</param>
		/// <returns>
		///   <c>true</c> if [is match] [the specified e]; otherwise, <c>false</c>.
		/// </returns>
		private static bool IsExceptionMatch(object exception, string code)
		{
			var isMatch = false;

			// ODataError is tested first, so a Graph error is matched by its own IsMatch extension
			// rather than by text.
			var graphODataError = exception as ODataError;
            
            if (graphODataError != null)
            {
                isMatch = graphODataError.IsMatch(code);
            }
            else
            {
                var graphException = exception as ServiceException;
                if (graphException != null)
                {
                    isMatch = graphException.IsMatch(code);
                }
                else
                {
                    // For a string argument ToString returns the string itself, so "itemnotfound"
                    // matches ItemNotFound case-insensitively.
                    isMatch = string.Equals(exception.ToString(), code, StringComparison.OrdinalIgnoreCase);
                }
            }

			return isMatch;
		}

		/// <summary>
		/// Gets the error code name (default it the exception string)
		/// </summary>
		/// <param name="exception"></param>
		/// <returns></returns>
		private static string GetErrorCodeName(object exception)
		{
			var name = string.Empty;
			// The Graph-specific error code is preferred; when GetErrorCode yields null the
			// exception message is used instead.
			if (exception is ODataError odataError)
			{
				name = odataError.GetErrorCode() ?? ((Exception)exception).Message;
			}
			else if (exception is ServiceException graphException)
			{
				name = graphException.GetErrorCode() ?? ((Exception)exception).Message;
			}
			else if (exception is Exception exceptionAsException)
			{
				name = exceptionAsException.Message;
			}
			else
			{
				// A non-exception argument yields its own text, and null yields an empty string,
				// so Code is never null from this branch.
				name = exception?.ToString() ?? string.Empty;
			}

			return name;
		}
	}
}
