/*
 * Serves settings reads, writes and default restores by forwarding each call to
 * OfflineSettingsManager. Every settings call first checks IsDisabled, and only when the server is
 * enabled does it confirm the current user before forwarding. A disabled server does not throw: it
 * returns null or does nothing, and it restarts one of two warning triggers. AttemptPreload starts
 * a one-time background preload so startup does not block. Operation start and end calls go
 * straight to CompletionMonitor without the disabled check.
 */
using System;
using System.Threading;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Atlas.Settings;
using BelraFen.CompletionLogging;
using Log = BelreVo.Utilities.Atlas.Log;

namespace BelraFen
{
	internal class AtlasSettingsServer : IAtlasSettingsServer
	{
		/// <summary>
		/// Each disabled call restarts this timer, so the warning is logged once 500 ms pass with
		/// no further disabled calls, not once per call.
		/// </summary>
		private static readonly InactivityBasedTrigger DisabledBySettingTrigger = new InactivityBasedTrigger(500, WarnDisabledBySetting);
		private static readonly InactivityBasedTrigger DisabledByFailureTrigger = new InactivityBasedTrigger(500, WarnDisabledByFailure);

		/// <summary>
		/// Set only after the thread has started, so if Start throws, a later call can try the
		/// preload again.
		/// </summary>
		private static bool _haveAttemptedPreload;

		public static void AttemptPreload()
		{
			try
			{
				if (_haveAttemptedPreload) return;

				// The preload runs on its own thread, so the caller does not wait for
				// OfflineSettingsManager.Preload. Errors on that thread never reach this catch and
				// are logged inside PreloadSettings instead.
				var tryPreloadThread = new Thread(() => PreloadSettings());
				tryPreloadThread.Start();
				_haveAttemptedPreload = true;
			}
			catch (Exception ex)
			{
				Log.Error("Error loading settings during BelraFen startup.", ex);
			}
		}

		private static void PreloadSettings()
		{
			try
			{
				using (new LoggingTimer("Populate AtlasSettings"))
				{
					OfflineSettingsManager.Preload();
				}
			}
			catch (Exception ex)
			{
				Log.Error("Error loading settings during BelraFen startup.", ex);
			}
		}
		

		public string GetSettings(string path)
		{
			if (IsDisabled) return null;
			// Runs only after the disabled check passes, so a disabled server never triggers a
			// user confirmation.
			OnBeforeOperation();
			return OfflineSettingsManager.GetSettings(path);
		}

		public string GetDefaults()
		{
			if (IsDisabled) return null;

			OnBeforeOperation();
			return OfflineSettingsManager.GetDefaults();
		}

		public string GetValue(string path, string name)
		{
			if (IsDisabled) return null;

			OnBeforeOperation();
			return OfflineSettingsManager.GetValue(path, name);
		}

		public void SetValue(string path, string name, string value)
		{
			if (IsDisabled) return;

			OnBeforeOperation();
			OfflineSettingsManager.SetValue(path, name, value);
		}

		public void RestoreSingleDefault(string path, string name)
		{
			// Unlike the other operations, this one catches and logs exceptions, including any
			// thrown by IsDisabled, instead of passing them to the caller.
			try
			{
				if (IsDisabled) return;

				OnBeforeOperation();
				OfflineSettingsManager.RestoreSingleDefault(path, name);
			}
			catch (Exception ex)
			{
				Log.Error(ex);
			}
		}

		public void RestoreDefaults(string path)
		{
			if (IsDisabled) return;

			OnBeforeOperation();
			OfflineSettingsManager.RestoreDefaults(path);
		}

		public bool IsAlive()
		{
			return true;
		}

		/// <summary>
		/// Checks run in order, so failure mode (3) wins over a loaded context (4), which wins over
		/// unknown credentials (1). For example, a user with no credentials but a loaded context
		/// gets 4. Any exception gives 0.
		/// </summary>
		public int GetStatusCode()
		{
			try
			{
				if (Integrity.IsInFailureMode()) return 3;
				if (ContextManager.Current.HasContext) return 4;
				if (CredentialManager.CurrentUserId == CredentialManager.UnknownUser) return 1;
				return 2;
			}
			catch (Exception ex)
			{
				Log.Error("Error determining Atlas Settings Server status", ex);
				return 0;
			}
		}

		/// <summary>
		/// The setting is checked before failure mode, so when both hold, only the setting
		/// warning's timer is restarted.
		/// </summary>
		private bool IsDisabled
		{
			get
			{
				// we can disable in the future
				if (Config.ShouldDisableServer)
				{
					DisabledBySettingTrigger.StartWaiting();
					return true;
				}

				if (Integrity.IsInFailureMode())
				{
					DisabledByFailureTrigger.StartWaiting();
					return true;
				}

				return false;
			}
		}

		private static void WarnDisabledBySetting()
		{
			Log.Warn("AtlasSettings is disabled by an internal setting");
		}

		private static void WarnDisabledByFailure()
		{
			Log.Warn("AtlasSettings is disabled due to repeated failures.  Try shutting down, clearing local cache files, and reauthenticating.");
		}

		private void OnBeforeOperation()
		{
			OfflineSettingsManager.ConfirmCurrentUser();
		}

		public string OperationStart(string serializedStartArgs)
		{
			return CompletionMonitor.Instance.OperationStart(serializedStartArgs);
		}

		public void OperationEnd(string operationId, string serializedEndArgs = null)
		{
			CompletionMonitor.Instance.OperationEnd(operationId, serializedEndArgs);
		}

		public string Command(string args)
		{
			return "not implemented";
		}
	}
}
