/*
 * Holds the persisted client settings (tokens, resource and query list) and converts them to and
 * from a JSON object. On the way out the four sensitive strings are encoded with
 * MmRegistryUtilities, and on the way in they are decoded. Serialize encodes a JSON round-trip
 * copy, so the live object keeps its plain values. Deserialize is the inverse and, on any failure,
 * returns fresh default settings instead of throwing.
 */
using Elnerex.IO.Utilities;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Elnerex.Wildcat.RestClient.RemoteData
{
	[DataContract]
	public class JiraClientSerializationSettings
	{
		[DataMember(Name = "tokens")]
		public JiraTokens Tokens { get;set; } = JiraTokens.Empty;

		[DataMember(Name = "resource")]
		public JiraResource Resource { get;set; } = JiraResource.Empty;

		[DataMember(Name = "queries")]
		public List<JiraQuery> Queries { get; set; } = new List<JiraQuery>();

		/// <summary>
		/// Deep copy made by round-tripping through a JObject, so only the DataMember-marked
		/// members carry over into the copy.
		/// </summary>
		internal JiraClientSerializationSettings Clone() => JObject.FromObject(this).ToObject<JiraClientSerializationSettings>();

		internal JObject Serialize()
		{
			// We need to make a clone of the settings, otherwise we'll botch the original by encrypting the tokens...
			JiraClientSerializationSettings seriableObject = Clone();

			// Encode the tokens
			seriableObject.Tokens.AccessToken = MmRegistryUtilities.EncodeSecureMmRegistryValue(seriableObject.Tokens.AccessToken, "REGISTRY_VALUE_KEY_PLACEHOLDER");
			seriableObject.Tokens.RefreshToken = MmRegistryUtilities.EncodeSecureMmRegistryValue(seriableObject.Tokens.RefreshToken, "REGISTRY_VALUE_KEY_PLACEHOLDER");

			// Encode the resource
			seriableObject.Resource.ClientId = MmRegistryUtilities.EncodeSecureMmRegistryValue(seriableObject.Resource.ClientId, "REGISTRY_VALUE_KEY_PLACEHOLDER");
			seriableObject.Resource.ClientSecret = MmRegistryUtilities.EncodeSecureMmRegistryValue(seriableObject.Resource.ClientSecret, "REGISTRY_VALUE_KEY_PLACEHOLDER");

			return JObject.FromObject(seriableObject);
		}

		internal static JiraClientSerializationSettings Deserialize(JObject jsonObject)
		{
			JiraClientSerializationSettings settings = null;
			try
			{
				settings = jsonObject.ToObject<JiraClientSerializationSettings>();
				// Decode the tokens
				settings.Tokens.AccessToken = MmRegistryUtilities.DecodeSecureMmRegistryValue(settings.Tokens.AccessToken, "REGISTRY_VALUE_KEY_PLACEHOLDER");
				settings.Tokens.RefreshToken = MmRegistryUtilities.DecodeSecureMmRegistryValue(settings.Tokens.RefreshToken, "REGISTRY_VALUE_KEY_PLACEHOLDER");

				// Decode the resource
				settings.Resource.ClientId = MmRegistryUtilities.DecodeSecureMmRegistryValue(settings.Resource.ClientId, "REGISTRY_VALUE_KEY_PLACEHOLDER");
				settings.Resource.ClientSecret = MmRegistryUtilities.DecodeSecureMmRegistryValue(settings.Resource.ClientSecret, "REGISTRY_VALUE_KEY_PLACEHOLDER");
			}
			catch (Exception)
			{
				// Any exception from parsing or decoding lands here, so a corrupt or partly
				// encoded store quietly resets every setting to the Empty and empty-list
				// initializers.
				settings = new JiraClientSerializationSettings();
			}

			return settings;
		}
	}
}
