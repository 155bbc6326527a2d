/*
 * Shows an HTML document in an embedded browser hosted in a WPF document viewer, and passes events
 * between page script and .NET. InitializeViewer builds the browser from a fixed app-state
 * dictionary, registers a script event and a callback, loads the document URL and wraps the
 * control in an ElementHost while the viewer stays hidden. When loading ends, script resources are
 * injected, then the viewer is shown and the base class is told the document changed and finished
 * loading. Page script calls back through DispatchToDotNet, which only runs methods listed in
 * DispatchableMethods; these update the bound view model.
 */
using EvtaTra.Utilities;
using BelreVo.Interop.BrowserMp.Ax;
using BelreVo.Platform.Browser;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.ViewModels.Document;
using Newtonsoft.Json;
using SDMUtilities.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Forms.Integration;
using static SDMUtilities.Utilities.DocumentHelper;

namespace BelreVo.SDM.WPF.Controls.Document
{
    public class CefHtmlDocumentViewer : DocumentViewer
    {
        public BrowserControl BrowserControl { get; set; }

        /// <summary>
        /// Settings handed to LoadFromAppState when the browser control is created.
        /// </summary>
        IDictionary<string, object> BrowserAppState = new Dictionary<string, object>
        {
            { "HIDE_STATUS_BAR", true },
            { "AUTHENTICATION_METHOD", "otp" },
            { "SIZE_TO_CONTENT", true },
            { "APP_LOG_STAMP", "SDM" },
            { "MULTI_PROCESS_MODE", true }
        };

        private string Url { get; set; }

        /// <summary>
        /// Allow-list for DispatchToDotNet: a name missing here is logged and ignored, even when a
        /// private method with that name exists.
        /// </summary>
        private static readonly string[] DispatchableMethods =
        {
            nameof(SelectText),
            nameof(DoubleClick),
            nameof(SwitchToTableMode)
        };


        public CefHtmlDocumentViewer(DocumentViewModel document)
            : base(document)
        { }

        protected override void InitializeViewer()
        {
            try
            {
                // Stays hidden until the finally block of BrowserLoadEnded shows it, so the page
                // appears only after script injection has run or failed.
                this.Visibility = Visibility.Hidden;
                BrowserControl = new BrowserControl();
                BrowserControl.LoadFromAppState(BrowserAppState);
                // The event and the dispatchToDotNet callback are registered before LoadUrl, so
                // both exist before the page starts loading.
                BrowserControl.BrowserWindow.jsPromiseRegistry.RegisterEvent("DispatchToJs", "FDS.promise.SDM");
                BrowserControl.BrowserWindow.jsPromiseRegistry.RegisterFunction("dispatchToDotNet", "FDS.promise.SDM", DispatchToDotNet);
                ((AxBrowserMp)BrowserControl.BrowserWindow.browser).DisableSecureWhitelisting(true);

                // Seeds Url from the definition; BrowserAddressChanged overwrites it whenever the
                // browser reports a new address.
                Url = ConvertUrlToUri(Document.DocumentDefinition.Url).ToString();
                BrowserControl.LoadUrl(Url, "", "");

                BrowserControl.BrowserWindow.LoadEnded += BrowserLoadEnded;
                BrowserControl.BrowserWindow.AddressChanged += BrowserAddressChanged;
                Document.BindToDocumentViewer(this);
                this.Child = new System.Windows.Forms.Integration.ElementHost()
                {
                    Child = BrowserControl
                };
            }
            catch (Exception ex)
            {
                // A failure here can leave the viewer hidden, since only BrowserLoadEnded sets it
                // visible.
                Logger.LogError(ex);
            }
        }

        private void BrowserAddressChanged(string address)
        {
            Url = address;
        }

        private async void BrowserLoadEnded(int status)
        {
            // Status 0 means failure and returns before the try, so the finally block never runs:
            // the viewer stays hidden and loading-finished is not raised.
            if (status == 0)
            {
                Logger.LogError("Failed to load browser.");
                return;
            }

            await Task.Delay(100);

            try
            {
                StringBuilder javaScriptBuilder = new StringBuilder();

                // Every non-public static resource property returning byte[] is read as UTF-8
                // script text; other resource types are skipped.
                foreach (PropertyInfo resourceProperty in typeof(Properties.Resources).GetProperties(BindingFlags.NonPublic | BindingFlags.Static))
                {
                    MethodInfo getter = resourceProperty.GetMethod;
                    if (getter.ReturnType != typeof(byte[]))
                    {
                        continue;
                    }

                    // Leading import lines are dropped, and so is everything from the first export
                    // line on, e.g. "import {a} from 'x'", "function f(){}", "export { f }" keeps
                    // only "function f(){}".
                    IEnumerable<string> lines = Encoding.UTF8.GetString(getter.Invoke(null, null) as byte[]).Split('\n')
                        .SkipWhile(line => line.StartsWith("import {")) // Remove the imports
                        .TakeWhile(line => !line.StartsWith("export {")); // Remove the exports

                    javaScriptBuilder.Append(string.Join("\n", lines));
                }

                BrowserControl.ExecuteJavaScript(javaScriptBuilder.ToString());
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to load browser: " + ex);
            }
            finally
            {
                this.Visibility = Visibility.Visible;
                // A base64 data URL is reported with a null Uri; any other address is parsed into
                // a Uri.
                OnDocumentChanged(LinkDocumentType.Html, Url.StartsWith("data:text/html;base64") ? null : new Uri(Url));
                OnDocumentLoadingFinished();
            }

        }

        private void SelectText(string text)
        {
            // Newlines are removed, so "ab\ncd" becomes "abcd".
            Document.SelectedText = text.Replace("\n", "");
            Document.CurrentNavigationMode = NavigationMode.QuoteMode;
        }

        private void DoubleClick(string text)
        {
            // Blank or whitespace-only text enters table mode instead of selecting; the view model
            // is notified of the double click either way.
            if (string.IsNullOrWhiteSpace(text))
            {
                SwitchToTableMode();
            }
            else
            {
                SelectText(text);
            }

            (Document as CefHtmlDocumentViewModel)?.HandleDoubleClickEvent();
        }

        private void SwitchToTableMode()
        {
            Document.EnterTableMode(shouldTryWithFirstTable: true);
        }

        private void DispatchToDotNet(Array arguments)
        {
            try
            {
                // Element 0 is the method name; element 1, when present, is passed as the single
                // argument, and a non-string value there becomes null.
                string methodName = arguments.GetValue(0) as string;
                if (methodName == null || !DispatchableMethods.Contains(methodName))
                {
                    Logger.LogError("Failed to DispatchToDotNet: unknown method " + methodName);
                    return;
                }

                GetType()
                .GetMethod(methodName, BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(this, arguments.Length > 1 ? new object[] { arguments.GetValue(1) as string } : null);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to DispatchToDotNet: " + e);
            }
        }

        public override bool DoesInnerControlHasFocus
        {
            // False until InitializeViewer has created the browser control.
            get => this.BrowserControl is null ? false : BrowserControl.IsFocused;
        }

        public override void FocusOnInnerControl()
        {
            BrowserControl?.Focus();
        }

        public override void Navigate(string url, bool shouldOpenNewWindow = true)
        {
        }



        public void Print()
        {
            BrowserControl?.BrowserWindow?.Print();
        }

        public void RefreshDocument()
        {
            BrowserControl?.BrowserWindow?.Refresh();
        }

        public void ShowFindDialog()
        {
            BrowserControl?.BrowserWindow?.ShowFindDialog();
        }

        public void ShowSaveAsFileDialog()
        {
            // Downloads the definition's URL, not the browser's current Url.
            BrowserControl?.BrowserWindow?.browser.StartDownload(Document.DocumentDefinition.Url);
        }
    }
}
