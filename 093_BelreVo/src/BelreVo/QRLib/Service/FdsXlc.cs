/*
 * Sends a JSON command string to a native library and reports whether the call succeeded, and
 * defines the request and reply types used around such calls. FdsXlc.FctCommand forwards to one
 * static FdsXlcDllWrapper. On first use, the wrapper reads the user's configuration, picks a
 * library path by process bitness and loads it. It then looks up the exported FctCommand entry and
 * calls it with both strings marshalled as BSTRs. Query, Action and Parameters are shaped for
 * Newtonsoft.Json serialization, and RemoteFctCommandFactory hands out one shared service whose
 * Execute parses a non-empty raw reply into a JObject.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using BelreVo.Interop.OnlineComponentsAPI;

namespace BelreVo.QRLib.Service
{
    public class Options
    {
        public string keyword { get; set; }
        public System.Object flag { get; set; }
        public IntPtr hwnd { get; set; }
    }

    public class FdsXlc
    {
        /// <summary>
        /// One wrapper for the whole process, so the native library is loaded at most once and
        /// stays loaded until this object is finalized.
        /// </summary>
        private static FdsXlcDllWrapper fdsXlcDllWrapper = new FdsXlcDllWrapper();

        /// <summary>
        /// Returns true only when the native call returns 0 or 1. A missing library or entry point
        /// makes the wrapper return -1, which gives false. Any exception, including a marshalling
        /// failure, also gives false, and jsonReply then holds whatever was written before it.
        /// </summary>
        public static bool FctCommand(string jsonCommand, ref string jsonReply)
        {
            try
            {
                int errorCode = FdsXlc.fdsXlcDllWrapper.CallFctCommand(jsonCommand, ref jsonReply);
                return (errorCode == 0 || errorCode == 1);
            }
            catch
            {
                return false;
            }
        }

        internal class FdsXlcDllWrapper
        {

            #region Native API
            // Declaration for the native functions
            [DllImport("kernel32.dll")]
            private static extern IntPtr LoadLibrary(string dllToLoad);

            [DllImport("kernel32.dll")]
            private static extern IntPtr GetProcAddress(IntPtr hModule, string procedureName);

            [DllImport("kernel32.dll")]
            private static extern bool FreeLibrary(IntPtr hModule);

            #endregion

            // Declaration for the API prototype
            [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
            delegate int FctCommand([MarshalAs(UnmanagedType.BStr)]string strJsonCommand, [MarshalAs(UnmanagedType.BStr)]ref string strJsonReply);

            /// <summary>
            /// Module handle from LoadLibrary; IntPtr.Zero until Init runs, and still zero if the
            /// load failed.
            /// </summary>
            IntPtr pDll;
            /// <summary>
            /// True once Init has run, whether or not the library actually loaded.
            /// </summary>
            bool bIsInit;

            public FdsXlcDllWrapper()
            {
                this.bIsInit = false;
                this.pDll = IntPtr.Zero;
            }
            /// <summary>
            /// Releases the module only if the load succeeded; because the wrapper is held in a
            /// static field, this normally happens at process shutdown.
            /// </summary>
            ~FdsXlcDllWrapper()
            {
                if (this.pDll != IntPtr.Zero)
                    FreeLibrary(this.pDll);
            }

            private void Init()
            {
                // Only init once
                if (this.bIsInit) return;
                // The flag is set before loading, so a failed load is not retried: pDll stays zero
                // and every later CallFctCommand returns -1.
                this.bIsInit = true;

                // Load fdsxlc dll
                var configFile = new ConfigFileClass();
                configFile.LoadFromUsersCurrentConfig(true);

                // Get the full path for FdsXlc
                string strFdsXlcPath;
                // A process can only load a native library of its own bitness, so a different
                // configured GUID, and hence a different path, is resolved for 64-bit and 32-bit
                // processes.
                if (Environment.Is64BitProcess)
                    strFdsXlcPath = configFile.GetFullPathFromGuid("{DF2FF82E-AFB0-4BA3-BFC9-7179C2FF498E}");
                else
                    strFdsXlcPath = configFile.GetFullPathFromGuid("{B2E330FD-C3BB-4c8d-BF5E-1C659DE30493}");

                // Load the C++ DLL
                this.pDll = LoadLibrary(strFdsXlcPath);
            }

            /// <summary>
            /// Instance overload that triggers Init on first use and then resolves the name against
            /// the loaded module; it returns IntPtr.Zero when no module is loaded or the name is
            /// not exported.
            /// </summary>
            private IntPtr GetProcAddress(string sProcedureName)
            {
                if (!this.bIsInit) Init();

                if (this.pDll != IntPtr.Zero)
                    return GetProcAddress(this.pDll, sProcedureName); // Find the function

                return IntPtr.Zero;
            }

            // Exposed API
            public int CallFctCommand(string jsonCommand, ref string jsonReply)
            {
                // The export is looked up again on every call instead of being cached.
                var pAddressOfFunction = GetProcAddress("FctCommand");
                if (pAddressOfFunction == IntPtr.Zero)
                    return -1;

                // Wraps the raw pointer in the Cdecl delegate declared above, so the BSTR
                // marshalling applies. The ref reply lets the native side hand back a newly
                // allocated string.
                FctCommand pFctCommand = (FctCommand)Marshal.GetDelegateForFunctionPointer(pAddressOfFunction, typeof(FctCommand));
                return pFctCommand.Invoke(jsonCommand, ref jsonReply);
            }
        }
    }

    /// <summary>
    /// Arguments of one command, with the keyword stored in the option dictionary under "keyword".
    /// The parameterless constructor leaves option null, so SetKeyword then returns false and
    /// Keyword returns "".
    /// </summary>
    class Parameters
    {
        // Members
        public string id;
        public string ShowModeOption;
        public Dictionary<string, string> option;
        public object reportopt;

        // constructor for V3 Service
        public Parameters(object reportopt_, string strKeyword)
        {
            id = "";
            ShowModeOption = "";
            reportopt = reportopt_;
            // The capacity of 10 is only an initial size, not a limit.
            option = new Dictionary<string, string>(10);
            SetKeyword(strKeyword);
        }

        public Parameters()
        { }

        public bool SetKeyword(string strKeyword)
        {
            if (this.option == null)  return false;

            option["keyword"] = strKeyword;
            return true;
        }

        public string Keyword()
        {
            if (this.option == null) return "";
            return option["keyword"];
        }
    }

    class Action
    {
        // Members
        public string action = "";
        public Parameters parameters;
    }

    /// <summary>
    /// Ordered list of actions that serializes as "command"; Keyword is kept for callers but
    /// excluded from the JSON.
    /// </summary>
    class Query
    {
        // Members
        public List<Action> command = new List<Action>(10);

        [JsonIgnore]
        public string Keyword { get; set; }

        // Methods
        public void Add(Action action)
        {
            // Only the first action added to an empty query with no keyword sets Keyword. For
            // example, adding A with keyword "x" and then B with "y" leaves Keyword as "x". The
            // action must carry non-null parameters.
            if (string.IsNullOrEmpty(this.Keyword) && this.command.Count == 0)
                this.Keyword = action.parameters.Keyword();
            this.command.Add(action);
        }
    }

    class RemoteFctParams {

        public RemoteFctParams(bool useFuelService) {
            this.serviceType = RemoteFctCommandFactory.ServiceType.eFuelService;
        }

        // Members
        public RemoteFctCommandFactory.ServiceType serviceType { get; set; }
    };

    // A factory class for IRemoteFctCommand objects
    static class RemoteFctCommandFactory
    {
        // Class members
        private static RemoteFctCommandFuelService remoteFctService;

        public enum ServiceType {
            [System.ComponentModel.Description("Remote call using FuelService")]
            eFuelService = 1
        }
                       
        // Create a IRemoteFctCommand object; the FuelService is always used
        public static IRemoteFctCommand RemoteFctService (ServiceType servicetype)
        {
            servicetype = ServiceType.eFuelService;
            if (servicetype == ServiceType.eFuelService) {
                // Created on the first request and then shared by every later caller.
                if (RemoteFctCommandFactory.remoteFctService == null)
                    RemoteFctCommandFactory.remoteFctService = new RemoteFctCommandFuelService();
                return RemoteFctCommandFactory.remoteFctService;
            }

            return null;
        }
    }

    /// <summary>
    /// Subclasses supply ExecuteImpl, which returns the raw reply text; callers go through Execute.
    /// </summary>
    abstract class IRemoteFctCommand
    {
        public class Result
        {
            public string rawValue;
            public Newtonsoft.Json.Linq.JObject parsedJson;
        };

        /// <summary>
        /// A null or empty raw reply leaves parsedJson null. Any other text goes to JObject.Parse,
        /// which throws if the text is not a valid JSON object, and that exception reaches the
        /// caller.
        /// </summary>
        public Result Execute(Query query)
        {
            Result result = new Result();
            result.rawValue = ExecuteImpl(query);
            if (result.rawValue != null && result.rawValue.Length > 0)
            {
                result.parsedJson = Newtonsoft.Json.Linq.JObject.Parse(result.rawValue);
            }
            return result;
        }

        abstract protected string ExecuteImpl(Query query);
    }
}
