/*
 * Routes every MFT request through the shared MftClient by returning it as the base RestClient.
 */
namespace Elnerex.Wildcat.RestClient
{
	public abstract class MftRequest : RestRequest
	{
		protected MftRequest(RestRequestCallback callback) : base(callback)
		{
		}

		protected MftClient MftClient
		{
			get { return MftClient.GetRestClient(); }
		}

		protected override RestClient RestClient
		{
			get { return MftClient; }
		}

	}
}
