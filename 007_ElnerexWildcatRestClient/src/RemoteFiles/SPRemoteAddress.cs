/*
 * Splits a slash-separated address into its last three segments (list id, item id and file name),
 * unescapes each one, and treats "#" as none. The text before the list id is kept as the base Url.
 * The address is lowercased first, so every parsed part except OriginalUrl is lowercase. Any
 * address whose list id is not a braced GUID is flagged as external.
 */
using System;

namespace Elnerex.Wildcat.RestClient.RemoteFiles
{
	internal class SPRemoteAddress
	{
		public SPRemoteAddress(string fileAddress)
		{
			OriginalUrl = fileAddress;
			fileAddress = fileAddress.ToLowerInvariant();

			// The literal "0" skips parsing, leaving every part null and IsExternal false.
			if (fileAddress != "0")
			{
				var parts = fileAddress.Split(new[] { '/' });
				if (parts.Length > 0)
				{
					string tmp = Uri.UnescapeDataString(parts[parts.Length - 1]);
					FileName = tmp == "#" ? null : tmp;
				}
				if (parts.Length > 1)
				{
					string tmp = Uri.UnescapeDataString(parts[parts.Length - 2]);
					ItemId = tmp == "#" ? null : tmp;
				}
				if (parts.Length > 2)
				{
					string listId = parts[parts.Length - 3];
					string tmp = Uri.UnescapeDataString(listId);
					ListId = tmp == "#" ? null : tmp;
					// Uses the first place the raw list segment occurs; if it occurs only at
					// position 0 or not at all, Url is the whole address.
					int indexOfListId = fileAddress.IndexOf(listId);
					if (indexOfListId > 0)
					{
						Url = fileAddress.Substring(0, indexOfListId);
					}
					else
					{
						Url = fileAddress;
					}
				}

				if (string.IsNullOrEmpty(ListId))
				{
					IsExternal = true;
				}
				else
				{
					Guid guid = Guid.Empty;
					if (ListId[0] != '{' || ListId[ListId.Length - 1] != '}' || !Guid.TryParse(ListId, out guid))
					{
						IsExternal = true;
					}
				}
			}
		}

		public string OriginalUrl { get; }
		public string Url { get; }

		public string ListId { get; }
		public string ItemId { get; }
		public string FileName { get; }
		public bool IsExternal { get; }
	}
}
