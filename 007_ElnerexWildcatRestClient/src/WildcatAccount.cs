/*
 * Public snapshot of an account. The internal constructor copies each field from
 * IWildcatAccountData once, so later changes to that data do not show here.
 */
namespace Elnerex.Wildcat.RestClient
{
	public class WildcatAccount
	{
		internal WildcatAccount(IWildcatAccountData accountData)
		{
			AccountRefId = accountData.AccountRefId;
			AccountName = accountData.AccountName;
			Description = accountData.Description;
			AccountType = accountData.AccountType;
			OwnerEmail = accountData.OwnerEmail;
		}

		public string AccountRefId { get; internal set; }

		public string AccountName { get; internal set; }

		public string Description { get; internal set; }

		public string AccountType { get; internal set; }

		public string OwnerEmail { get; internal set; }
	}
}
