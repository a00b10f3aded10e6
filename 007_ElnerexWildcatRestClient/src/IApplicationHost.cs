/*
 * Gathers what the host application exposes to this client: its window handle, reader and feature
 * flags, and its license, locale, feedback, desktop server client, add-in application and UI host
 * services. IRemoteDataClientHost extends it.
 */
using Elnerex.UI;
using System;

namespace Elnerex.Wildcat.RestClient
{
    public interface IApplicationHost
    {
        IntPtr HostHWND { get; }
        bool IsReader { get; }
        IApplicationLicense License { get; }
        IApplicationLocale Locale { get; }
        IApplicationFeedback Feedback { get; }
        InnovationCloud.IDesktopServerClient DesktopServerClient { get; }
        Elnerex.AddInLibrary.IApplication Application { get; }
        Elnerex.UI.IApplicationUIHost ApplicationUIHost { get; }
        bool IsToDoEnabled { get; }
        bool IsPlannerEnabled { get; }
    }
}
