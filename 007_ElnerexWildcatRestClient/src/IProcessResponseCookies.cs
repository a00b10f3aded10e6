/*
 * Lets an implementer receive a response's cookies as a string-to-string dictionary.
 */
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient
{
    internal interface IProcessResponseCookies
    {
        void ProcessResponseCookies(Dictionary<string, string> cookies);
    }
}
