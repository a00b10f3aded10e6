/*
 * Generic tree node holding a reference-type value and a child list that starts empty.
 */
using System.Collections.Generic;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    internal class JiraNode<T> where T : class
    {
        internal T Value { get; set; }
        internal List<JiraNode<T>> SubNodes { get; set; } = new List<JiraNode<T>>();
    }
}
