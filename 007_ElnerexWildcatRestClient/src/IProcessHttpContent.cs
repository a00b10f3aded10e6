/*
 * Lets a request take over handling of a response's raw HTTP content.
 */
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
    interface IProcessHttpContent
    {
        void ProcessHttpContent(HttpContent content);
    }
}
