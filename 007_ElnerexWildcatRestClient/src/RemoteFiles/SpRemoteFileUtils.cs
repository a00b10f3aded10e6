using O365Comm.Utilities;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
	public static class SpRemoteFileUtils
	{
		public static bool IsInternalSpRemoteAddress(string address)
		{
			bool isInternalSpRemoteAddress = !string.IsNullOrEmpty(address) && (address.StartsWith("http://", StringComparison.OrdinalIgnoreCase) || address.StartsWith("https://", StringComparison.OrdinalIgnoreCase));
			if (isInternalSpRemoteAddress)
			{
				SPRemoteAddress remoteUrl = new SPRemoteAddress(address);
				isInternalSpRemoteAddress = !remoteUrl.IsExternal;
			}
			return isInternalSpRemoteAddress;
		}
		public static async Task<bool> IsSpSiteAddressAsync(string address, uint timeout = 0, CancellationToken? cancellationToken = null)
		{
			var baseUrl = new SPRemoteAddress(address).Url;
			return await General.IsSharepointSiteAddressAsync(new Uri(baseUrl), timeout, cancellationToken);
		}
		public static bool IsSpSiteAddress(string address, int timeout = 0)
		{
			bool result = false;
			// Any exception, such as a null Url making the Uri constructor throw, is swallowed
			// here and reported as false; the async variant lets such exceptions propagate.
			try
			{
				var baseUrl = new SPRemoteAddress(address).Url;
				result = General.IsSharepointSiteAddress(new Uri(baseUrl), timeout);
			} catch(Exception) { }
			return result;
		}
	}
}
