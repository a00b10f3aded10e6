using System;

namespace Elnerex
{
	internal static class GuidUtilities
	{
		internal static Guid GuidFromBase64(string base64Guid)
		{
			// Invalid Base64 or a byte count other than 16 makes the conversion throw; the catch
			// leaves Guid.Empty as the result.
			var result = Guid.Empty;
			try
			{
				var data = Convert.FromBase64String(base64Guid);
				result = new Guid(data);
			}
			catch { }
			return result;
		}

		// Since Guid is a value type, pass it as a value for ease of comparison.
		internal static bool IsEmpty(this Guid guid)
		{
			return guid == Guid.Empty;
		}
	}
}
