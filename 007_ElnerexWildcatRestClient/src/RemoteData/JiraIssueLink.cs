/*
 * Describes one link from an issue to another; its direction records which side of the link the
 * other issue sits on.
 */
namespace Elnerex.Wildcat.RestClient.RemoteData
{
    /// <summary>
    /// Represents a remote Jira issue link on a remote issue.
    /// </summary>
    internal class JiraIssueLink
    {
        #region Public Enumerations

        internal enum DirectionType
        {
            Inward,
            Outward
        }

        #endregion

        #region Public Properties

        internal string Id { get; set; } = string.Empty;

        internal string Name { get; set; } = string.Empty;

        internal string DirectionName { get; set; } = string.Empty;

        internal DirectionType Direction { get; set; }

        /// <summary>
        /// Joins the linked key and direction wording: key "A-1" with DirectionName "blocks" gives
        /// "A-1 (blocks)".
        /// </summary>
        internal string Title => LinkedIssue.Key + " (" + DirectionName + ")";

        internal JiraIssue LinkedIssue { get; set; }

        #endregion
    }
}
