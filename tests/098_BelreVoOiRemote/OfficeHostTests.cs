using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.Browser;
using BelreVo.Interop.CoiDirector;
using BelreVo.OiRemote.PrimitiveHandlers.Factories;
using BelreVo.OiRemote.PrimitiveHandlers.Utils;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.OiRemote.Windows.Extensions;
using BelreVo.OiRemote.Windows.Interfaces;
using BelreVo.Platform.Browser.JavascriptRegistration;
using Microsoft.Win32;
using Newtonsoft.Json.Linq;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

namespace BelreVo.OiRemote.Tests
{
    /// <summary>
    /// OiRemote's primitives as Office starts them: OfficeHost connects the add-in, the director loads
    /// OiRemote.CoiHandler, and the handlers the sidebar pane gives its page (PrimitiveHandlersFactory.Create on the
    /// director) are registered in the page's promise registry, as the pane registers them; the page's calls reach
    /// them there. The pane, windows and browser are WPF and WebView2, which do not run here.
    /// </summary>
    public class OfficeHostTests
    {
        /// <summary>
        /// The page's side of the browser: the functions registered by namespace and name, called as the browser
        /// calls them (its promise registry settles the promise on WPF's dispatcher, which Mono lacks).
        /// </summary>
        private sealed class Page : IBrowserControlWrapper
        {
            private readonly Dictionary<string, JSAPIResultFunction> _functions = new Dictionary<string, JSAPIResultFunction>();

            public void LoadSettings(IDictionary<string, object> configuration) { }
            public void RegisterAsyncFunction(string functionName, string namespaceName, JSAPIFunction function) { }
            public void RegisterFunction(string functionName, string namespaceName, JSAPIResultFunction function) => _functions.Add(namespaceName + "." + functionName, function);
            public void RegisterEvent(string eventName, string namespaceName) { }
            public void ExecuteEvent(string eventName, string namespaceName, object payload) { }

            /// <summary>Calls a primitive ("spreadsheet.addWorksheet") as the page does: its result as JSON, or its error.</summary>
            public (JToken Result, string Error) Call(string primitive, params object[] arguments)
            {
                var (namespaceName, functionName) = PrimitiveNameUtils.PrimitiveNameToJsPromiseRegistryNames(primitive);
                var callback = new Callback();
                _functions[namespaceName + "." + functionName](arguments, callback);
                Assert.True(callback.Done.Wait(5000), primitive + " gave no answer");
                return (callback.Result == null ? null : JToken.Parse(callback.Result), callback.Error);
            }
        }

        private sealed class Callback : IReturnValueCallback
        {
            public readonly System.Threading.ManualResetEventSlim Done = new System.Threading.ManualResetEventSlim();
            public string Result, Error;
            public void OnSuccess(object argument) { Result = argument?.ToString() ?? "null"; Done.Set(); }
            public void OnError(string error) { Error = error; Done.Set(); }
        }

        /// <summary>The sidebar pane that shows the page (039's, WPF): shown and selected.</summary>
        private sealed class Pane : ISidebarPaneStatusShim
        {
            public bool SidebarVisible => true;
            public bool PaneSelected => true;
            public bool PaneActive => true;
            public bool PaneTabVisible => true;
            public bool BroadcastSelectionChanged => false;
        }

        /// <summary>The pane's subscription to Office's context changes, which it forwards to the page as events.</summary>
        private sealed class ContextChanges : IContextChangedSubscriptionShim
        {
            public bool Enabled;
            public void Enable() => Enabled = true;
            public void Disable() => Enabled = false;
        }

        /// <summary>Input for OfficeHost whose first line runs the page against the running session.</summary>
        private sealed class Session : TextReader
        {
            private readonly Action<Page, ICoiDirectorInternal> _page;
            private bool _ran;
            public Exception Failure;

            public Session(Action<Page, ICoiDirectorInternal> page) { _page = page; }

            /// <summary>Typed after the page ran: a feature's ActionID, which the director hands to OiRemote.CoiHandler.</summary>
            public string Feature;

            public override string ReadLine()
            {
                if (_ran)
                {
                    var feature = Feature;
                    Feature = null;
                    return feature;
                }
                _ran = true;
                try
                {
                    var director = (ICoiDirectorInternal)Microsoft.VisualBasic.Interaction.CreateObject("BelreVo.CoiDirector");
                    var page = new Page();
                    page.RegisterPrimitiveHandlers(PrimitiveHandlersFactory.Create(director).CreateSidebarPrimitiveHandlers(new Pane(), new ContextChanges()));
                    _page(page, director);
                }
                catch (Exception e)
                {
                    Failure = e;
                }
                return "";
            }
        }

        private static string Run(string application, Action<Page, ICoiDirectorInternal> page, string feature = null)
        {
            StandInSignIn.SignIn("jdoe", "123456");
            using (var settings = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\OfficeIntegration"))
                settings.SetValue("DisableOfficeCache", 1);
            try
            {
                // Office calls its add-ins on its single-threaded apartment, as OfficeHost's Main runs.
                var session = new Session(page) { Feature = feature };
                var output = new StringWriter();
                int code = -1;
                Sta.Run(() => code = global::OfficeHost.Program.Run(new[] { application }, session, output));
                Assert.Equal(0, code);
                if (session.Failure != null)
                    throw new Exception(output.ToString(), session.Failure);
                return output.ToString();
            }
            finally
            {
                using (var settings = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\OfficeIntegration"))
                    settings.DeleteValue("DisableOfficeCache", false);
                StandInSignIn.SignOut();
            }
        }

        private const string B2 = "{\"address\":\"B2\",\"referenceType\":\"absolute\"}";

        [Fact]
        public void SpreadsheetPrimitivesChangeTheWorkbookAndReportItsRefusals()
        {
            var output = Run("excel", (page, director) =>
            {
                var excel = (Excel.Application)director.Context.Application;
                excel.Workbooks.Add();

                Assert.Null(page.Call("spreadsheet.addWorksheet").Error);
                Assert.Equal(2, excel.ActiveWorkbook.Worksheets.Count);

                Assert.Equal(true, (bool)page.Call("spreadsheet.hideRows", "{\"address\":\"2:3\",\"referenceType\":\"absolute\"}").Result["success"]);
                Assert.Equal(true, ((Excel.Worksheet)excel.ActiveSheet).Range["A3"].EntireRow.Hidden);

                Assert.Equal(true, (bool)page.Call("spreadsheet.setNote", B2, "{\"text\":\"Check the total\"}").Result["success"]);
                Assert.Equal("Check the total", (string)page.Call("spreadsheet.getNote", B2).Result["content"][0]["text"]);

                // Excel refuses the name; the handler reports it in its result, the page's promise still settles.
                var renamed = page.Call("spreadsheet.renameWorksheet", "Sheet1", "a/b").Result;
                Assert.Equal(false, (bool)renamed["success"]);
                Assert.Contains("name", (string)renamed["error"]);

                // An argument the primitive can't take rejects the promise with the error's code.
                Assert.Contains("InvalidArgument", page.Call("spreadsheet.hideRows").Error);
            }, "OiRemote.ModelCheck");

            // A feature's ActionID reaches OiRemote's component, which opens the feature's window (WPF: not here).
            Assert.Contains("OiRemote.ModelCheck: handled by the program's component for it", output);
        }

        [Fact]
        public void PaneAndFilePrimitivesAnswerThePage()
        {
            var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".txt");
            try
            {
                Run("excel", (page, director) =>
                {
                    Assert.Equal(true, (bool)page.Call("sidebar.experimental.getPaneStatus").Result["paneSelected"]);

                    // The stand-in host shows no dialogs: the folder picker comes back cancelled.
                    Assert.Equal(true, (bool)page.Call("userFileSystem.showDirectoryPicker").Result["canceled"]);

                    Assert.Null(page.Call("userFileSystem.writeFileFromBase64", file, Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("hello"))).Error);
                    Assert.Equal("hello", File.ReadAllText(file));
                    // Content that is no base 64 fails inside the host: the page gets the code, not the exception's text.
                    var refused = JObject.Parse(page.Call("userFileSystem.writeFileFromBase64", file, "not base 64").Error);
                    Assert.Equal("InternalError", (string)refused["code"]);
                    Assert.DoesNotContain("Base-64", (string)refused["hostMessage"]);
                });
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
