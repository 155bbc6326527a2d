/*
 * Turns a dictionary of lookup arguments into a launch of one of three identifier-lookup modes,
 * then normalizes the reply into a list of identifier strings. Each step reads fields the previous
 * one set, so callers use BuildLaunchArgs, ConvertLaunchArgs, Run and PostRun in that order, then
 * read ListResults. For IL4, _runAppIdentifier stays null and Run opens an HtmlDialog whose JSON
 * reply becomes a List<string>. For the other modes, Run hands the flattened "KEY=VALUE" array to
 * RunApplication. PostRun accepts a List<string>, an object array of strings or the string "TRUE".
 */
using BelreVo.Interop.BelreVo_API;
using log4net;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.ConstrainedExecution;
using Newtonsoft.Json;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;
using System.Windows.Markup;
using System.Windows.Input;
using BelreVo.Platform.Presentation;
using BelreVo.Platform.Dialogs;
using BelreVo.Utilities.Atlas;

namespace SyneTia
{
    public class IdentifierLookupDlgException : Exception
    {
        public IdentifierLookupDlgException() : base() { }
        public IdentifierLookupDlgException(string message) : base(message) { }
        public IdentifierLookupDlgException(string message, Exception inner) : base(message, inner) { }
    }

    public class IdentifierLookupDlg
    {
        private static readonly ILog _log = LogManager.GetLogger(typeof(IdentifierLookupDlg));

        private BelreVo_API _fdsApi;

        /// <summary>
        /// A null value here makes Run take the HtmlDialog path; any other value is the application
        /// name passed to RunApplication.
        /// </summary>
        private string _runAppIdentifier;
        /// <summary>
        /// Passed by ref to RunApplication, so the call may replace the array; ConvertLaunchArgs
        /// must have filled it first.
        /// </summary>
        private object[] _runAppArgs;

        /// <summary>
        /// A private copy of the caller's arguments, so keys added by BuildLaunchArgs never reach
        /// the caller's dictionary.
        /// </summary>
        private Dictionary<string, string> _ilArgs;

        /// <summary>
        /// Raw outcome of Run: null, a List&lt;string&gt; from the IL4 dialog, or whatever
        /// RunApplication returned; PostRun interprets it.
        /// </summary>
        private object _objResult;

        /// <summary>
        /// Stays null until PostRun runs, and ListResults returns it as is.
        /// </summary>
        private List<string> _listResults;

        /// <summary>
        /// Thread that ShowMessageBox posts to; when null, the calling thread's dispatcher is used.
        /// </summary>
        public Dispatcher Dispatcher { get; set; }
        public IdentifierLookupDlg(BelreVo_API p_api)
        {
            this._fdsApi = p_api;
        }

        public IdentifierLookupDlg() : this(new BelreVo_APIClass()) { }

        /// <summary>
        /// Keys are added with Add, so dictArgs must not already hold RETURN, CALLED_FROM or the
        /// other keys a mode adds, or Add throws ArgumentException. ilType is matched by substring
        /// with IL4 checked first, so a value containing both "IL4" and "IL3" takes the IL4 branch.
        /// CALLED_FROM is wrapped in literal quote characters: WORKSTATION becomes "WORKSTATION".
        /// </summary>
        public void BuildLaunchArgs(string ilType, Dictionary<string, string> dictArgs, List<string> listInputIdents, string calledFrom="WORKSTATION")
        {
            // copy the dictionary of arguments
            this._ilArgs = new Dictionary<string, string>(dictArgs);
            
            // always set RETURN=TRUE to allow the identifier lookup dialog to return the result of the lookup
            this._ilArgs.Add("RETURN", "TRUE");

            if (ilType.Contains("IL4"))
            {
                // Identifier Lookup 4 is the most recent incarnation of the consolidated module for selecting multiple identifiers
                // It has a different launch modality from Identifer Lookup 3 or the Marquee lookup experience

                // do not need a _runAppIdentifier - will display IL dialog directly
                this._runAppIdentifier = null;

                // include "CALLED_FROM" argument
                _ilArgs.Add("CALLED_FROM", $"\"{calledFrom}\"");

                // if there are prepopulated identifiers, add those as input identifiers to the dialog
                if (listInputIdents.Count > 0)
                {
                    // Joins with single spaces and no trailing space: ["A","B","C"] yields "A B
                    // C".
                    string prepopulatedIdentifiers = string.Empty;
                    for (int idx = 0; idx < listInputIdents.Count; idx++)
                    {
                        prepopulatedIdentifiers += $"{listInputIdents[idx]}" + ((idx < listInputIdents.Count - 1) ? " " : "");
                    }

                    _ilArgs.Add("IL4_INPUT_IDS", prepopulatedIdentifiers);
                }

                if (Application.Current != null)
                {
                    // Get currently active window
                    Window currentlyActiveWindow = Application.Current.Windows.OfType<Window>().SingleOrDefault(x => x.IsActive);

                    if (currentlyActiveWindow != null)
                    {
                        // passing the caller window's handle as owner so that now Identifier Lookup window gets to be a child of the calling window
                        var windowInteropHelper = new WindowInteropHelper(currentlyActiveWindow);
                        var ownerHandle = windowInteropHelper.Handle;

                        // The indexer overwrites any OWNER_HWND the caller supplied; the handle is
                        // stored as decimal text, which prepareDialog parses back.
                        _ilArgs["OWNER_HWND"] = ownerHandle.ToString();
                    }
                }

            }
            else if (ilType.Contains("IL3"))
            {

                this._runAppIdentifier = "IDENTIFIER LOOKUP";

                // set IL3ONLY flag
                // - indicates that the DRM/Windows Workstation launch has an Identifier Lookup Dialog mode 
                // that does not include any tabs or lists for Marquee Universes
                this._ilArgs.Add("IL3ONLY", "\"TRUE\"");

                // include "CALLED_FROM" argument
                _ilArgs.Add("CALLED_FROM", $"\"{calledFrom}\"");

                // if there are prepopulated identifiers, add those as input identifiers to the dialog
                if (listInputIdents.Count > 0)
                {
                    string prepopulatedIdentifiers = string.Empty;
                    for (int idx = 0; idx < listInputIdents.Count; idx++)
                    {
                        prepopulatedIdentifiers += $"{listInputIdents[idx]}" + ((idx < listInputIdents.Count - 1) ? " " : "");
                    }

                    this._ilArgs.Add("IL3_INPUT_IDS", prepopulatedIdentifiers);
                }
            }
            else
            {
                this._runAppIdentifier = "MARQUEE IDENTIFIER LOOKUP";
                // This branch needs a USE_MARQUEE_LOOKUP key in dictArgs, or the indexer throws
                // KeyNotFoundException; only the exact text "TRUE" selects MIL_USE_NEW, so "true"
                // gets the tab list.
                if (this._ilArgs["USE_MARQUEE_LOOKUP"] == "TRUE")
                {
                    this._ilArgs.Add("MIL_USE_NEW", "TRUE");
                }
                else
                {
                    // Tab names are separated by tab characters.
                    this._ilArgs.Add("TAB_LIST", "Database\tIndex\tIndustry\tGeography\tTextual\tTarget\tCustom");
                    this._ilArgs.Add("TAB_SIG", "MarqueeUniverseLookupTabList");
                }
            }
        }

        public void ConvertLaunchArgs()
        {
            // Each pair becomes one "KEY=VALUE" string with no escaping, e.g. RETURN becomes
            // "RETURN=TRUE".
            this._runAppArgs = this._ilArgs.Select(arg => (object)string.Format("{0}={1}", arg.Key, arg.Value)).ToArray();
        }

        /// <summary>
        /// BeginInvoke queues the box and returns at once, so it shows only when the dispatcher's
        /// thread processes its queue.
        /// </summary>
        internal void ShowMessageBox(string title, string message)
        {
            (Dispatcher ?? Dispatcher.CurrentDispatcher).BeginInvoke(new Action(() => {
                var dialog = new StyledMessageBox { Title = title, Message = message };
                dialog.ShowDialog();
            }));
            
        }

        public void Run()
        {
  
            if (this._runAppIdentifier != null)
            {
                try
                {
                    // This check only logs; with a null _fdsApi the null-conditional call leaves
                    // _objResult null.
                    if (_fdsApi == null && StandaloneUtilities.ShouldUseIdLookup4())
                    {
                        _log.Error("Attempt to use Identifier Lookup 3 in Standalone Office and/or IL4 mode");
                    }
                    this._objResult = this._fdsApi?.RunApplication(this._runAppIdentifier, ref this._runAppArgs);
                }
                catch(Exception e)
                {
                    _log.Error("Exception throw by call to RunApplication when attempting to launch Identifier Lookup from WPF IDWidget", e);
                    ShowMessageBox("Error Message", "An error occured when attempting to open Identifier Lookup. If this error persists, please contact your BelreVo consultant.");
                }
            }
            else
            {
                // When IL4 is in use and GetOnline is false, Run returns without setting
                // _objResult.
                if (StandaloneUtilities.ShouldUseIdLookup4() && !StandaloneUtilities.GetOnline())
                {
                    Log.Warn("Authentication failed, possibly due to user cancel");
                    return;
                }
                var result = "";

                // DialogResult is read inside the using block because the dialog is disposed when
                // it ends.
                using (HtmlDialog dlg = prepareDialog(_ilArgs)) {
                    dlg.ShowModal();
                    result = dlg.DialogResult;
                }

                // parse result into list of strings
                if (string.IsNullOrWhiteSpace(result))
                {
                    this._objResult = null;
                    _log.Error("IL4 dialog result was null or empty");
                    return;
                }

                List<string> identifiersSelected = null;
                try
                {
                    // The reply must be a JSON array of strings: ["A","B"] gives a two-item list,
                    // while malformed text throws and is caught below.
                    identifiersSelected = JsonConvert.DeserializeObject<List<string>>(result);
                }
                catch (Exception e)
                {
                    this._objResult = null;
                    _log.Error(message: "Failed to parse IL4 dialog result JSON array into a list of strings. Please check the format.",e);
                    return;
                }

                if (identifiersSelected == null)
                {
                    this._objResult = null;
                    _log.Error("Parsing IL4 dialog result succeeded, but the deserialized object is null.");

                }

                this._objResult = identifiersSelected;

                return;
            }
        }

        /// <summary>
        /// The whole argument dictionary, OWNER_HWND included, is serialized into Argument as one
        /// JSON object. If any setup step throws, the dialog is disposed before rethrowing; on
        /// success the caller owns it and must dispose it.
        /// </summary>
        private HtmlDialog prepareDialog(Dictionary<string, string> args)
        {
            if (args == null) {
                throw new ArgumentNullException(nameof(args));
            }
            var dialog = new HtmlDialog();

            try {
                dialog.Service = "identifierlookupfusion-my";
                dialog.Url = "/workstation-dialog";
                dialog.StartHidden = true;
                dialog.Argument = JsonConvert.SerializeObject(args);

                if (args.ContainsKey("OWNER_HWND")) {
                    string ownerHwnd = args["OWNER_HWND"];
                    bool convertSuccessful = true;
                    int ownerHwndValue = 0;
                    try {
                        // A handle above Int32.MaxValue, such as "4294967296", raises
                        // OverflowException, and the dialog then opens with no owner.
                        ownerHwndValue = Convert.ToInt32(ownerHwnd);
                    }
                    catch (Exception e) when (e is FormatException || e is OverflowException) {
                        convertSuccessful = false;
                        _log.Error("Attempted to start Identifier Lookup with OWNER_HWND argument, but the value of this argument could not be converted to a valid windows Hwnd", e);
                    }

                    if (convertSuccessful) {
                        dialog.Owner = new IntPtr(ownerHwndValue);
                    }
                }

                return dialog;
            }
            catch (Exception) {
                dialog.Dispose();
                throw;
            }

        }
        /// <summary>
        /// _listResults is reset to a new empty list first, so ListResults is non-null after
        /// PostRun even when the result is null or unrecognized.
        /// </summary>
        public void PostRun()
        {
            this._listResults = new List<string>();

            if (this._objResult == null)
            {
                _log.Error("Value returned from IdentifierLookup was null");
                return;
            }
            else if (this._objResult is string && string.Equals(this._objResult as string, "TRUE"))
            {
                return;
            }
            else if (this._objResult is List<string>)
            {
                // The same list instance is kept, not copied.
                this._listResults = this._objResult as List<string>;
            }
            else if (this._objResult is object[])
            {
                object[] array = this._objResult as object[];
                // Strings are added in order until the first non-string element; then PostRun
                // stops and keeps what it has: {"A", 5, "B"} yields ["A"].
                foreach (object o in array)
                {
                    string s = o as string;
                    if (s == null)
                    {
                        _log.Error("Expected IdentifierLookup return value to be an array of strings, but encountered unknown type in array");
                        return;
                    }
                    else
                    {
                        this._listResults.Add(s);
                    }
                }
            }
        }

        public List<string> ListResults
        {
            get
            {
                return this._listResults;
            }
        }
    }
}
