using System;
using System.Threading.Tasks;

namespace Elnerex.UI.WPF
{
	/// <summary>
	/// Raised before a navigation; setting <paramref name="cancel"/> stops it.
	/// </summary>
	public delegate void Navigating(Uri uri, out bool cancel);

	/// <summary>
	/// Raised when a navigation has ended, with its outcome and HTTP status.
	/// </summary>
	public delegate void Navigated(Uri uri, bool isSuccess, int httpStatusCode);

	/// <summary>
	/// An embedded browser: navigation, its cookies and its settings.
	/// </summary>
	public interface IWebViewService
	{
		bool IsContextMenuEnabled { get; set; }

		bool ErrorPageEnabled { get; set; }

		void Navigate(Uri uri);

		void Navigate(string uri);

		void Stop();

		bool RemoveCookies(string name);

		bool RemoveCookies(string name, Uri uri);

		Task<string> GetCookiesAsync();

		Task<string> GetCookiesAsync(Uri uri);
	}
}
