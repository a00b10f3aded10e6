/*
 * Error details for a REST request. The HTTP status and REST error code are nullable, so either
 * may be absent.
 */
using System;
using System.Net;

namespace Elnerex.Wildcat.RestClient
{
    public interface IRestRequestError
    {
        HttpStatusCode? HttpStatusCode { get; }
        int? RestErrorCode { get; }
        Exception Exception { get; }
        string ErrorMessage { get; }
        string ErrorType { get; }
    }
}
