/*
 * Tests for a browser component's settings classes, each built from plain dictionaries and local
 * helpers. Configuration tests feed app-state keys and check the parsed properties and popup
 * copies. State tests round-trip values through the combined and flat decorators. Print tests
 * drive the page's promise functions through a real promise registry and apply the result to a
 * print event struct. The host settings test connects an INotifyPropertyChanged settings object to
 * a dispatcher and records the handler calls on a Function that notes its asynchronous arguments.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using BelreVo.Interop.Browser;
using AuthType = BelreVo.Interop.BrowserMp.AuthType;
using PageOrientation = BelreVo.Interop.BrowserMp.PageOrientation;
using PageType = BelreVo.Interop.BrowserMp.PageType;
using BelreVo.Interop.BrowserMp.Ax;
using BelreVo.Platform.Browser.JavascriptRegistration;
using Xunit;

namespace BelreVo.Platform.Browser.Settings.Tests
{
    /// <summary>
    /// A browser component's settings: its configuration and custom arguments from the app state,
    /// the state it saves, the print settings the page sets, and the host settings it hands the page.
    /// </summary>
    public class BrowserSettingsTests
    {
        /// <summary>
        /// The configuration reads this setting, which the installer writes.
        /// </summary>
        public BrowserSettingsTests()
        {
            // xUnit creates a new instance for each test, so the setting is written to 0 before
            // every one.
            BelreVo.Utilities.Atlas.RegistryHelper.SetRegistryIntSetting("Marquee", "EnableBrowserDevOptions", 0);
        }

        [Fact]
        public void TheConfigurationIsReadFromTheAppState()
        {
            // Each entry tests a parsing rule: URL and QUERY_STRING are joined with "&", "Otp"
            // maps to AUTH_OTP, "maybe" still yields true, the extension list drops blanks and
            // spaces, the blacklist splits on spaces and is matched in lower case, UNKNOWN is
            // dropped, and "_Symbol" is read as the custom argument "symbol".
            var appState = new Dictionary<string, object>
            {
                ["URL"] = "https://apps.example/report?id=7",
                ["QUERY_STRING"] = "ticker=ACME-US",
                ["AUTHENTICATION_METHOD"] = "Otp",
                ["DISABLE_JAVASCRIPT_API"] = "true",
                ["SUPPORTS_MULTIPLE_IDS"] = "maybe",
                ["AUTO_LAUNCH_EXTENSIONS"] = "pdf, xls,,csv",
                ["ID_BROADCAST_BLACKLIST"] = "ACME-US GLOBEX-US",
                ["UNKNOWN"] = 1,
                ["_Symbol"] = "ACME-US",
            };

            var config = new BrowserConfiguration(appState);

            Assert.Equal("https://apps.example/report?id=7&ticker=ACME-US", config.GetFullAppURL());
            Assert.Equal(AuthType.AUTH_OTP, config.AuthenticationMethod);
            Assert.True(config.DisableJavascriptApi);
            Assert.True(config.SupportsMultipleIds);
            Assert.Equal(new[] { "pdf", "xls", "csv" }, config.AutoLaunchExtensions);
            Assert.Contains("globex-us", config.IdBroadcastBlacklist);
            // The configuration enumerates as key/value pairs, and unknown keys are absent from
            // it.
            Assert.DoesNotContain(config, pair => pair.Key == "UNKNOWN");
            Assert.Equal("ACME-US", new CustomConfiguration(appState).GetCustomArgument("symbol"));
        }

        [Fact]
        public void APopupSharesTheArgumentsOnlyWhenAskedTo()
        {
            // This QUERY_STRING starts with "?", and the expected URL keeps a single "?" with no
            // "&".
            var config = new BrowserConfiguration(new Dictionary<string, object> { ["URL"] = "https://apps.example/a", ["QUERY_STRING"] = "?x=1" });
            var shared = new BrowserConfiguration(new Dictionary<string, object> { ["URL"] = "https://apps.example/b", ["SHARE_COMPONENT_ARGS_WITH_POPUPS"] = true });

            // Without SHARE_COMPONENT_ARGS_WITH_POPUPS the popup gets an empty Url; with it, the
            // parent's URL.
            var popup = config.CreatePopupConfiguration(new object());
            var sharedPopup = shared.CreatePopupConfiguration(new object());

            Assert.Equal("https://apps.example/a?x=1", config.GetFullAppURL());
            // With no AUTHENTICATION_METHOD the method is AUTH_NONE.
            Assert.Equal(AuthType.AUTH_NONE, config.AuthenticationMethod);
            Assert.True(popup.IsPopup && popup.UseBrowserTitle);
            Assert.Equal("", popup.Url);
            Assert.Equal("https://apps.example/b", sharedPopup.Url);
            // Creating a popup leaves the parent configuration unchanged.
            Assert.False(config.IsPopup);
        }

        [Fact]
        public void TheSavedStateKeepsBothFormsAndIsReadBack()
        {
            // The flat form holds the state as a JSON array of Key/Value pairs under
            // BROWSER_STATE.
            var flat = new Dictionary<string, object> { ["BROWSER_STATE"] = "[{\"Key\":\"zoom\",\"Value\":1.5},{\"Key\":\"tabs\",\"Value\":[{\"id\":\"a\"}]}]" };
            var state = new CombinedBrowserStateDecorator(flat);
            var changes = 0;
            state.StateChanged += () => changes++;

            Assert.Equal(1.5, state.GetValue("zoom"));
            state.SetValue("view", "chart");
            // Setting the same value again is expected to raise no event: view (1), view again
            // (still 1), layout (2).
            state.SetValue("view", "chart");
            state.SetValue("layout", new Dictionary<string, object> { ["rows"] = 2 });
            var saved = new Dictionary<string, object>();
            // Serialize writes into the given dictionary, which both decorator kinds then read.
            state.Serialize(saved);

            Assert.Equal(2, changes);
            var reloaded = new CombinedBrowserStateDecorator(saved);
            Assert.Equal("chart", reloaded.GetValue("view"));
            // JSON arrays come back as object[] and JSON objects as Dictionary<string, object>.
            Assert.Equal("a", ((Dictionary<string, object>)((object[])reloaded.GetValue("tabs"))[0])["id"]);
            var fromFlatForm = new FlatBrowserStateDecorator(saved);
            Assert.Equal(2, ((Dictionary<string, object>)fromFlatForm.GetValue("layout"))["rows"]);
            // A missing key throws instead of returning null.
            Assert.Throws<KeyNotFoundException>(() => reloaded.GetValue("missing"));
        }

        [Fact]
        public void PrintSettingsSetByThePageChangeOnlyWhatTheyName()
        {
            // The registry's callbacks do nothing; only its dispatch to the registered print
            // functions is used.
            var registry = new JSPromiseRegistryImpl((f, ns) => { }, (p, ns, a) => { }, (e, ns) => { }, (f, ns) => { }, (e, ns) => { });
            var print = new PrintSettings();
            print.RegisterPromiseFunctionsWithRegistry(registry);
            // Each call goes to the print settings namespace with a single argument and two new
            // Function objects.
            void Call(string function, object argument) =>
                registry.OnPromiseFunctionCalled(function, JSNamespace.PromisesPrintSettings, new[] { argument }, new Function(), new Function());

            Call("setPageOrientation", "landscape");
            // A size with a zero and only three margins leave type and margins as they were; only
            // orientation changes.
            Call("setPageSize", new object[] { 8.5, 0 });
            Call("setPageMargins", new object[] { 1, 1, 1 });
            var untouched = new _DBrowserEvents_PrintOptionsEvent(PageOrientation.PORTRAIT, PageType.A4, 29.7, 21, 2, 2, 2, 2, 1, 1);
            print.ApplyPrintSettings(ref untouched);

            Assert.Equal(PageOrientation.LANDSCAPE, untouched.orientation);
            Assert.Equal(PageType.A4, untouched.type);
            Assert.Equal(2, untouched.leftMargin);

            // A full size and all six margins set every field, and the type becomes CUSTOM.
            Call("setPageSize", new object[] { 11, 8.5 });
            Call("setPageMargins", new object[] { 0.5, 0.75, 0.5, 0.75, 0.3, 0.3 });
            var applied = new _DBrowserEvents_PrintOptionsEvent(PageOrientation.PORTRAIT, PageType.A4, 29.7, 21, 2, 2, 2, 2, 1, 1);
            print.ApplyPrintSettings(ref applied);

            Assert.Equal(new[] { 11, 8.5, 0.5, 0.75, 0.5, 0.75, 0.3, 0.3 },
                new[] { applied.length, applied.width, applied.leftMargin, applied.topMargin, applied.rightMargin, applied.bottomMargin, applied.headerMargin, applied.footerMargin });
            Assert.Equal(PageType.CUSTOM, applied.type);
        }

        /// <summary>
        /// The page gets values through JavaScriptObjectBuilder, whose converters name WPF's Color,
        /// which Mono cannot load; only null values pass it here.
        /// </summary>
        [Fact]
        public void HostSettingsAreOfferedToThePage_AndTheirChangesCallItsHandlers()
        {
            var registered = new List<string>();
            var properties = new PropertyManagerImpl();
            // The second callback records property names and the third event names, in
            // registration order.
            var registry = new JSAPIRegistryFactory((f, ns) => { }, (p, ns, a) => registered.Add(p), (e, ns) => registered.Add(e),
                (f, ns) => { }, (e, ns) => { }, properties).GetJSPromiseRegistry();
            var callbacks = new JSEventCallbackRegistryImpl();
            var settings = new Settings { HomeExchange = "NYSE" };
            var dispatcher = new HostSettingsDispatcher(new HostSettingsFactory(settings).Create(), properties, callbacks);

            dispatcher.RegisterPromisePropertiesWithRegistry(registry);
            dispatcher.RegisterPromiseEventsWithRegistry(registry);
            var onChanged = new Function();
            // The handler is registered under the event name in the host settings events
            // namespace.
            callbacks.Set("onHomeExchangeChanged", JSNamespace.PromisesHostSettingsEvents, onChanged);
            settings.HomeExchange = null;
            // A name that is not a setting must not call the handler, so exactly one call is
            // expected.
            settings.Raise("NotASetting");

            Assert.Equal(new[] { "HomeExchange", "onHomeExchangeChanged" }, registered);
            Assert.Equal(new object[] { null }, onChanged.Calls.Single());
            // The property manager now holds the new null value.
            Assert.Null(properties.Get("HomeExchange", JSNamespace.PromisesHostSettings));
        }

        /// <summary>
        /// The setter raises PropertyChanged on every assignment, even when the value is unchanged.
        /// </summary>
        private class Settings : INotifyPropertyChanged
        {
            private string homeExchange;

            public event PropertyChangedEventHandler PropertyChanged;

            public string HomeExchange
            {
                get => homeExchange;
                set { homeExchange = value; Raise(nameof(HomeExchange)); }
            }

            /// <summary>
            /// Raise is public so a test can send any property name.
            /// </summary>
            public void Raise(string name) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        /// <summary>
        /// Only AsyncExecute is recorded; the other members throw, so any call to them fails the
        /// test.
        /// </summary>
        private class Function : IJavaScriptFunction
        {
            public readonly List<object[]> Calls = new List<object[]>();

            public object Execute(Array arguments) => throw new NotSupportedException();

            /// <summary>
            /// Arguments are copied into a new array; a null Array is recorded as a null entry.
            /// </summary>
            public void AsyncExecute(Array arguments) => Calls.Add(arguments?.Cast<object>().ToArray());

            public void AsyncExecuteWithReturnValue(Array arguments, object returnValueCallback) => throw new NotSupportedException();
        }
    }
}
