/*
 * Contact details exposed to callers. The public constructor leaves every field null, while the
 * internal one copies them from IWildcatContact.
 */
namespace Elnerex.Wildcat.RestClient
{
	public class WildcatContact
	{
		public WildcatContact()
		{
		}

		internal WildcatContact(IWildcatContact contactData)
		{
			ContactRefId = contactData.ContactRefId;
			FirstName = contactData.FirstName;
			LastName = contactData.LastName;
			PrimaryEmailAddress = contactData.PrimaryEmailAddress;
		}

		public string ContactRefId { get; internal set; }

		public string PrimaryEmailAddress { get; internal set; }

		public string FirstName { get; internal set; }

		public string LastName { get; internal set; }
	}
}
