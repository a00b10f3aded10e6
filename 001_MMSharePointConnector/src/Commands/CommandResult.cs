/*
 * Defines the outcome codes a command reports and the delegate shapes that announce when a child
 * SPCommand starts or finishes.
 */
using Elnerex;
using MMSharePointConnector.Data;

namespace MMSharePointConnector.Commands
{
    public enum CommandResult
    {
        Unknown    = 0,
        Successful = 1,
        Failed     = 2,
        Cancelled  = 3
    }

    public delegate void ChildCommandFinishedEventHandler(object Sender, SPCommand commandCompleted);

    public delegate void ChildCommandStartedEventHandler(object Sender, SPCommand commandStarted);
}
