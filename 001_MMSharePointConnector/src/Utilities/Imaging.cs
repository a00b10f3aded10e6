using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using O365Comm.Connectors;
using O365Comm.REST;

namespace MMSharePointConnector.Utilities
{
    /// <summary>Downloads the image files of a picture library for the items' topic images.</summary>
    internal static class Imaging
    {
        /// <summary>
        /// Saves each item's file under dir, as &lt;dir&gt;\&lt;list name&gt;\&lt;path in the list&gt; (where
        /// TopicUpdater.AssignThumbnailToTopic looks for it). False when any download failed.
        /// </summary>
        internal static async Task<bool> DownloadImagesAsync(Uri listUri, string dir, IEnumerable<Item> items, CancellationToken cancellationToken)
        {
            bool success = true;
            Authorization authorization = AuthorizationsManager.GetAuthorization(listUri);
            foreach (Item item in items)
            {
                cancellationToken.ThrowIfCancellationRequested();
                if (item.FileUri == null || item.CanContainSubItems)
                    continue;
                try
                {
                    string listFolder = item.ContainingList.FolderRelativeUrl;
                    int pos = item.FileReference.IndexOf(listFolder, StringComparison.OrdinalIgnoreCase);
                    string relative = pos >= 0 ? item.FileReference.Substring(pos + listFolder.Length) : "/" + Path.GetFileName(item.FileReference);
                    string target = dir + @"\" + item.ContainingList.DisplayName + relative.Replace("/", @"\");
                    Directory.CreateDirectory(Path.GetDirectoryName(target));
                    using (Stream source = IO.Download(authorization, item.FileUri, "*"))
                    using (Stream file = File.Create(target))
                    {
                        await source.CopyToAsync(file, 81920, cancellationToken).ConfigureAwait(false);
                    }
                }
                catch (Exception ex) when (!(ex is OperationCanceledException))
                {
                    Logging.LogException(ex, "Error downloading the image of " + item.DisplayName);
                    success = false;
                }
            }
            return success;
        }
    }
}
