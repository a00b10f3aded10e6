using Microsoft.Graph;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
	internal static class ChunkedUploadProviderExtension
	{
		/// <summary>
		/// Uploads all chunks in order and returns the resulting item as soon as the upload succeeds.
		/// </summary>
		/// <param name="uploader">The upload provider holding the upload session.</param>
		/// <param name="token">The <see cref="CancellationToken"/> to cancel the upload.</param>
		/// <returns>The <see cref="DriveItem"/> found/created from the upload request.</returns>
		internal static async Task<DriveItem> UploadAsync(this ChunkedUploadProvider uploader, CancellationToken token)
		{
			// The chunk requests are listed once before sending; each one is awaited in turn, so
			// chunks go up strictly in order.
			List<UploadChunkRequest> allUploadChunkRequests = uploader.GetUploadChunkRequests().ToList();
			foreach (UploadChunkRequest uploadRequest in allUploadChunkRequests)
			{
				// A fresh list for each chunk, so an error from an earlier chunk is never raised
				// again for a later one.
				var uploadTrackedExceptions = new List<Exception>();
				UploadChunkResult result = await uploader.GetChunkRequestResponseAsync(uploadRequest, uploadTrackedExceptions).ConfigureAwait(false);
				// Cancellation is checked only between chunks; a chunk already being sent is
				// allowed to finish first.
				token.ThrowIfCancellationRequested();
				if (uploadTrackedExceptions.Any())
				{
					throw uploadTrackedExceptions.First();
				}

				// The upload ends at the first chunk that reports success, and any later requests
				// are not sent.
				if (result.UploadSucceeded)
				{
					return result.ItemResponse;
				}
			}

			// Reached only when no chunk reported success; the session status is refreshed before
			// the failure is raised.
			await uploader.UpdateSessionStatusAsync().ConfigureAwait(false);
			throw new ClientException(new Error { Message = "Upload failed." });
		}

	}
}
