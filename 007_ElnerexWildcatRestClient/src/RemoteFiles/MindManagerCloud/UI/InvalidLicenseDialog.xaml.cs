using System;

namespace Elnerex.Wildcat.RestClient.RemoteFiles.MindManagerCloud.UI
{
   /// <summary>
   /// Drives periodic refresh of the invalid-licence dialog. Stop should be called to end the
   /// interval once the dialog closes.
   /// </summary>
   public interface IInvalidLicenseDialogService
    {
        /// <summary>
        /// Starts an interval to update the dialog's labels
        /// </summary>
        void StartLicenseUpdateInterval(EventHandler updateHandler);

        /// <summary>
        /// Stops the interval.
        /// </summary>
        void StopLicenseUpdateInterval();

    }
}
