/*
 * A connect request that accepts only a WildcatReconnectCallback; all of its behavior is
 * inherited.
 */
namespace Elnerex.Wildcat.RestClient
{
	internal class WildcatReconnectRequest : WildcatConnectRequest
	{
		public WildcatReconnectRequest(WildcatReconnectCallback reconnectCallback) : base(reconnectCallback)
		{
		}
	}
}
