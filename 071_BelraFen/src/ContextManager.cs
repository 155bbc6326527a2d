using System;
using BelreVo.Utilities.Atlas;

namespace BelraFen
{
	public class ContextChangedEventArgs : EventArgs
	{
		public readonly Context OldContext;
		public readonly Context NewContext;

		public ContextChangedEventArgs(Context oldContext, Context newContext)
		{
			OldContext = oldContext;
			NewContext = newContext;
		}
	}

	internal class ContextManager : IContextManager, ITestableContextManager
	{
		private class UpdaterPassThrough : IUpdater
		{
			public Context GetNewContext()
			{
				return Updater.GetNewContext();
			}

			public void SyncWithServerAsync()
			{
				Updater.SyncWithServerAsync();
			}
		}

		private static ContextManager _instance;
		private object _contextAccessLock = new object();
		protected Context _context;
		private bool _shouldSkipLoadFromLocal;
		private ILocalStore _local;
		private IUpdater _updater;

		public event EventHandler<ContextChangedEventArgs> ContextChanged;

		internal ContextManager(ILocalStore local, IUpdater updater)
		{
			_local = local;
			_updater = updater;
		}

		public static IContextManager Current
		{
			get
			{
				// Lazy creation is not locked, so concurrent first calls may each build an
				// instance.
				if (_instance == null)
				{
					_instance = new ContextManager(new Persister(), new UpdaterPassThrough());
				}

				return _instance;
			}
		}

		public bool HasContext
		{
			get
			{
				return _context != null;
			}
		}

		/// <summary>
		/// Never returns null unless errors are thrown.
		/// </summary>
		/// <returns></returns>
		public Context GetContext()
		{
			// dirty read: no locking required if property has already been assigned
			var current = _context;
			// Fast path without the lock; the lock and the second null check keep Init from
			// running twice when the context is still null.
			if (current != null) return current;

			lock (_contextAccessLock)
			{
				if (_context == null)
				{
					Init();
				}

				return _context;
			}
		}

		public void SetContext(Context newContext)
		{
			if (newContext == null)
				throw new ArgumentNullException("newContext");

			SetContextImpl(newContext);
		}

		private void SetContextImpl(Context newContext, bool shouldFireChangeEvent = true)
		{
			if (newContext != null)
			{
				// Once any context is set, a later Init will not reload from the local store,
				// which could otherwise be stale.
				_shouldSkipLoadFromLocal = true;
			}

			var oldContext = _context;
			_context = newContext;

			// Compares references, so setting the same instance again raises no event; handler
			// exceptions are logged so the change still sticks.
			if (shouldFireChangeEvent && oldContext != newContext)
			{
				var handler = ContextChanged;
				if (handler != null)
				{
					try
					{
						handler(this, new ContextChangedEventArgs(oldContext, newContext));
					}
					catch (Exception ex)
					{
						Log.Error(ex);
					}
				}
			}
		}

		public void Preload()
		{
			lock (_contextAccessLock)
			{
				Init(true);
			}
		}

		/// <summary>
		/// Only lightweight operations if isPreload is set.
		/// (that is, don't pop up message boxes)
		/// </summary>
		/// <param name="isPreload"></param>
		private void Init(bool isPreload = false)
		{
			Context localContext = null;
			if (!_shouldSkipLoadFromLocal)
			{
				// The flag is set before loading, so the local store is tried at most once even if
				// loading fails.
				_shouldSkipLoadFromLocal = true;
				localContext = GetFromLocal();
			}

			if (localContext != null)
			{
				SetContextImpl(localContext, false);
				// Local data is served at once; server freshness is checked in the background.
				_updater.SyncWithServerAsync();
			}
			else
			{
				// Backup plan: first time up, ask the server; if that times out, use defaults

				// Note that we could accidentally pop up the login box now (because the get server
				// settings calls GetCachedCredentialsWithoutLogin...
				if (isPreload && GetCachedCredentialsWithoutLogin() == null)
				{
					// During preload, skip the server when no cached credentials exist, because
					// fetching could show a login prompt.
					return;
				}
				ResetFromServer();
			}
		}

		protected virtual CredentialDetails GetCachedCredentialsWithoutLogin()
		{
			try
			{
				return CredentialManager.CachedCredentials();
			}
			catch (Exception e)
			{
				Log.Error(e);
				return null;
			}
		}

		private Context GetFromLocal()
		{
			try
			{
				return _local.GetPersistedContext();
			}
			catch (Exception e)
			{
				Log.Error(e);
				return null;
			}
		}

		public virtual void ResetFromServer()
		{
			try
			{
				// Timeouts are rolled at a fairly low level (both in SettingsServices and ALVATECAdmin)
				var newContext = _updater.GetNewContext();
				if (newContext == null)
				{
					throw new Exception("No results returned from call to get new context from server.");
				}
				SetContextImpl(newContext);
			}
			catch (Exception e)
			{
				Log.Error(e);
				// On failure the context becomes null, so GetContext returns null here.
				SetContextImpl(null);
			}
		}

		Context ITestableContextManager.GetPrivateContext()
		{
			return _context;
		}

		void ITestableContextManager.SetPrivateContext(Context newContext)
		{
			_context = newContext;
		}
	}
}
