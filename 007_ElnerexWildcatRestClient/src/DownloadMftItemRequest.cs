/*
 * Base for MFT requests that save a response body to a local file. Execute sends a GET, and
 * ProcessResponse writes the content to _filePath synchronously before reporting the result. On
 * success it calls the callback and then OnResponseProcessingEnded; on failure it calls
 * OnResponseProcessingFailed and then the callback, with retrying set to false.
 */
using System;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
	public abstract class DownloadMftItemRequest : MftRequest
	{
		protected readonly string _filePath;

		protected DownloadMftItemRequest(RestRequestCallback callback, string filePath) : base(callback)
		{
			_filePath = filePath;
		}

		protected bool Execute(string url)
		{
			return SendGetRequest(url);
		}

		internal override void ProcessResponse(HttpResponseMessage response)
		{
			try {
				HttpResponseUtilities.DownloadFile(response.Content, _filePath);
				IsSuccessful = true;
				Callback.OnRequestComplete();
				OnResponseProcessingEnded();
			}
			catch (Exception e) {
				IsSuccessful = false;
				LogWriter.LogError("REST response processing exception:" + e.Message);
				OnResponseProcessingFailed();
				Callback.OnRequestFailed(e, false);
			}
		}
	}
}
