using System.ComponentModel;
using System.IO;
using Microsoft.Http;

namespace Elnerex.Wildcat.RestClient
{
	// We downloading the file asynchronously because we can not block main application thread while
	// downloading MFT items from the MFT download server. Also we can take advantage of Microsoft.Http
	// library support of Asynchronous Programming Model
	public class DownloadMftMapRequest : DownloadMftItemRequest
	{
		private HttpResponseMessage _response;
		private string _itemRef;

		public DownloadMftMapRequest(RestRequestCallback callback, string filePath) : base(callback, filePath)
		{
		}

		public override RestRequestType RequestType
		{
			get { return RestRequestType.DownloadMftFile; }
		}

		public bool Execute(string itemRef)
		{
			_itemRef = itemRef;
			string url = MftRequestsUrls.GetContentUrl(itemRef);
			return base.Execute(url);
		}

		/// <summary>
		/// The response must stay open until the background download finishes; it is disposed in
		/// OnFileDownloadCompleted.
		/// </summary>
		internal override bool PreventAutomaticResponseDispose
		{
			get { return true; }
		}

		internal override void ProcessResponse(HttpResponseMessage response)
		{
			_response = response;
			// first delete the file so that Microsoft.Http's ToFile() doesn't throw ArgumentException, in case we 
			// are downloading a file we already have (can happen during resend of the update widget request when
			// we refresh a category gallery).
			if (File.Exists(_filePath)) {
				File.Delete(_filePath);
			}

			var bw = new FileDownloadBackgroundWorker(response.Content, _filePath);
			bw.RunWorkerCompleted += OnFileDownloadCompleted;
			// Success is set before the copy runs; the completion handler clears it if the
			// download failed.
			IsSuccessful = true;
			bw.RunWorkerAsync();
		}

		internal override bool ResendInternal()
		{
			return Execute(_itemRef);
		}

		private void OnFileDownloadCompleted(object sender, RunWorkerCompletedEventArgs e)
		{
			_response.Dispose();
			if (e.Error != null) {
				IsSuccessful = false;
			}
			Callback.OnRequestComplete();
			OnResponseProcessingEnded();
		}
	}
}
