using BelreVo.Interop.OnlineComponentsAPI;
using Newtonsoft.Json;
using System;
using System.Runtime.InteropServices;

namespace BelreVo.QRLib.Service
{
	// used to serialize the command to the fdsxlc Dll
	public class Options
	{
		public string keyword { get; set; }
		public object flag { get; set; }
		public IntPtr hwnd { get; set; }
	}
	public class FdsXlc
	{
		// Wrapper handles the direct call of the fdsxlc DLL
		private static FdsXlcDllWrapper fdsXlcDllWrapper = new FdsXlcDllWrapper();
		// function to execute command from the fall back mode, which bypasses fuel service
		public static bool FctCommand(string jsonCommand, ref string jsonReply)
		{
			try
			{
				int nStatus = fdsXlcDllWrapper.CallFctCommand(jsonCommand, ref jsonReply);
				// Status 0 and 1 both count as success. Any other code, including -1 when the
				// entry point cannot be found, returns false.
				return ((nStatus == 0) || (nStatus == 1)) ? true : false;
			}
			catch
			{
				// Every failure, including a DLL that fails to load, is turned into false; no
				// exception reaches the caller.
				return false;
			}
		}
		// wrapper for interop to call the fdsxlc dll directly, used as fall back from fuel service
		internal class FdsXlcDllWrapper
		{
			// imports of the dll entry points
			[DllImport("kernel32.dll")]
			private static extern IntPtr LoadLibrary(string dllToLoad);

			[DllImport("kernel32.dll")]
			private static extern IntPtr GetProcAddress(IntPtr hModule, string procedureName);

			[DllImport("kernel32.dll")]
			private static extern bool FreeLibrary(IntPtr hModule);

			// constructor
			public FdsXlcDllWrapper()
			{
				// The wrapper is a single static instance, so the library is loaded at most once
				// per process and is freed only when the finalizer runs.
				bIsInit = false;
				pDll = IntPtr.Zero;
			}
			// release the dll, called from the destructor
			~FdsXlcDllWrapper()
			{
				if (pDll != IntPtr.Zero)
					FreeLibrary(pDll);
			}

			// one time initialization of the interop native dll
			private void Init()
			{
				if (bIsInit) return;

				// The flag is set before the load attempt, so a failed LoadLibrary is never
				// retried; every later call then returns IntPtr.Zero and -1.
				bIsInit = true;
				ConfigFileClass cfg = new ConfigFileClass();
				cfg.LoadFromUsersCurrentConfig(true);

				// guid based on whether this process runs on x64 or x86
				string fdsXlcGuid = (Environment.Is64BitProcess) ? "{DF2FF82E-AFB0-4BA3-BFC9-7179C2FF498E}" : "{B2E330FD-C3BB-4c8d-BF5E-1C659DE30493}";
				// Each bitness has its own GUID, so a 32-bit process never resolves to the 64-bit
				// library, or the reverse.
				string fdsXlcPath = cfg.GetFullPathFromGuid(fdsXlcGuid);
				pDll = LoadLibrary(fdsXlcPath);
			}
			// direct call of the GetProcAddress
			private IntPtr GetProcAddress(string sProcedureName)
			{
				if (bIsInit == false)
					Init();

				if (pDll != IntPtr.Zero)
				{
					return GetProcAddress(pDll, sProcedureName);
				}
				return IntPtr.Zero;
			}
			// fdsxlc dll entry point definition
			[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
			delegate int FctCommand([MarshalAs(UnmanagedType.BStr)] string strJsonCommand, [MarshalAs(UnmanagedType.BStr)] ref string strJsonReply);

			public int CallFctCommand(string jsonCommand, ref string jsonReply)
			{
				IntPtr addr = GetProcAddress("FctCommand");
				if (addr == IntPtr.Zero)
					return -1;

				// The delegate is built again on every call. Both strings are marshalled as BSTR
				// because the native export expects BSTR arguments.
				FctCommand fctCommand = (FctCommand)Marshal.GetDelegateForFunctionPointer(addr, typeof(FctCommand));
				return fctCommand(jsonCommand, ref jsonReply);
			}

			private IntPtr pDll;
			private bool bIsInit;
		}
	}
}
