using System;
using Newtonsoft.Json.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Represents a comment on an issue in JIRA.
    /// </summary>
    internal class JiraIssueComment
    {
        /// <summary>
        /// Author of the comment.
        /// </summary>
        internal string Author { get; set; }

        /// <summary>
        /// Comment text body.
        /// </summary>
        internal string Body { get; set; }

        /// <summary>
        /// Data and time of when the comment was created.
        /// </summary>
        internal DateTime? Created { get; set; }

        //--------------------------------------------------------------------
        /// <summary>
        /// Creates a remote JIRA issue comment object from a json node
        /// </summary>
        /// <param name="jComment">The json node from which to create a comment object.</param>
        internal JiraIssueComment(JObject jComment)
        {
            // On-Premises uses "author", Cloud uses "displayName" instead. 
            Author = jComment["author"]?.ToString() ?? jComment["displayName"]?.ToString() ?? String.Empty; 
            // A missing "body" key gives an empty string, so Body is never null after
            // construction.
            Body = jComment["body"]?.ToString() ?? String.Empty;
            // A missing "created" key leaves Created null. A present value is converted to
            // DateTime by Newtonsoft.
            Created = jComment["created"]?.ToObject<DateTime>();
        }
    }
}
