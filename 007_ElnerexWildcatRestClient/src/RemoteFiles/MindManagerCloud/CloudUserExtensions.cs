/*
 * Builds a RemoteUser with an empty id from a cloud user. First and last names are joined with a
 * space, so "A" and "B" give "A B"; the name is empty when the first name is.
 */
using Elnerex.Wildcat.RestClient.RemoteFiles;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    internal static class CloudUserExtensions
    {
        internal static RemoteUser ToRemoteUser(this CloudUser user)
        {
            return new RemoteUser(string.Empty)
            {
                // No unique user ID is provided by MindManagerCloud.

                Name = string.IsNullOrEmpty(user.FirstName) ? string.Empty : string.Join(" ", user.FirstName, user.LastName),
                Login = user.Email,
            };
        }
    }
}
