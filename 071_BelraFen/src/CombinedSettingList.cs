using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Newtonsoft.Json;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Atlas.Settings;

namespace BelraFen
{
	/// <summary>
	/// Only fields marked JsonProperty are persisted; the JsonVersion written is always the code's
	/// current version, 2.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn)]
	public class CombinedSettingList
	{
		private const int CodeJsonVersion = 2;

		[JsonProperty(Required = Required.Always)] private SettingsSection _defaults;
		[JsonProperty(Required = Required.Always)] private SettingsSection _customizations;
		[JsonProperty] private bool _onlyDefaultsAreValid;
		/// <summary>
		/// The v1 "UserId" field is still written, as "user/serial", so older readers can load this
		/// file.
		/// </summary>
		[JsonProperty("UserId")] private string _persistedV1UserId;

		[JsonProperty] private CredentialDetails _credentials;

		[JsonProperty] public int JsonVersion => CodeJsonVersion;

		// This is deprecated, but might have been persisted by older versions of the offline provider.
		public string UserId => _credentials == null ? null : ConstructIdString(_credentials);

		[OnDeserialized]
		internal void OnDeserializedMethod(StreamingContext context)
		{
			try
			{
				// A v1 file carries only UserId, so credentials are rebuilt from it; if parsing
				// fails, Credentials stays null.
				if (Credentials == null)
				{
					if (string.IsNullOrEmpty(_persistedV1UserId))
					{
						throw new SerializationException("Neither credentials nor UserId was present in JSON");
					}

					// Parse out the bits we need.
					string user;
					string serial;
					bool inhouse;
					// Assigning Credentials also rewrites _persistedV1UserId, into "user/serial"
					// without the third part.
					bool success = TryParseUserIdForCredentials(_persistedV1UserId, out user, out serial, out inhouse);
					if (success)
					{
						Credentials = new CredentialDetails(user, serial, inhouse);
					}
				}
				else if (string.IsNullOrEmpty(_persistedV1UserId))
				{
					// at this moment, very-early v1 setting lists (or v2s empty of settings) do not have UserId
					// while just about every other scenario would be an error, we're not at a point where we can compare, 
					// so just set this v1 userid so it will be stored in latest format
					_persistedV1UserId = ConstructV1IdString(_credentials);
				}
			}
			catch (Exception ex)
			{
				// something went stupid wrong, don't kill the deserialization
				Log.Error("Deserialization postprocessing failed. CombinedSettingList data may not be correct.", ex);
			}
		}

		public CredentialDetails Credentials
		{
			get { return _credentials; }
			private set
			{
				_credentials = value;
				_persistedV1UserId = ConstructV1IdString(_credentials);
			}
		}

		private bool TryParseUserIdForCredentials(string userId, out string user, out string serial, out bool inhouse)
		{
			// Expected form is "user/serial[/inhouse]", for example "bob/123/True"; a malformed
			// third part makes bool.Parse throw, which the deserialize hook catches.
			var parts = userId.Split('/');
			if (parts.Length < 2)
			{
				user = null;
				serial = null;
				inhouse = false;
				return false;
			}

			user = parts[0];
			serial = parts[1];
			if (parts.Length > 2)
			{
				inhouse = bool.Parse(parts[2]);
			}
			else
			{
				// Without a persisted flag, inhouse is true only when the serial is that literal,
				// compared case-insensitively.
				inhouse = serial.ToUpper() == "ALVATEC";  // try to be safe if might be going offline
				Log.Warn($"Inhouse field not persisted.  Guessing: {inhouse}");
			}
			return true;
		}

		[JsonConstructor]
		private CombinedSettingList()
		{
		}

		public CombinedSettingList(SettingsSection defaults, SettingsSection customizations, CredentialDetails credentials)
		{
			if (defaults == null) throw new ArgumentNullException("defaults");
			if (credentials == null) throw new ArgumentNullException("credentials");

			_defaults = defaults;
			Customizations = customizations;
			Credentials = credentials;
		}

		public CombinedSettingList Duplicate(SettingsSection newDefaults = null, SettingsSection newCustomizations = null)
		{
			// Sections are deep-copied unless replacements are given; credentials are shared with
			// the copy, not copied.
			var defaults = newDefaults ?? _defaults?.Duplicate();
			var customizations = newCustomizations ?? _customizations?.Duplicate();
			return new CombinedSettingList(defaults, customizations, _credentials);
		}

		public SettingsSection Customizations
		{
			get { return _customizations; }
			private set
			{
				// A null section becomes an empty one and marks the list as defaults-only, so
				// lookups never hit a null section.
				_customizations = value ?? new SettingsSection(new Dictionary<string, string>(), SettingsLayer.UserCustomization);
				_onlyDefaultsAreValid = (value == null);
			}
		}

		public SettingsSection Defaults { get { return _defaults; }  }

		public static CombinedSettingList FromJson(string serializedSettingList)
		{
			return JsonConvert.DeserializeObject<CombinedSettingList>(serializedSettingList);
		}

		public string ToJson(bool usePrettyFormat = false)
		{
			return JsonConvert.SerializeObject(this, usePrettyFormat ? Formatting.Indented : Formatting.None);
		}

		public bool MatchesCredentials(CredentialDetails credentials)
		{
			// Throws if this list has no credentials or the argument is null; the inhouse flag is
			// not compared.
			return _credentials.UserName.Equals(credentials.UserName, StringComparison.OrdinalIgnoreCase)
				&& _credentials.Serial.Equals(credentials.Serial, StringComparison.OrdinalIgnoreCase);
		}

		// This is not the same as (deprecated) UserId to enable an eventual check of serial number.
		private static string ConstructIdString(CredentialDetails credentials)
		{
			// Example: "bob", "ab1", true gives "BOB/AB1/TRUE".
			return $"{credentials.UserName}/{credentials.Serial}/{credentials.IsInhouse}".ToUpper();
		}

		// This is for use in persisted for deprecated UserId, enabling forward compatibility with v1 deserialize.
		private static string ConstructV1IdString(CredentialDetails credentials)
		{
			// credentials can be null on first execution of a settings request that can't pull down settings.
			// In that case, we display defaults with a warning, but don't persist.
			if (credentials == null) return null;
			return credentials.UserName + "/" + credentials.Serial;
		}

		public bool OnlyDefaultsAreValid { get { return _onlyDefaultsAreValid; } }

		// This restores the current code behavior.  We should probably create a new C# version of SettingList that can
		// always return a single value or default.
		public SettingList Matching(string settingId)
		{
			// Interesting - it seems SettingList.FromNameValueDictionary just enumerates, so we might want to create a new
			// Dictionary post-merge (which is what resolve did) so this doesn't always re-build.
			return SettingList.FromNameValueDictionary(SettingsSection.GetMatchingSettings(settingId, _customizations, _defaults));
		}

		public string GetCustomizedValue(string settingId)
		{
			return GetSettingValue(settingId, Layer.UserCustomization);
		}

		public string GetResolvedValue(string settingId)
		{
			return GetSettingValue(settingId, Layer.AllResolved);
		}

		private static string AllowedLayerValuesMessage(bool includeAllResolved=false)
		{
			String toReturn = $"Only the following values are allowed: {Layer.ResolvedDefault}, {Layer.UserCustomization}";
			if (includeAllResolved)
			{
				toReturn += $", {Layer.AllResolved}";
			}

			return toReturn;
		}

		private string GetSettingValue(string settingId, Layer layer)
		{
			switch (layer)
			{
				case Layer.ResolvedDefault:
					return _defaults.GetSettingValue(settingId);
				case Layer.UserCustomization:
					return _customizations.GetSettingValue(settingId);
				case Layer.AllResolved:
					// Sad trombone.  If we're holding a doc with all values for AllResolved as in the deposit call,
					// perhaps we should do the O(1) merge at construction and use that instead.  Otherwise, for calls
					// this chatty we should also generate the merge at construction.
					return _customizations.GetSettingValue(settingId) ?? _defaults.GetSettingValue(settingId); 
				default:
					throw new ArgumentOutOfRangeException("layer", layer, AllowedLayerValuesMessage(true));
			}
		}

		public void SetValue(string settingId, string value)
		{
			_customizations.AddSetting(settingId, value);
		}

		public void DeleteCustomizations(string settingId)
		{
			if (string.IsNullOrEmpty(settingId))
			{
				// An empty settingId clears every customization; the timestamp is updated so sync
				// treats the cleared section as a change.
				Customizations = new SettingsSection(null, SettingsLayer.UserCustomization);
				Customizations.UpdateTimestamp();
			}
			else
			{
				_customizations.DeleteMatchingSettings(settingId);
			}
		}

		public void DeleteCustomization(string settingId)
		{
			_customizations.DeleteSingleSetting(settingId);
		}

		/// <summary>
		/// Only ResolvedDefault and UserCustomization are valid; other layers throw.
		/// </summary>
		public SyncState GetSyncState(SettingsLayer layer, DateTime? serverTimestamp)
		{
			var localTimestamp = GetASection(layer);
			var result = localTimestamp.GetSyncState(serverTimestamp);

			Log.Info(string.Format("Checking sync state for {3} -- Local: {0}, Server: {1}, Result: {2}",
					localTimestamp.Timestamp, serverTimestamp, result, layer));

			return result;
		}

		private SettingsSection GetASection(SettingsLayer layer)
		{
			switch (layer)
			{
				case SettingsLayer.ResolvedDefault:
					return _defaults;
				case SettingsLayer.UserCustomization:
					return _customizations;
				default:
					throw new ArgumentOutOfRangeException("layer", layer, AllowedLayerValuesMessage(false));
			}
		}

		internal void UpdateSection(SettingsSection updatedSection)
		{
			switch (updatedSection.Layer)
			{
				case SettingsLayer.ResolvedDefault:
					_defaults = updatedSection;
					break;
				case SettingsLayer.UserCustomization:
					// Customizations are set through the property so a null section is replaced
					// and the defaults-only flag is updated.
					Customizations = updatedSection;
					break;
				default:
					throw new InvalidOperationException(AllowedLayerValuesMessage(false));
			}
		}
	}
}
