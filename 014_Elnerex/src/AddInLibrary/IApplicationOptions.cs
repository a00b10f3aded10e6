using System;
using System.Windows.Forms;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.AddInLibrary
{
    /// <summary>
    /// The host's options that the add-ins read.
    /// </summary>
    public interface IApplicationOptions : IDisposable
    {
        MeasurementUnits MeasurementUnits { get; }
    }

    /// <summary>
    /// The host's main window, as the owner of the add-ins' windows.
    /// </summary>
    public interface IApplicationWindows
    {
        IWin32Window MainWindow { get; }
    }

    /// <summary>
    /// Shows a message in the host's notification area.
    /// </summary>
    public interface INotification
    {
        void ShowNotification(string title, string message);
    }
}
