/*
 * Wraps a lazily created COM API object so callers can run, start or fetch data through it, with
 * each of those calls serialized by one lock. GetAPI creates the object on first use, registers it
 * under an internal name, and brings it online whenever it is not. AllowSetForegroundWindow
 * separately creates a second instance, retrying on two COM errors, and grants foreground rights
 * to the process id it reports.
 */
using BelreVo.Interop.BelreVo_API;
using BelreVo.Utilities.Atlas;
using System;
using System.Runtime.InteropServices;

namespace ScriptBuilder
{
	internal class ScriptBuilderApiCaller
	{
		/// <summary>
		/// HRESULT returned if an operation is unable to find the specified Wbem object. Synonymous with WBEM_E_NOT_FOUND.
		/// </summary>
		private const int WbemENotFoundCOMExceptionErrorCode = unchecked((int)0x80041002);

		/// <summary>
		/// HRESULT returned if a provider failure occurs. Synonymous with WBEM_E_PROVIDER_FAILURE.
		/// </summary>
		private const int WbemEProviderFailureErrorCode = unchecked((int)0x80041004);

		private BelreVo_API _fqlapi;

		private IBelreVo2 _fdsapi;

		private object _threadLock;

		public ScriptBuilderApiCaller()
		{
			_fqlapi = null;
			_fdsapi = null;
			_threadLock = new object();
		}

		public object RunApp(string bsApp, ref object[] ppsaArgs)
		{
			lock (_threadLock)
			{
				return ((IBelreVo)GetAPI()).RunApplication(bsApp, ref ppsaArgs);
			}
		}

		public object FetchData(string bsTkr, string bsReq, ref object[] ppsaArgs)
		{
			lock (_threadLock)
			{
				return ((IBelreVo)GetAPI()).FetchData(bsTkr, bsReq, ref ppsaArgs);
			}
		}

		/// <summary>
		/// Has no lock of its own, so it depends on callers holding _threadLock.
		/// </summary>
		private BelreVo_API GetAPI()
		{
			if (_fqlapi == null)
			{
				_fqlapi = new BelreVo_APIClass();
				((IBelreVoAPIInternal)_fqlapi).Internal("ScriptBuilder2");
			}
			if (!((IBelreVo)_fqlapi).IsOnline)
			{
				((IBelreVo)_fqlapi).GetOnline();
			}
			return _fqlapi;
		}

		public void StartApp(string bsApp, ref object[] ppsaArgs)
		{
			lock (_threadLock)
			{
				BelreVo_API api = GetAPI();
				// If the call replaces the array, the caller's ppsaArgs is not updated, because
				// only the local copy is passed by ref.
				object[] ppsaArgs2 = ppsaArgs;
				((IBelreVo)api).StartApplication(bsApp, ref ppsaArgs2);
			}
		}

		public void AllowSetForegroundWindow()
		{
			int retries;
			// A missing or non-integer value gives 3 attempts; zero or a negative value skips the
			// loop and throws.
			if (!int.TryParse(Environment.GetEnvironmentVariable("ICS_ONLINE_RETRIES", EnvironmentVariableTarget.User), out retries))
			{
				retries = 3;
			}

			// An instance kept from an earlier call skips the loop.
			for (int i = 0; _fdsapi == null && i < retries; i++)
			{
				try
				{
					_fdsapi = new BelreVo_APIClass();
					_fdsapi.GetOnline();
					// A null or non-uint result becomes 0, so no grant is made.
					uint pid = (_fdsapi.PeekFENDEMEX("<pid/>") as uint?).GetValueOrDefault();
					if (pid != 0)
					{
						User32.AllowSetForegroundWindow(pid);
					}
				}
				catch (COMException e)
				{
					if (e.ErrorCode == WbemENotFoundCOMExceptionErrorCode
						|| e.ErrorCode == WbemEProviderFailureErrorCode)
					{
						// Clearing the field makes the loop try again; with 3 retries, a failure
						// at i = 0 logs 2 left.
						_fdsapi = null;
						Log.Error($"Could not get IBelreVo2. Number of retries left: {retries - i - 1}");
					}
					else
					{
						throw;
					}
				}
			}

			if (_fdsapi == null)
			{
				throw new InvalidComObjectException("Could not get IBelreVo2.");
			}
		}

		private static class User32
		{
			[DllImport("user32.dll", EntryPoint = "AllowSetForegroundWindow")]
			public static extern bool AllowSetForegroundWindow(uint pid);
		}
	}
}
