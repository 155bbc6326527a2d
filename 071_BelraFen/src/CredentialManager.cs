using System;
using BelreVo.Utilities.Atlas;

namespace BelraFen
{
	public class CredentialsChangedEventArgs : EventArgs
	{
		public readonly CredentialDetails OldCredentials;
		public readonly CredentialDetails NewCredentials;

		public CredentialsChangedEventArgs(CredentialDetails oldCredentials, CredentialDetails newCredentials)
		{
			OldCredentials = oldCredentials;
			NewCredentials = newCredentials;
		}
	}

	public static class CredentialManager
	{
		public const string UnknownUser = "UNKNOWN";

		public static event EventHandler<CredentialsChangedEventArgs> CredentialsChanged;

		private static CredentialDetails _credentials;

		/// <summary>
		/// Don't attempt to load credentials again during the same execution lifetime.
		/// If it fails once, don't block on it repeatedly. (This is because long delays behind
		/// a bioid might be associated with a URL error possibly from StatCC.)
		/// </summary>
		private static bool WasNotAuthenticated = false;
		
		/// <summary>
		/// Returns null if the credentials were not already fetched and we either don't promptToLogIn or the attempt to 
		/// login failed.
		/// 
		/// If the username is not already cached, this may result in a form being shown to the user to log in and 
		/// attempt to fetch the credentials.
		/// </summary>
		/// <param name="promptToLogIn">If not already logged in, attempt to show the user a form to log in.</param>
		/// <returns>credentials property or null if user is not already logged in and engaging on UI is prohibited.</returns>
		public static CredentialDetails CachedCredentials(bool promptToLogIn = false)
		{
			if (_credentials == null)
			{
				// only do an login attempt if there is no cached username already
				FetchAndCacheCredentials(promptToLogIn);
			}

			return _credentials;
		}

		/// <summary>
		/// For testing only: set the current ID in a way that won't conflict with automatic message handling.
		/// </summary>
		/// <param name="newCredentials">New credentials or obvious substitute for tests</param>
		internal static void SetCredentials(CredentialDetails newCredentials)
		{
			UpdateCachedCredentials(newCredentials);
		}

		public static string CurrentUserId
		{
			get
			{
				if (_credentials != null)
				{
					return _credentials.UserName + "/" + _credentials.Serial;
				}
				
				return UnknownUser;
			}
		}

		public static CredentialDetails FetchAndCacheCredentials(bool promptToLogIn)
		{

			CredentialDetails result = null;
			// After one authentication failure, silent fetches return null at once instead of
			// waiting again; only an explicit prompt retries.
			if (WasNotAuthenticated && !promptToLogIn)
			{
				return null;
			}
			try
			{
				result = UserInfoService.GetUserCredentials(promptToLogIn);
			}
			catch (NotAuthenticatedException)
			{
				WasNotAuthenticated = true;
			}
			
			if (result == null)
			{
				Log.Warn("No credentials obtained from AlvatecAdmin.");
				return null;
			}

			UpdateCachedCredentials(result);
			return result;
		}

		private static void UpdateCachedCredentials(CredentialDetails credentials)
		{
			// Null never overwrites cached credentials, so only Reset can clear them.
			if (credentials != null)
			{
				var oldCredentials = _credentials;
				_credentials = credentials;

				OnCredentialsChanged(oldCredentials, _credentials);
			}
		}

		private static void OnCredentialsChanged(CredentialDetails oldCredentials, CredentialDetails newCredentials)
		{
			try
			{
				var handler = CredentialsChanged;
				if (handler != null)
				{
					if ((oldCredentials == null) && (newCredentials == null))
					{
						return;
					}
					// Display strings decide sameness, so a change the display string does not
					// show raises no event.
					if (oldCredentials?.ForDisplay() == newCredentials?.ForDisplay())
					{
						return;
					}

					handler(null, new CredentialsChangedEventArgs(oldCredentials, newCredentials));
				}
			}
			catch (Exception ex)
			{
				Log.Error(ex);
			}
		}

		private static IUserInfoService _userInfoService;
		private static IUserInfoService UserInfoService
		{
			get { return _userInfoService ?? (_userInfoService = new UserInfoService()); }
		}

		internal static void SetUserInfoService(IUserInfoService service)
		{
			_userInfoService = service;
		}

		/// <summary>
		/// Clears credentials but not WasNotAuthenticated, so silent fetches stay suppressed.
		/// </summary>
		internal static void Reset()
		{
			SetUserInfoService(null);
			_credentials = null;
		}

		internal static ICredentialDetails GetCredentialsWithoutFetch()
		{
			return _credentials;
		}
	}
}
