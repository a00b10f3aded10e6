/*
 * Defines the reporter that commands write nested progress messages to, with each message
 * addressed by a key under a parent key path, and the message types it accepts.
 */
namespace MMSharePointConnector
{
    public interface INestedActivityReporter
    {

        void AddMessage(string parentKeyPath, string key, string message, ReporterMessageType messageType, bool startTimed); 

        void UpdateMessage(string parentKeyPath, string key, string message, ReporterMessageType messageType, bool endTimed, bool append);

        void RemoveMessage(string key);

        string GetReporterKey(); 
    }

    /// <summary>
    /// The values after Unknown are distinct powers of two, so they can be OR-ed: Warning |
    /// Completed is 24. Without [Flags], such a combination prints as the number.
    /// </summary>
    public enum ReporterMessageType
    {
        Unknown        = 0,
        Standard       = 1,
        Details        = 1 << 1,
        Starting       = 1 << 2,
        Completed      = 1 << 3,
        Warning        = 1 << 4,
        Error          = 1 << 5,
        Cancelled      = 1 << 6,
        ObjectCreation = 1 << 7,
        ObjectDisposal = 1 << 8,
        O365Commands   = 1 << 9
    }
}
