using System;
using Elnerex.Wildcat.RestClient.InnovationCloud;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
    /// <summary>
    /// What the host add-in hands to a remote file place: its window (owner of the dialogs), its UI
    /// language and the signed-in desktop-server client.
    /// </summary>
    public interface IRemoteFileClientHost
    {
        IntPtr HostHWND { get; }
        IApplicationLocale Locale { get; }
        IDesktopServerClient DesktopServerClient { get; }
    }

    /// <summary>
    /// How a file is to be opened from the browse dialog.
    /// </summary>
    public enum EmjOpenFileMode
    {
        Open
    }

    /// <summary>
    /// An error of a remote place as the message boxes show it.
    /// </summary>
    public interface IRemoteErrorInfo
    {
        EmjErrorType Type { get; }
        string Code { get; }
        string Description { get; }
    }

    /// <summary>
    /// Temporary and rate-limit errors may succeed when tried again; a standard error will not.
    /// </summary>
    public enum EmjErrorType
    {
        StandardError,
        TemporaryError,
        RateLimitError
    }

    // Marker interfaces of the other storage services, told apart by RemoteUIUtils.GetServiceName.
    public interface IBoxRemoteFilePlace : IRemoteFilePlace { }
    public interface IDropboxRemoteFilePlace : IRemoteFilePlace { }
    public interface IGoogleDriveRemoteFilePlace : IRemoteFilePlace { }
    public interface IOneDriveRemoteFilePlace : IRemoteFilePlace { }
    public interface ISharePointRemoteFilePlace : IRemoteFilePlace { }
}
