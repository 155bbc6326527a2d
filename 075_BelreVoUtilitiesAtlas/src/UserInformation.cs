/*
 * Exposes the current user's name and serial, both upper-cased, and the file version of this
 * assembly, with fixed defaults when a lookup fails. Credentials are fetched from
 * BelreVoUserCredentialsService once, through a Lazy shared by both the name and the serial. The
 * version is cached in a static field after the first read that differs from the default.
 */
using System;
using BelreVo.Platform.DataServices;
using System.Diagnostics;
using System.Reflection;

namespace BelreVo.Utilities.Atlas
{
	public static class UserInformation
	{
		#region Default Values

		private const string DefaultUsername = "UNKNOWN";
		private const string DefaultSerial = "UNKNOWN";
		private const string DefaultAtlasVersion = "0.0.0.0";

		#endregion

		#region Cached Values

		/// <summary>
		/// The Lazy uses the default thread-safe mode and caches its result, including a null from
		/// a failed lookup. The service is therefore called at most once per process.
		/// </summary>
		private static readonly Lazy<BelreVoCredentials> _credentials = new Lazy<BelreVoCredentials>(() => GetCredentials());
		private static string _fendemexVersion = DefaultAtlasVersion;

		#endregion

		#region Properties

		public static string UserName => GetUsername();
		public static string Serial => GetSerial();

		/// <summary>
		/// Returns the build number of fendemex.exe or DefaultAtlasVersion otherwise.
		/// </summary>
		public static string FendemexVersion => _fendemexVersion != DefaultAtlasVersion
      ? _fendemexVersion
      : _fendemexVersion = GetFendemexVersion();

    #endregion

		#region Private Methods

		private static string GetUsername()
		{
			try
			{
				// When the credentials are null, reading UserName throws NullReferenceException,
				// which the catch turns into "UNKNOWN". A name like "jdoe" is returned as "JDOE".
				return string.IsNullOrEmpty(_credentials.Value.UserName) ? DefaultUsername : _credentials.Value.UserName.ToUpperInvariant();
			}
			catch (Exception exception)
			{
        Log.Info("Failed to get user name", exception);
        return DefaultUsername;
			}
		}

		private static string GetSerial()
		{
			try
			{
				// Follows the same pattern as GetUsername: a null, empty or failed serial yields
				// "UNKNOWN", and otherwise the upper-cased value.
				return string.IsNullOrEmpty(_credentials.Value.Serial) ? DefaultSerial : _credentials.Value.Serial.ToUpperInvariant();
			}
			catch (Exception exception)
			{
        Log.Info("Failed to get user's serial", exception);
        return DefaultSerial;
			}
		}

		private static string GetFendemexVersion()
		{
		  try
		  {
		    // Reads the version resource of the file this class's assembly was loaded from, not
		    // the file of the host process.
		    return FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion;
      }
		  catch (Exception exception)
		  {
		    Log.Info("Failed to get fendemex version", exception);
		    return DefaultAtlasVersion;
		  }
		}

		private static BelreVoCredentials GetCredentials()
		{
			try
			{
				var service = new BelreVoUserCredentialsService();
				return service.GetEffectiveCredentials();
			}
			catch (Exception exception)
			{
        Log.Error("Failed to get credentials of current user", exception);
        // Returning null instead of throwing lets the Lazy cache the failure and leaves the
        // fallback to the property getters.
        return null;
			}
		}

		#endregion
	}
}
