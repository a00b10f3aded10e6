/*
 * Maps a deserialized cloud account onto the program's RemoteUser, keeping the account id and
 * using the email as the login.
 */
using Elnerex.Wildcat.RestClient.RemoteFiles;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud
{
    internal static class CloudAccountExtensions
    {
        internal static RemoteUser ToRemoteUser(this CloudAccount user)
        {
            return new RemoteUser(user.Id)
            {
                Name = user.UserName,
                Login = user.Email
            };
        }
    }
}
