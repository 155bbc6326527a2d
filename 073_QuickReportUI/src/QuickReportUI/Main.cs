/*
 * Handles one JSON command per call and returns a JSON result string. QRUIApp.FctCommand creates a
 * single QRUIAppImpl on first use. Its FctCommand checks that the action is invoke, parses the
 * owner window handle, copies the option object into a dictionary, normalizes the keyword and
 * loads repository settings into the Repository singleton, which also sets the thread culture.
 * FctCommandImpl then lets InitEngine pick a handler by keyword. When that handler supplies a
 * dialog, it is shown modally under the parent handle while matching top-level windows are hooked
 * to refocus it. The clicked id and report options are serialized through ReturnValue, and
 * exceptions inside that step become an E_FAIL result.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Windows;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Windows.Interop;

using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Windows.Forms;
using BelreVo.Utilities.Atlas;
using log4net;

using BelreVo.QRLib.Service;
using BelreVo.QRLib.Report;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Browser.JavascriptRegistration;


namespace QuickReportUI
{
    /// <summary>
    /// Only one instance exists per process, because QRUIApp keeps it in a static field and reuses
    /// it for every command.
    /// </summary>
    class QRUIAppImpl
    {
        /// <summary>
        /// Used only by the catch block in FctCommand, which logs the exception before showing the
        /// warning box.
        /// </summary>
        static readonly ILog Log = LogManager.GetLogger(typeof(QRUIAppImpl));

        /// <summary>
        /// Only InitEngine's browser branch assigns this field. FctCommandImpl resets it to null
        /// before and after each command, so a dialog from an earlier call is never shown again.
        /// </summary>
        private System.Windows.Window dlg;
        
        public QRUIAppImpl()
        {

        }

        /// <summary>
        /// Copies each top-level property into the dictionary and overwrites keys that already
        /// exist. String tokens are stored as their raw text. Any other token is stored through
        /// ToString, so 5 becomes "5" and a nested object becomes its JSON text. A null object
        /// leaves the dictionary unchanged. The dictionary may be null only when the object has no
        /// properties.
        /// </summary>
        private void InitDictionary(Dictionary<string, string> dictionary, JObject jobject)
        {
            if (jobject != null)
            {
                foreach (JProperty token in jobject.Properties())
                {
                    if (token.Value.Type == JTokenType.String)
                    {
                        dictionary[token.Name] = (string)token.Value;
                    }
                    else
                    {
                        dictionary[token.Name] = token.Value.ToString();
                    }
                }
            }
            
        }

        /// <summary>
        /// Returns early when there is no repository or no Config token, and in that case the
        /// thread culture is not changed either. This runs in FctCommand outside its try block, so
        /// an exception here (for example an unknown culture name) reaches the caller instead of
        /// becoming an E_FAIL result.
        /// </summary>
        private void InitRepository(JToken jRepository)
        {
            if (jRepository == null)
            {
                return;
            }

            JToken jRepositoryConfig = jRepository.SelectToken("Config");
            if (jRepositoryConfig == null)
            {
                return;
            }

            //Init Repository Config
            if (jRepositoryConfig.HasValues && Repository.Instance.Configuration == null)
            {
                // The dictionary is created only once, so later commands add to or overwrite keys
                // in the same singleton dictionary. If Config is an empty object, the dictionary
                // can stay null, and InitDictionary then loops over no properties.
                Repository.Instance.Configuration = new Dictionary<string, string>(10);
            }

            JObject jConfiguration = jRepositoryConfig as JObject;
            if (jConfiguration != null)
            {
                InitDictionary(Repository.Instance.Configuration, jConfiguration);

                // This config value is itself JSON text. An object under FuelServiceInfo was
                // turned into its JSON text by InitDictionary, and here it is parsed back into a
                // typed object. When the key is absent, any FuelServiceInfo from an earlier
                // command is kept.
                string sFuelServiceInfo = Repository.Instance.GetConfig("FuelServiceInfo", null);
                if (sFuelServiceInfo != null)
                {
                    Repository.Instance.FuelServiceInfo = JsonConvert.DeserializeObject<FuelServiceInfo>(sFuelServiceInfo);
                }
            }
            // Falls back to "en-US" when Config has no lang key. Both the formatting culture and
            // the UI culture are set on the current thread, which also shows the dialog later in
            // this call.
            CultureInfo cultureinfo = new CultureInfo(Repository.Instance.GetConfig("lang", "en-US"));
            Thread.CurrentThread.CurrentCulture = cultureinfo;
            Thread.CurrentThread.CurrentUICulture = cultureinfo;
        }

        
        /// <summary>
        /// Dispatches on the normalized keyword. Each of the first three branches runs its service
        /// during this call and only hands back the options and view model. Only the browser branch
        /// returns a dialog to show. An unknown keyword leaves every output null, so FctCommandImpl
        /// returns an empty dialog id and no report options.
        /// </summary>
        private void InitEngine(Dictionary<string, string> option, string stKeyword, string stReportOpt, ref ReportOpt reportOpt, ref System.Windows.Window dlg, ref DlgOption_ViewModel idlgoption, ref bool bEarlyExit)
        {
            if (stKeyword == "fuelservice")
            {
                FuelServiceState fuelServiceState = new FuelServiceState();
                fuelServiceState.GetNewState();
                reportOpt = fuelServiceState;
                idlgoption = fuelServiceState.DlgOptionViewModel;
            }

            else if (stKeyword == "qrfuelservice")
            {
                // The report option text is the JSON of the reportopt parameter, so its shape must
                // match the target type of each branch.
                FuelServiceState fuelServiceState = JsonConvert.DeserializeObject<FuelServiceState>(stReportOpt, new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore });
                fuelServiceState.CallQRFuelService();
                reportOpt = fuelServiceState;
                idlgoption = fuelServiceState.DlgOptionViewModel;
            }
            else if (stKeyword == "qr_service")
            {
                QRRequestsOpt qrRequestsOpt = JsonConvert.DeserializeObject<QRRequestsOpt>(stReportOpt, new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore });
                QRRequestsService qrRequestsService = new QRRequestsService(qrRequestsOpt);
                qrRequestsService.RunInvokeService();
                reportOpt = qrRequestsOpt;
                idlgoption = qrRequestsService.DlgOptionViewModel;
            }
            else if (stKeyword == "qrbrowser")
            {
                OptQRBrowser optQRBrowser = JsonConvert.DeserializeObject<OptQRBrowser>(stReportOpt, new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore });
                // The dialog and the controller refer to each other. The dialog gets the
                // controller through SetController, and the controller keeps the dialog so it can
                // close it when the page reports a status. Both links must exist before
                // ShowDialog.
                QRBrowserDlg qrBrowserDlg = new QRBrowserDlg(optQRBrowser.BrowserState, optQRBrowser.BrowserDebug);
                QRBrowserCtrl qrBrowserCtrl = new QRBrowserCtrl(optQRBrowser, qrBrowserDlg);
                qrBrowserDlg.SetController(qrBrowserCtrl);
                dlg = qrBrowserDlg;
                reportOpt = optQRBrowser;
                idlgoption = optQRBrowser.DlgOptionViewModel;
            }
         
        }
        /// <summary>
        /// Runs the chosen engine, shows its dialog modally if there is one, and then builds the
        /// result. It returns only after the dialog has closed, so the view model's clicked id is
        /// final by the time it is read.
        /// </summary>
        private string FctCommandImpl(Dictionary<string, string> option, ref string stReportOpt, Parent parent)
        {

            //get output parameters
            ReportOpt reportOpt = null;

            dlg = null;
            
            //inner variables
            DlgOption_ViewModel idlgoption = null;
            // This key is always present, because FctCommand writes the normalized keyword back
            // before calling here.
            string stKeyword = option["keyword"];

            ReturnValue retval = new ReturnValue();
            retval.hr = ReturnValue.S_OK; 
            retval.stderr = "";

            bool bEarlyExit = false;
            InitEngine(option, stKeyword, stReportOpt, ref reportOpt, ref dlg, ref idlgoption, ref bEarlyExit);
            if (bEarlyExit)
                return retval.ToJson();
            //show dialog and wait
            if (dlg != null)
            {
                // The window setup runs on the dialog's dispatcher thread. The minimize button is
                // removed in the Loaded handler because the native handle that mainHelpers edits
                // exists by then.
                dlg.Dispatcher.Invoke(new System.Action(() =>
                {
                    dlg.ShowInTaskbar = false;

                    //Handle loaded events
                    dlg.Loaded += delegate(object o, RoutedEventArgs e)
                    {
                        mainHelpers.DisableMinimizeButton(dlg);
                    };

                }));

                // Setting the owner before ShowDialog keeps the dialog above the parent window. It
                // also lets the catch in FctCommand find the open dialog and close it.
                parent.SetDialog(dlg);

                // The hooks live only while ShowDialog blocks. Disposing the list afterwards
                // releases every hooked handle.
                using (new ExcelWindowList(dlg))
                {
                    dlg.ShowDialog();
                }
            }


            // With no view model the id is "". A null clicked id becomes "IDCANCEL". For the
            // browser keyword, the options constructor already sets "IDCANCEL", so closing the
            // window without a page status also gives IDCANCEL.
            string dlgResult = idlgoption == null ? "" : idlgoption.stClickedId;
            if (dlgResult == null)
                dlgResult = "IDCANCEL";

            dlg = null;

            retval.value.dialogid = dlgResult;
            retval.value.reportopt = reportOpt;

            return retval.ToJson();
        }





        /// <summary>
        /// Expects {"command":[{"action":..., "parameters":{"reportopt":..., "Parent":...,
        /// "option":{"keyword":...}, "repository":{"Config":{...}}}}]}. Action matching ignores
        /// case. Parsing and setup happen before the try block, so a missing member throws to the
        /// caller rather than producing an E_FAIL result.
        /// </summary>
        public void FctCommand(string stCommand, out string stResult)
        {
            JObject inputJson = JObject.Parse(stCommand);
            string action = (string)inputJson["command"][0]["action"];

            if (!action.ToLower().Equals("invoke"))
            {
                ReturnValue retval = new ReturnValue();
                retval.hr = ReturnValue.E_FAIL;
                retval.stderr = "Unknown action keyword: '" + action + "'";
                retval.value.dialogid = "IDCANCEL";

                stResult = retval.ToJson();
                return;
            }

            // The reportopt token is turned back into JSON text, which the chosen engine
            // deserializes into its own option type.
            string stReportOpt = inputJson.SelectToken("command[0].parameters.reportopt").ToString();

            string sParent = (string)inputJson.SelectToken("command[0].parameters.Parent");

            IntPtr hParent;
            // Parent is a hex window handle. Up to 8 characters are parsed as Int32; only longer
            // strings reach the Int64 branch. For example, "1A2B" gives 0x1A2B.
            if (sParent != null && sParent.Length <= 8)
            {
                // An eight-digit value whose first digit is 8 or higher, such as "80000000",
                // parses as a negative Int32 before it is converted to IntPtr.
                hParent = (IntPtr)Convert.ToInt32(sParent, 16);
            }
            else if (sParent != null)
            {
                hParent = (IntPtr)Convert.ToInt64(sParent, 16);
            }
            else
            {
                // A zero handle makes Parent.SetDialog skip setting an owner.
                hParent = IntPtr.Zero;
            }

            //Dialog option contains keyword and computed state
            Dictionary<string, string> option = new Dictionary<string, string>();
            // The cast requires option to be an object or missing. If it is missing, the
            // dictionary stays empty and the keyword lookup below throws.
            InitDictionary(option, (JObject)inputJson.SelectToken("command[0].parameters.option"));

            string keyword = option["keyword"];
            if (keyword == null) keyword = "";
            else keyword = keyword.ToLower();
            // For example, "QRBrowser_R" is lowered to "qrbrowser_r" and trimmed to "qrbrowser",
            // which InitEngine then matches.
            if (keyword.EndsWith("_r")) //remove recursion
                keyword = keyword.Substring(0, keyword.Length - 2);
            option["keyword"] = keyword;

            // Repository settings and culture are loaded before the engine runs, so engine code
            // can read Repository.Instance during the same command.
            InitRepository(inputJson.SelectToken("command[0].parameters.repository"));

            Process.GetCurrentProcess();


            using (Parent parent = new Parent(hParent))
            {

                try
                {
                    stResult = FctCommandImpl(option, ref stReportOpt, parent);

                }
                catch(Exception e)
                {
                    // The message box is owned by the dialog when one was set, and that dialog is
                    // then closed. The E_FAIL result carries IDCANCEL and the empty stderr set by
                    // the Result constructor.
                    Log.Error("", e);
                    if (parent.Dialog() != null)
                    {
                        System.Windows.MessageBox.Show(parent.Dialog(), "Error: Quick Report has terminated with an unexpected error.", "Warning", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
                        parent.Dialog().Close();
                    }
                    else
                    {
                        System.Windows.MessageBox.Show("Error: Quick Report has terminated with an unexpected error.", "Warning", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
                    }
                    ReturnValue retval = new ReturnValue();
                    retval.hr = ReturnValue.E_FAIL;
                    retval.value.dialogid = "IDCANCEL";
                    stResult = retval.ToJson();
                }
            }

        }

        /// <summary>
        /// Swallows any exception thrown while starting the warm-up, so failure to preload never
        /// stops the caller.
        /// </summary>
        private static void PreInitXaml()
        {
            try
            {
                //Warm up the XAML parser asynchronously
                InitXamlParserAsync();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Loads a minimal, empty UserControl marked for asynchronous parsing. The parsed result is
        /// discarded, because only the parser's start-up work matters.
        /// </summary>
        private static void InitXamlParserAsync()
        {
            var stream = new MemoryStream(System.Text.Encoding.ASCII.GetBytes(
                "<UserControl x:SynchronousMode=\"Async\" \n" +
                "    xmlns=\"http://schemas.microsoft.com/winfx/2006/xaml/presentation\" \n" +
                "    xmlns:x=\"http://schemas.microsoft.com/winfx/2006/xaml\"> \n" +
                "</UserControl>"));

            var resizerReader = new System.Windows.Markup.XamlReader();
            resizerReader.LoadAsync(stream);
        }

        /// <summary>
        /// The method body is empty, so executing forwardCommand has no effect.
        /// </summary>
        public void Forward(object param)
        {
        }

    }

    /// <summary>
    /// Exposes the command entry point. The instance method and the static method both delegate to
    /// one lazily created QRUIAppImpl.
    /// </summary>
    public class QRUIApp : WpfComponentApplication, IFctCommand
    {
        private static QRUIAppImpl app;
        public static System.Windows.Input.ICommand forwardCommand;

        public QRUIApp()
        {
        }

        #region IFctCommand Members

        public string FctCommand(string stCommand)
        {
            string result;
            FctCommand(stCommand, out result);
            return result;
        }

        /// <summary>
        /// The first call creates the implementation and forwardCommand together. Every later call
        /// reuses them, along with the implementation's dlg field and the Repository singleton.
        /// </summary>
        public static void FctCommand(string stCommand, out string stResult)
        {
            if (app == null)
            {
                app = new QRUIAppImpl();
                forwardCommand = new BelreVo.QRLib.Report.RelayCommand((param) => app.Forward(param));
            }

            app.FctCommand(stCommand, out stResult);
        }
        #endregion
    }

    /// <summary>
    /// Hooks the Excel top level windows so that activating or restoring them
    /// brings the WPF modal dialog created by the Excel task pane back to the front.
    /// </summary>
    internal class ExcelWindow : System.Windows.Forms.NativeWindow
    {
        System.Windows.Window dialog;

        /// <summary>
        /// AssignHandle subclasses an existing window, so WndProc sees its messages until
        /// ReleaseHandle is called by ExcelWindowList.Dispose.
        /// </summary>
        public ExcelWindow(IntPtr hwnd, System.Windows.Window dialog_)
        {
            dialog = dialog_;
            AssignHandle(hwnd);
        }

        /// <summary>
        /// Even in the handled cases, the message still goes on to base.WndProc after Result is
        /// set, so default processing continues.
        /// </summary>
        protected override void WndProc(ref System.Windows.Forms.Message m)
        {
            switch (m.Msg)
            {

                // WM_ACTIVATEAPP: refocus the dialog when the window is activated
                case 0x1c:
                    // A nonzero WParam means the application is being activated. Deactivation
                    // passes through untouched.
                    if (m.WParam != IntPtr.Zero)
                    {
                        RefocusDialog();

                        m.Result = IntPtr.Zero;
                    }
                    break;
                // WM_SYSCOMMAND of type SC_RESTORE: refocus the dialog
                case 274:
                    // The low four bits of a system command's WParam are masked off before
                    // comparing, so only the command type is tested.
                    if ((m.WParam.ToInt32() & 0xfff0) == 0xF120)
                    {

                        RefocusDialog();

                        m.Result = IntPtr.Zero;
                    }
                    break;
            }
            base.WndProc(ref m);
        }

        /// <summary>
        /// Setting Topmost to true and then back to false raises the dialog above other windows
        /// without leaving it permanently on top.
        /// </summary>
        private void RefocusDialog()
        {
            if (dialog != null)
            {
                dialog.Activate();
                dialog.Show();
                dialog.Topmost = true;
                dialog.Topmost = false;
                dialog.Focus();
            }
        }
    }

    /// <summary>
    /// Helper class which returns a list of instances of Excel windows for hooking.
    /// </summary>
    internal class ExcelWindowList : System.IDisposable
    {
        /// <summary>
        /// Every window in the list refers to this same dialog and refocuses it.
        /// </summary>
        System.Windows.Window dialog;
        List<ExcelWindow> _lsExcelWindow = new List<ExcelWindow>();

        /// <summary>
        /// EnumWindows calls AddXLWindow once for each top-level window, synchronously, before the
        /// constructor returns. The list is therefore complete before ShowDialog starts.
        /// </summary>
        public ExcelWindowList(System.Windows.Window dialog_)
        {
            dialog = dialog_;
            WinApi.EnumWindows(AddXLWindow, IntPtr.Zero);
        }

        private bool AddXLWindow(IntPtr hwnd, IntPtr lParam)
        {
            string className = GetClassName(hwnd);
            // An exact, case-sensitive match on one of three class names decides which windows are
            // hooked.
            if (className == "XLMAIN" || className == "MS-SDIa" || className == "MS-SDIb")
            {
                _lsExcelWindow.Add(new ExcelWindow(hwnd, dialog));
            }
            // Returning true lets the enumeration continue over all windows.
            return true;
        }


        /// <summary>
        /// Reads up to 256 characters of the class name. A zero length or an exception gives "",
        /// which matches none of the class names.
        /// </summary>
        private string GetClassName(IntPtr hWnd)
        {
            try
            {
                StringBuilder x = new StringBuilder(256);
                int size = WinApi.GetClassName(hWnd, x, x.Capacity);
                return size > 0 ? x.ToString() : "";
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Releasing each handle stops the subclassing, so the windows no longer route messages
        /// through ExcelWindow after the dialog closes.
        /// </summary>
        void IDisposable.Dispose()
        {
            foreach (ExcelWindow wnd in _lsExcelWindow)
            {
                wnd.ReleaseHandle();
            }
        }

    }

    /// <summary>
    /// Class that represents the parent window.
    /// </summary>

    internal class Parent : IDisposable
    {
        /// <summary>
        /// Set by SetDialog. The catch in FctCommand reads it through Dialog().
        /// </summary>
        System.Windows.Window dialog;
        System.Windows.Interop.WindowInteropHelper wih;
        IntPtr hParent = IntPtr.Zero;

        public Parent(IntPtr hParent_)
        {
            hParent = hParent_;
        }

        void IDisposable.Dispose()
        {

        }

        /// <summary>
        /// Sets the native owner of the WPF window to the parent handle through
        /// WindowInteropHelper. A zero handle leaves the dialog without an owner.
        /// </summary>
        public void SetDialog(System.Windows.Window dlg)
        {
            dialog = dlg;
            wih = new WindowInteropHelper(dialog);
            if (hParent != IntPtr.Zero)
            {
                wih.Owner = hParent;
            }
        }

        public System.Windows.Window Dialog()
        {
            return dialog;
        }
    }

    class mainHelpers
    {
        const int GWL_STYLE = -16;
        const long WS_MINIMIZEBOX = 0x20000;

        /// <summary>
        /// Reads the window style, clears the minimize-box bit and writes the style back. For
        /// example, a style of 0x00CF0000 becomes 0x00CD0000.
        /// </summary>
        public static void DisableMinimizeButton(System.Windows.Window wnd)
        {
            var hwnd = new WindowInteropHelper(wnd).Handle;
            IntPtr ptr = WinApi.GetWindowLongPtr(hwnd, GWL_STYLE);

            // The style is read as 64 bits in a 64-bit process and as 32 bits otherwise. Style is
            // a long in both cases, so the long mask applies without truncation.
            var Style = IntPtr.Size == 8 ? ptr.ToInt64() : ptr.ToInt32();
            Style &= ~WS_MINIMIZEBOX;

            WinApi.SetWindowLongPtr(new HandleRef(wnd, hwnd), GWL_STYLE, new IntPtr(Style));
        }

        public static Newtonsoft.Json.Formatting GetJsonFormatting()
        {
            // No indentation, so each result is a single line of JSON.
            return Newtonsoft.Json.Formatting.None;
        }
    }

    /// <summary>
    /// Opt-in serialization writes only the result list, not the hr, stderr and value shortcuts.
    /// With default values ignored, a success result looks like
    /// {"result":[{"stderr":"","value":{"dialogid":"IDOK","reportopt":{...}}}]}, and hr 0 is
    /// omitted.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    class ReturnValue
    {
        public static int S_OK = 0;
        /// <summary>
        /// The hex literal is larger than int.MaxValue, so the unchecked cast stores it as a
        /// negative int.
        /// </summary>
        public static int E_FAIL = unchecked((int)0x80004005);



        /// <summary>
        /// Exactly one Result is created, and every shortcut property reads or writes result[0].
        /// </summary>
        public ReturnValue()
        {
            this.result = new List<Result>(1);
            this.result.Add(new Result());
        }

        [JsonProperty]
        List<Result> result
        {
            get;
            set;
        }

        public int hr
        {
            set { result[0].hr = value; }
        }
        public string stderr
        {
            set { result[0].stderr = value; }
        }
        public Result.Value value
        {
            get { return result[0].value; }
        }

        public class Result
        {
            public Result()
            {
                this.hr = 0;
                this.stderr = "";
                this.value = new Value();
            }
            public int hr
            {
                get;
                set;
            }
            public string stderr
            {
                get;
                set;
            }
            public Value value
            {
                get;
                set;
            }

            public class Value
            {
                public Value()
                {
                    this.dialogid = "";
                    this.reportopt = null;
                }

                public string dialogid
                {
                    get;
                    set;
                }

                public ReportOpt reportopt
                {
                    get;
                    set;
                }
            }
        }

        /// <summary>
        /// Null members are dropped, so a missing reportopt is not written. The empty stderr and
        /// dialogid strings are written, because only null is a string's default.
        /// </summary>
        public string ToJson()
        {
            return JsonConvert.SerializeObject(this, mainHelpers.GetJsonFormatting(), new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore });
        }
    }

    /// <summary>
    /// Deserialized from the FuelServiceInfo config value. Members missing from that JSON keep the
    /// constructor defaults.
    /// </summary>
    class FuelServiceInfo
    {
        public FuelServiceInfo()
        {
            DefaultServiceName = "qr_service";
            LsQrQueryEngines = new List<QRQueryEngine>();
        }

        /// <summary>
        /// Returns the service name of the first engine whose keyword matches exactly, with case
        /// counting. Otherwise it returns the default, for example "qr_service" when no engine
        /// matches.
        /// </summary>
        public string GetServiceName(string sQREngineKeyword)
        {
            foreach (QRQueryEngine qr in LsQrQueryEngines)
            {
                if (qr.Keyword == sQREngineKeyword)
                    return qr.FuelServiceName;
            }

            return DefaultServiceName;
        }
        public string DefaultServiceName
        {
            get;
            set;
        }

        public List<QRQueryEngine> LsQrQueryEngines
        {
            get;
            set;
        }

        public class QRQueryEngine
        {
            public string Keyword
            {
                get;
                set;
            }
            public string FuelServiceName
            {
                get;
                set;
            }
        }
    }

    /// <summary>
    /// A lazily created single instance that keeps its configuration across commands within the
    /// process.
    /// </summary>
    class Repository
    {
        static Repository instance;

        Repository()
        { }

        public static Repository Instance
        {
            get
            {
                if (instance == null)
                {
                    instance = new Repository();
                }
                return instance;
            }
        }

        /// <summary>
        /// Returns the default when there is no configuration at all or when the key is missing.
        /// For example, GetConfig("lang", "en-US") gives "en-US" when Config had no lang key.
        /// </summary>
        public string GetConfig(string key, string defaultValue)
        {
            if (Configuration == null) return defaultValue;
            string value;
            if (!Configuration.TryGetValue(key, out value)) return defaultValue;
            return value;

        }

        public Dictionary<string, string> Configuration
        {
            get;
            set;
        }

        public FuelServiceInfo FuelServiceInfo
        {
            get;
            set;
        }
    }
}
