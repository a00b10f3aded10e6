/*
 * Downloads a URL to a local file through a caller-supplied HttpClient, with at most ten downloads
 * running at once across all callers via a static semaphore. SVG files are then re-saved as PNG at
 * the same path.
 */
using Elnerex.IO.Utilities;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient
{
	public class GenericFileDownloader
    {
        private const int c_maxParallelRequests = 10;

		private static SemaphoreSlim m_throttler = new SemaphoreSlim(c_maxParallelRequests);
		
		public static async Task DownloadFileAsync(
            HttpClient client, string downloadUrl, string tempPath, bool forceSvgConvert, CancellationToken? cancellationToken = null)
        {
            RestSyncronizationContext.SetSynchronizationContext();
            // A null token becomes CancellationToken.None, so neither the wait nor the request can
            // be cancelled.
            var token = cancellationToken ?? CancellationToken.None;
            // The slot is taken before the try, so a cancelled wait never releases a slot it did
            // not take.
            await m_throttler.WaitAsync(token);
            try
            {
                using (var responseMessage = await client.GetAsync(downloadUrl, token))
                {
                    // A non-success status throws before any file is written, and the finally
                    // block still frees the slot.
                    responseMessage.EnsureSuccessStatusCode();
                    await responseMessage.Content.ReadAsFileAsync(tempPath, true);
                    
                    // convert svg files to png
                    if (downloadUrl.Contains(".svg") | forceSvgConvert)
                    {
                        // If the SVG cannot be read, the downloaded file is left as it is.
                        if (SvgUtilities.TryReadSvg(tempPath, out var bitmapImage))
                        {
                            // Overwrites the SVG at the same path, so the file keeps its name but
                            // now holds PNG data.
                            bitmapImage.Save(tempPath, System.Drawing.Imaging.ImageFormat.Png);
                        }
                    }
                }
            }
            finally
            {
                m_throttler.Release();
            }
        }
    }
}
