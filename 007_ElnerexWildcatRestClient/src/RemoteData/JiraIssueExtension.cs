/*
 * Returns the text values of one field id as a list. Built-in ids such as summary, priority,
 * comment and assignee read the issue's own properties. Priority gives its number as text, and
 * comment gives every comment body. Any other id falls back to the Fields dictionary, and an id
 * found nowhere yields an empty list.
 */
using System.Collections.Generic;
using System.Linq;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
    internal static class JiraIssueExtension
    {
        internal static IEnumerable<string> GetFieldGroupValues(this JiraIssue issue, string fieldId)
        {
            List<string> list = new List<string>();
            switch (fieldId)
            {
                case "priority":
                    list.Add(issue.Priority.ToString());
                    break;
                case "summary":
                    list.Add(issue.Summary);
                    break;
                case "description":
                    list.Add(issue.Description);
                    break;
                case "issuekey":
                    list.Add(issue.Key);
                    break;
                case "comment":
                    list.AddRange(issue.Comments.Select((JiraIssueComment c) => c.Body));
                    break;
                case "assignee":
                    {
                        // The first non-null of name, display name and email is used, else an
                        // empty string, so an entry is always added.
                        string value = issue.Assignee.Name ?? issue.Assignee.DisplayName ?? issue.Assignee.Email ?? string.Empty;
                        list.Add(value);
                        break;
                    }
                default:
                    {
                        if (issue.Fields.TryGetValue(fieldId, out var field))
                        {
                            // The field's own text list replaces the empty one.
                            list = field.GetTextValues();
                        }
                        break;
                    }
            }
            return list;
        }
    }
}
