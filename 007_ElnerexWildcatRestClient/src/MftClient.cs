/*
 * One shared MFT client, created when the class initializes; the private constructor blocks any
 * other instances.
 */
namespace Elnerex.Wildcat.RestClient
{
	public sealed class MftClient : RestClient
	{
		private MftClient()
		{
		}

		public static MftClient GetRestClient()
		{
			return _mftClient;
		}

		private static MftClient _mftClient = new MftClient();
	}
}
