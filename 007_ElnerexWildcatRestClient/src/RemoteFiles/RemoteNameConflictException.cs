/*
 * Raised when a remote name is already taken; FlattenException stops at it when unwrapping errors.
 */
using System;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    public class RemoteNameConflictException : Exception
    {
        public RemoteNameConflictException(string message)
        : base(message)
        {
        }

        public RemoteNameConflictException(string message, System.Exception inner)
        : base(message, inner)
        {
        }

    }
}
