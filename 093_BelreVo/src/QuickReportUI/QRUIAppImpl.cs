/*
 * Runs one dialog request from a JSON command. FctCommand checks the action, decodes the parent
 * window handle, normalizes the keyword, applies repository settings and culture, and reads the
 * invoke mode and controller settings into fields. FctCommandImpl then lets InitEngine choose an
 * option type and a dialog by keyword, shows the dialog modally, and packs the clicked id, the
 * option object and the controller settings into a JSON result. The open dialog is kept in a field
 * so Forward can route button ids to it. Exceptions from the dialog run are logged, shown in a
 * message box and turned into an E_FAIL result with IDCANCEL.
 */
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;
using BelreVo.QRLib.Service;
using BelreVo.QRLib.UI;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Widgets;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Markup;
using static BelreVo.QRLib.UI.WidgetControllerSettings;
using static QuickReportUI.ReturnValue;

namespace QuickReportUI
{
    class QRUIAppImpl
    {
        /// <summary>
        /// Assembly identifiers passed to SidebarUtilities.LoadAssemblyFromGuidOrHeader; the
        /// preinitxaml path loads all but the widgets one, which the xreportsarea path loads on
        /// demand.
        /// </summary>
        private const string GuidForFDSTaskPaneFuelService = "{F58196BF-F527-4059-9119-92CD5910FBCE}";
        private const string GuidForFDSTaskPaneLib = "{BD4E5321-F226-4ded-8AB7-F11EB6BE4412}";
        private const string GuidForFDSTaskPanePanesDetail = "{ADD1B763-1D1B-42d8-9AE9-242E65846C53}";
        private const string GuidForFDSTaskPanePanesInsert = "{014AE601-4E45-4cad-8316-74569DF0B616}";
        private const string GuidForFDSTaskPaneWidgets = "{072efe2e-4c3b-4cb9-a19b-50354fa2b164}";
        private const string GuidForFDSPlatformDataServices = "{71fe2cb4-a0f5-40aa-b7d3-8d8c09652f28}";
        private const string GuidForWPFToolkit = "{B798EA62-5B20-444e-84DB-EED7A7586FEF}";
        private const string GuidForlog4netDll = "{6EFEFF00-C646-44bd-B86A-06986838A3F4}";
        private const string GuidForSysWinInteractivity = "{B4DDA55F-E632-456D-98AF-181F65A26EF1}";

        private static readonly ILog Log = LogManager.GetLogger(typeof(QRUIAppImpl));

        /// <summary>
        /// Static, so it lasts across commands. The minibase, makeknt, chart and cours paths set
        /// it, and so does xreportsarea after loading the widgets assembly. When it is already
        /// true, xreportsarea skips that load.
        /// </summary>
        private static Boolean bIsFDSTaskPaneWidgetsLoaded = false;

        private InvokeMode invokeMode;

        /// <summary>
        /// The dialog of the current command. It is cleared at the start and end of FctCommandImpl,
        /// so Forward does nothing between commands.
        /// </summary>
        private Window dlg;

        WidgetControllerSettings _controllersettings = new WidgetControllerSettings();

        /// <summary>
        /// Routes a button id from the shared relay command to the multiple-area view model; with
        /// any other dialog, or none, nothing happens.
        /// </summary>
        public void Forward(object param)
        {
            if (dlg is MARPA_dialog)
            {
                (dlg as MARPA_dialog).MARPA_ViewModel.OnMARPAButton(dlg, param as string);
                return;
            }
        }

        public QRUIAppImpl()
        {
        }

        /// <summary>
        /// Copies each top-level property into the dictionary: strings as their value and other
        /// tokens as their JSON text, so {"a":"x","b":2} gives a=x and b=2. Existing keys are
        /// overwritten, and a null object leaves the dictionary unchanged.
        /// </summary>
        private void InitDictionary(Dictionary<string, string> dictionary, JObject jobject)
        {
            if (jobject != null)
            {
                foreach (var jProperty in jobject.Properties())
                {
                    if (jProperty.Value.Type == JTokenType.String)
                    {
                        dictionary[jProperty.Name] = (string)jProperty.Value;
                    }
                    else
                    {
                        dictionary[jProperty.Name] = jProperty.Value.ToString();
                    }
                }
            }
        }
        private void InitCurrencyList(JToken jRepository)
        {
            // A missing or empty LsCurrency keeps the currency list already in the repository.
            string item = jRepository.SelectToken("LsCurrency")?.ToString();
            if (item != null && item.Length > 0)
            {
                Repository.Instance.LsCurrency = JsonConvert.DeserializeObject<List<Identifier>>(item);
            }
        }
        private void InitFormulaDefaultLabel()
        {
            Formula.defaultLabel = Repository.Instance.GetConfig("DEFAULTCCTEXT", "Custom Code. Double click to change header");
        }

        /// <summary>
        /// ShowModeOption must be present. widgetctrlr is optional; because this object is shared
        /// across commands, the settings from an earlier command stay when it is missing.
        /// </summary>
        private void InitMembers(JObject command)
        {
            string modeString = command.SelectToken("command[0].parameters.ShowModeOption").ToString();
            invokeMode = JsonConvert.DeserializeObject<InvokeMode>(modeString);

            JToken widgetController = command.SelectToken("command[0].widgetctrlr");
            if (widgetController != null)
            {
                _controllersettings = JsonConvert.DeserializeObject<WidgetControllerSettings>(widgetController.ToString());
            }
        }

        /// <summary>
        /// Applies settings to the shared Repository.Instance. With no repository or no Config it
        /// returns early, and the thread culture is then not changed either.
        /// </summary>
        private void InitRepository(JToken jRepository)
        {
            if (jRepository == null)
                return;

            InitCurrencyList(jRepository);

            JToken jsonToken = jRepository.SelectToken("Config");
            if (jsonToken == null)
                return;

            // The configuration dictionary is created only when Config has values; an existing
            // dictionary is merged into, not replaced.
            if (jsonToken.HasValues)
            {
                if (Repository.Instance.Configuration == null)
                {
                    Repository.Instance.Configuration = new Dictionary<string, string>(10);
                }
            }

            JObject jobject1 = (JObject)jsonToken;
            if (jobject1 != null)
            {
                InitDictionary(Repository.Instance.Configuration, jobject1);
                InitFormulaDefaultLabel();

                // FuelServiceInfo is read from the configuration as text (InitDictionary turned an
                // object into its JSON text) and deserialized here.
                string item = Repository.Instance.GetConfig("FuelServiceInfo", null);
                if (item != null)
                {
                    Repository.Instance.FuelServiceInfo = JsonConvert.DeserializeObject<FuelServiceInfo>(item);
                }
            }

            //Set current culture info for user 
            var culture = new CultureInfo(Repository.Instance.GetConfig("lang", "en-US"));
            // Both the formatting culture and the UI culture of the calling thread are set.
            Thread.CurrentThread.CurrentCulture = culture;
            Thread.CurrentThread.CurrentUICulture = culture;
        }

        /// <summary>
        /// Chooses by keyword. preinitxaml warms up XAML parsing and assembly loading and then asks
        /// for an early exit. Each other known keyword deserializes its option type from
        /// stReportOpt with default values ignored, calls Init with the option dictionary, builds
        /// the matching dialog and hands back its view model. An unknown keyword leaves dlg and
        /// idlgoption null.
        /// </summary>
        private void InitEngine(Dictionary<string, string> option, string stKeyword, string stReportOpt, ref ReportOpt reportOpt, ref Window dlg, ref DlgOption_ViewModel idlgoption, ref Boolean bEarlyExit)
        {
            if (stKeyword == "preinitxaml")
            {
                // XAML parsing needs an STA thread, so the warm-up runs on its own STA thread
                // while this thread goes on loading assemblies.
                Thread thread = new Thread(PreInitXaml);
                thread.SetApartmentState(ApartmentState.STA);
                thread.Start();

                // Creating these objects makes their assemblies load now; the instances themselves
                // are not kept.
                new SyneTia.ItemCategory();
                new BelreVo.Interop.LorraNexAPI.LorraNexAPIClass();
                new BelreVo.Platform.Presentation.Converters.BooleanToVisibilityConverter();

                SidebarUtilities.LoadAssemblyFromGuidOrHeader(GuidForFDSTaskPaneFuelService);
                SidebarUtilities.LoadAssemblyFromGuidOrHeader(GuidForFDSTaskPaneLib);
                SidebarUtilities.LoadAssemblyFromGuidOrHeader(GuidForFDSTaskPanePanesDetail);
                SidebarUtilities.LoadAssemblyFromGuidOrHeader(GuidForFDSTaskPanePanesInsert);
                SidebarUtilities.LoadAssemblyFromGuidOrHeader(GuidForFDSPlatformDataServices);
                SidebarUtilities.LoadAssemblyFromGuidOrHeader(GuidForWPFToolkit);
                SidebarUtilities.LoadAssemblyFromGuidOrHeader(GuidForlog4netDll);
                SidebarUtilities.LoadAssemblyFromGuidOrHeader(GuidForSysWinInteractivity);

                // No dialog is shown for preinitxaml; the caller returns an OK result at once.
                bEarlyExit = true;
            }
            else if (stKeyword == "minibase")
            {
                OptMinibase optMinibase = JsonConvert.DeserializeObject<OptMinibase>(stReportOpt, new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore });
                reportOpt = optMinibase;
                reportOpt.Init(option);
                MER_dialog macderived = new MER_dialog(optMinibase, invokeMode, _controllersettings);
                dlg = macderived;
                idlgoption = macderived.MER_ViewModel;
                // In multiple-area invocations the dialog's own multiple-area button is disabled.
                if (invokeMode.MultipleArea)
                    macderived.wizardBar.IDM_MULTIPLEAREA.IsEnabled = false;
                bIsFDSTaskPaneWidgetsLoaded = true;
            }
            else if (stKeyword == "makeknt")
            {
                OptCompanyReport optCompanyReport = JsonConvert.DeserializeObject<OptCompanyReport>(stReportOpt, new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore });
                reportOpt = optCompanyReport;
                reportOpt.Init(option);
                CR_dialog crderived = new CR_dialog(optCompanyReport, invokeMode, _controllersettings);
                dlg = crderived;
                idlgoption = crderived.CR_ViewModel;
                if (invokeMode.MultipleArea)
                    crderived.wizardBar.IDM_MULTIPLEAREA.IsEnabled = false;
                bIsFDSTaskPaneWidgetsLoaded = true;
            }
            else if (stKeyword == "xreportsarea")
            {
                if (!bIsFDSTaskPaneWidgetsLoaded)
                {
                    SidebarUtilities.LoadAssemblyFromGuidOrHeader(GuidForFDSTaskPaneWidgets);
                    bIsFDSTaskPaneWidgetsLoaded = true;
                }

                OptMultipleAreaPA optMultipleAreaPA = JsonConvert.DeserializeObject<OptMultipleAreaPA>(stReportOpt, new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore });
                reportOpt = optMultipleAreaPA;
                reportOpt.Init(option);
                MARPA_dialog macpaderived = new MARPA_dialog(optMultipleAreaPA, invokeMode);
                dlg = macpaderived;
                idlgoption = macpaderived.MARPA_ViewModel;
            }
            else if (stKeyword == "economicreport")
            {
                OptEconRpt optEconRpt = JsonConvert.DeserializeObject<OptEconRpt>(stReportOpt, new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore });
                // title and diesename are read from the raw JSON and passed to the dialog
                // separately from the option object.
                JObject jsonContent = JObject.Parse(stReportOpt);
                string title = (string)jsonContent.SelectToken("title");
                string diesename = (string)jsonContent.SelectToken("diesename");

                reportOpt = optEconRpt;
                reportOpt.Init(option);
                ECONRPT_dialog econrptderived = new ECONRPT_dialog(optEconRpt, invokeMode, diesename, title);
                dlg = econrptderived;
                idlgoption = econrptderived.ECONRPT_ViewModel;
            }
            else if (stKeyword == "chart")
            {
                OptIndexBreakdown optIndexBreakdown = JsonConvert.DeserializeObject<OptIndexBreakdown>(stReportOpt, new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore });
                reportOpt = optIndexBreakdown;
                reportOpt.Init(option);
                IDXB_dialog idxbderived = null;
                // An empty option object uses the parameterless dialog constructor; the cours path
                // does the same.
                if (stReportOpt == "{}")
                {
                    idxbderived = new IDXB_dialog();
                }
                else
                {
                    idxbderived = new IDXB_dialog(optIndexBreakdown, invokeMode, _controllersettings);
                }
                dlg = idxbderived;
                idlgoption = idxbderived.IDXB_ViewModel;
                if (invokeMode.MultipleArea)
                    idxbderived.wizardBar.IDM_MULTIPLEAREA.IsEnabled = false;
                bIsFDSTaskPaneWidgetsLoaded = true;
            }
            else if (stKeyword == "cours")
            {
                OptSeriesAnalysis optSeriesAnalysis = JsonConvert.DeserializeObject<OptSeriesAnalysis>(stReportOpt, new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore });
                reportOpt = optSeriesAnalysis;
                reportOpt.Init(option);
                SA_dialog sadialog = null;
                if (stReportOpt == "{}")
                {
                    sadialog = new SA_dialog();
                }
                else
                {
                    sadialog = new SA_dialog(optSeriesAnalysis, invokeMode, _controllersettings);
                }
                dlg = sadialog;
                idlgoption = sadialog.SA_ViewModel;
                if (invokeMode.MultipleArea)
                    sadialog.wizardBar.IDM_MULTIPLEAREA.IsEnabled = false;
                bIsFDSTaskPaneWidgetsLoaded = true;
            }
        }

        private void AddRetValues(ReturnValue retValue)
        {
            retValue.value.widgetctrlr = _controllersettings;
        }

        /// <summary>
        /// Returns the result JSON: S_OK with the clicked id, or IDCANCEL when the view model
        /// recorded none. When no dialog was built, for an unknown keyword, the id is an empty
        /// string rather than IDCANCEL.
        /// </summary>
        private string FctCommandImpl(Dictionary<string, string> option, ref string stReportOpt, Parent parent)
        {
            ReportOpt reportOpt = null;
            dlg = null;
            DlgOption_ViewModel idlgoption = null;
            string stKeyword = option["keyword"];
            ReturnValue ret = new ReturnValue();
            ret.hr = S_OK;
            ret.stderr = "";
            Boolean bEarlyExit = false;

            InitEngine(option, stKeyword, stReportOpt, ref reportOpt, ref dlg, ref idlgoption, ref bEarlyExit);
            if (bEarlyExit)
            {
                return ret.ToJson();
            }

            if (dlg != null)
            {
                // Window setup runs on the dialog's dispatcher: the window is hidden from the
                // taskbar, and its minimize button is disabled once it has loaded.
                dlg.Dispatcher.Invoke(() =>
                {
                    dlg.ShowInTaskbar = false;
                    dlg.Loaded += (o, e) =>
                    {
                        mainHelpers.DisableMinimizeButton(dlg);
                    };
                });

                // The parent keeps the dialog so the error handler in FctCommand can show its
                // message over it and close it.
                parent.SetDialog(dlg);
                using (new ExcelWindowList(dlg))
                {
                    dlg.ShowDialog();
                }
            }

            // A null stClickedId from the view model becomes IDCANCEL below.
            string stClickedId = (idlgoption == null) ? "" : idlgoption.stClickedId;
            if (stClickedId == null)
                stClickedId = "IDCANCEL";
            // Cleared after closing so Forward no longer targets this dialog.
            dlg = null;

            ret.value.dialogid = stClickedId;
            ret.value.reportopt = reportOpt;

            AddRetValues(ret);
            return ret.ToJson();
        }


        /// <summary>
        /// Expects command[0] with an action and parameters. Any action other than invoke, compared
        /// case-insensitively, returns E_FAIL with IDCANCEL and shows nothing.
        /// </summary>
        public void FctCommand(string stCommand, out string stResult)
        {
            JObject jCommand = JObject.Parse(stCommand);

            string stAction = (string)jCommand["command"][0]["action"];
            if (!stAction.ToLower().Equals("invoke"))
            {
                ReturnValue ret = new ReturnValue();
                ret.hr = ReturnValue.E_FAIL;
                ret.stderr = "Unknown action keyword: '" + stAction + "'";
                ret.value.dialogid = "IDCANCEL";
                stResult = ret.ToJson();
                return;
            }
            string stReportOption = jCommand.SelectToken("command[0].parameters.reportopt").ToString();
            string stParent = (string)jCommand.SelectToken("command[0].parameters.Parent");
            IntPtr hwndParent;
            // Parent is a hex window handle. Up to 8 characters it is parsed as Int32, so a value
            // such as "1A2B" becomes 0x1A2B; longer text is parsed as Int64. A missing Parent
            // gives a zero handle.
            if (stParent == null)
                hwndParent = IntPtr.Zero;
            else if (stParent.Length <= 8)
                hwndParent = (IntPtr)Convert.ToInt32(stParent, 16);
            else
                hwndParent = (IntPtr)Convert.ToInt64(stParent, 16);

            Dictionary<string, string> dictOption = new Dictionary<string, string>();
            InitDictionary(dictOption, (JObject)jCommand.SelectToken("command[0].parameters.option"));

            // The keyword is lowercased and a trailing "_r" is removed, so "Chart_R" becomes
            // "chart".
            string stKeyword = dictOption["keyword"]; ;
            if (stKeyword == null)
                stKeyword = "";
            else
                stKeyword = stKeyword.ToLower();
            if (stKeyword.EndsWith("_r"))
                stKeyword = stKeyword.Substring(0, stKeyword.Length - 2);
            dictOption["keyword"] = stKeyword;

            // Both run before the dialog is built because InitEngine reads invokeMode and the
            // controller settings.
            InitRepository(jCommand.SelectToken("command[0].parameters.repository"));
            InitMembers(jCommand);
            Process currProcess = Process.GetCurrentProcess();

            // Only FctCommandImpl is inside the try, so errors while parsing the command or
            // applying settings reach the caller.
            using (Parent parent = new Parent(hwndParent))
            {
                try
                {
                    stResult = FctCommandImpl(dictOption, ref stReportOption, parent);
                }
                catch (Exception reason)
                {
                    Log.Error("", reason);
                    if (parent.Dialog() != null)
                    {
                        MessageBox.Show(parent.Dialog(), "Error: Quick Report has terminated with an unexpected error.", "Warning", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                        parent.Dialog().Close();
                    }
                    else
                    {
                        MessageBox.Show("Error: Quick Report has terminated with an unexpected error.", "Warning", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    }
                    ReturnValue retValue = new ReturnValue();
                    retValue.hr = ReturnValue.E_FAIL;
                    retValue.value.dialogid = "IDCANCEL";
                    stResult = retValue.ToJson();
                }
            }
        }

        //Start an asynchronous pre-initialization of XAML parser
        private static void PreInitXaml()
        {
            try
            {
                InitXamlParserAsync();
            }
            catch (Exception)
            {
                //intentionally do not surface exception from background thread
            }
        }

        //HelloWorld XAML UserControl with async mode
        private static void InitXamlParserAsync()
        {
            // A minimal async UserControl is parsed only to warm up the XAML reader; the result is
            // not kept.
            Byte[] preInitContent = Encoding.ASCII.GetBytes(
@"<UserControl x:SynchronousMode=""Async"" 
    xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" 
    xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""> 
</UserControl>");
            MemoryStream preInitStream = new MemoryStream(preInitContent);
            XamlReader preInitReader = new XamlReader();
            // LoadAsync starts parsing and returns, and the warm-up thread then ends.
            preInitReader.LoadAsync(preInitStream);
        }

    }
}
