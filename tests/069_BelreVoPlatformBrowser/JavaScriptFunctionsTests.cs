/*
 * Drives the browser's JavaScript bindings without a page. Each test builds a promise registry
 * with JSAPIRegistryFactory over an in-memory property manager, registers one group of functions
 * or properties, calls them by name and namespace, and reads the results from recording callback
 * objects. Function records each asynchronous callback call. Properties stores values keyed by
 * namespace and name and raises its change event when the page writes. Locale, DirtyState and
 * Channels supply fixed answers. The last test checks the unique-file-name helper.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BelreVo.Interop.BelreVoApp;
using BelreVo.Interop.Browser;
using BelreVo.Platform.Browser.JavascriptRegistration;
using Xunit;

namespace BelreVo.Platform.Browser.Tests
{
    /// <summary>
    /// The browser window's JavaScript functions, called as the page calls them: by name and
    /// namespace through the promise registry, answering through the page's success or failure
    /// callback. The browser control and the window are WPF and ActiveX, which do not run here.
    /// </summary>
    public class JavaScriptFunctionsTests
    {
        private class Function : IJavaScriptFunction
        {
            /// <summary>
            /// Each entry holds one callback call's arguments copied into an object array, or null
            /// when null was passed; the list is locked because callbacks may arrive on another
            /// thread.
            /// </summary>
            public readonly List<object[]> Calls = new List<object[]>();

            public object Execute(Array arguments) => throw new NotSupportedException();

            public void AsyncExecute(Array arguments)
            {
                lock (Calls)
                    Calls.Add(arguments == null ? null : arguments.Cast<object>().ToArray());
            }

            /// <summary>
            /// The page's promise settles on another thread for the workstation's functions.
            /// </summary>
            public bool WaitForCall()
            {
                // Polls up to 500 times at 10 ms, about five seconds, returning true as soon as
                // any call is recorded and false if none arrives.
                for (var i = 0; i < 500; i++)
                {
                    lock (Calls)
                        if (Calls.Count > 0)
                            return true;
                    System.Threading.Thread.Sleep(10);
                }
                return false;
            }

            public void AsyncExecuteWithReturnValue(Array arguments, object returnValueCallback) => throw new NotSupportedException();
        }

        private class Locale : LocaleDelegate
        {
            public string GetLocale() => "en-US";
        }

        private class DirtyState : ApplicationDirtyState
        {
            private bool dirty;

            public event Action DirtyStateChanged = () => { };

            public bool ApplicationDirty
            {
                get { return dirty; }
                // Raises DirtyStateChanged on every assignment, including one that repeats the
                // current value.
                set { dirty = value; DirtyStateChanged(); }
            }
        }

        private class Channels : BroadcastChannelsWrapper
        {
            /// <summary>
            /// Starts with Red selected so the channel test can both add and remove a name.
            /// </summary>
            public readonly List<string> Selected = new List<string> { "Red" };

            public void SelectChannel(string name) => Selected.Add(name);

            public void UnselectChannel(string name) => Selected.Remove(name);

            public IEnumerable<string> AvailableChannels => new[] { "Red", "Blue" };

            public IEnumerable<string> SelectedChannels => Selected;

            public bool ShouldDisplay => true;
        }

        /// <summary>
        /// The page's properties by namespace and name; writes from the page are told as the
        /// browser tells them.
        /// </summary>
        private class Properties : PropertyManager
        {
            /// <summary>
            /// Keys join namespace and property name with a dot, so namespace "another.namespace"
            /// and name "ApplicationDirty" give "another.namespace.ApplicationDirty".
            /// </summary>
            private readonly Dictionary<string, object> values = new Dictionary<string, object>();

            public event JavaScriptPropertyChangedEvent PropertyChanged = (name, ns) => { };

            /// <summary>
            /// Returns null both for a key never registered and for one registered but not yet
            /// updated.
            /// </summary>
            public object Get(string propertyName, string namespaceName) => values.TryGetValue(namespaceName + "." + propertyName, out var value) ? value : null;

            /// <summary>
            /// The access type is ignored; registering resets the stored value to null.
            /// </summary>
            public void Register(string propertyName, string namespaceName, BelreVo.Interop.BrowserMp.PropertyAccessType propertyAccessType) => values[namespaceName + "." + propertyName] = null;

            public void Update(string propertyName, string namespaceName, object value) => values[namespaceName + "." + propertyName] = value;

            public void Clear() => values.Clear();

            /// <summary>
            /// The value is stored before PropertyChanged is raised, so a handler that reads the
            /// property sees the page's new value.
            /// </summary>
            public void SetFromPage(string propertyName, string namespaceName, object value)
            {
                Update(propertyName, namespaceName, value);
                PropertyChanged(propertyName, namespaceName);
            }
        }

        private readonly Properties properties = new Properties();
        private readonly JSPromiseRegistry registry;

        /// <summary>
        /// xUnit creates a new instance for each test, so neither the registry nor the property
        /// manager is shared between tests; the five lambdas passed before the property manager do
        /// nothing.
        /// </summary>
        public JavaScriptFunctionsTests()
        {
            // As the browser window makes its registries: the page's properties live in the
            // property manager.
            registry = new JSAPIRegistryFactory((f, ns) => { }, (p, ns, a) => { }, (e, ns) => { }, (f, ns) => { }, (e, ns) => { }, properties).GetJSPromiseRegistry();
        }

        /// <summary>
        /// Calls a promise function and returns the argument list passed to the success callback.
        /// It reads the callbacks at once, so it expects the promise to settle synchronously. The
        /// test fails if the failure callback was called, or if the success callback was not called
        /// exactly once.
        /// </summary>
        private object[] Call(string name, string ns, params object[] arguments)
        {
            var success = new Function();
            var failure = new Function();
            registry.OnPromiseFunctionCalled(name, ns, arguments, success, failure);
            Assert.Empty(failure.Calls);
            return success.Calls.Single();
        }

        [Fact]
        public void ThePageSetsTheActiveSymbols_AndReadsThemBackOneAtATimeWithItsLocale()
        {
            var updater = new ActiveSymbolsUpdater(new Locale(), supportMultipleIds: false);
            var seen = new List<ActiveSymbols>();
            var symbols = new SymbolFunctions(new NullCurrentPortfolioDelegate(), updater);
            symbols.RegisterPromiseFunctionsWithRegistry(registry);

            // The tickers arrive as one argument that is itself an array; with supportMultipleIds
            // false, only the first ticker is read back.
            Call(SymbolFunctions.SetActiveSymbolsName, JSNamespace.PromisesController, new object[] { new object[] { "ACME-US", "GLOBEX-US" } });
            // Element 0 is the first argument passed to the success callback: the active-symbols
            // object.
            var active = (IJavaScriptObject)Call(SymbolFunctions.GetActiveSymbolsName, JSNamespace.PromisesController)[0];

            Assert.Equal(new[] { "ACME-US" }, (string[])active.GetValue(ActiveSymbols.Keys.Ticker));
            Assert.Equal("JAVASCRIPT", active.GetValue(ActiveSymbols.Keys.Source));
            Assert.Equal("en-US", active.GetValue(ActiveSymbols.Keys.Locale));
        }

        [Fact]
        public void ThePageListsAndChoosesBroadcastChannels()
        {
            var channels = new Channels();
            new BroadcastChannelsFunctions(channels).RegisterPromiseFunctionsWithRegistry(registry);

            Assert.Equal(true, Call("shouldDisplayMenu", JSNamespace.PromiseBroadcastChannels)[0]);
            Assert.Equal(new[] { "Red", "Blue" }, Call("getAvailableChannels", JSNamespace.PromiseBroadcastChannels)[0]);
            // Select and unselect act on Channels.Selected, so after adding Blue and removing Red
            // only Blue remains.
            Call("selectChannel", JSNamespace.PromiseBroadcastChannels, "Blue");
            Call("unselectChannel", JSNamespace.PromiseBroadcastChannels, "Red");
            Assert.Equal(new[] { "Blue" }, Call("getSelectedChannels", JSNamespace.PromiseBroadcastChannels)[0]);
        }

        [Fact]
        public void TheApplicationsDirtyStateIsSharedWithThePage_BothWays()
        {
            var state = new DirtyState();
            var dispatcher = new ApplicationDirtyStateDispatcher(properties, state);
            dispatcher.RegisterPromisePropertiesWithRegistry(registry);
            // Registering publishes the current state, false, into the property manager before any
            // change.
            Assert.Equal(false, properties.Get("ApplicationDirty", JSNamespace.PromisesController));

            state.ApplicationDirty = true;
            Assert.Equal(true, properties.Get("ApplicationDirty", JSNamespace.PromisesController));

            // A boolean written by the page is applied to the state; a non-boolean value, or a
            // write under another namespace, leaves the state unchanged, as the following asserts
            // show.
            properties.SetFromPage("ApplicationDirty", JSNamespace.PromisesController, false);
            Assert.False(state.ApplicationDirty);
            state.ApplicationDirty = true;
            properties.SetFromPage("ApplicationDirty", JSNamespace.PromisesController, "not a flag");
            Assert.True(state.ApplicationDirty);
            properties.SetFromPage("ApplicationDirty", "another.namespace", false);
            Assert.True(state.ApplicationDirty);
        }

        [Fact]
        public void NotificationsGoToTheWorkstation_AndOnlyAsOneStringOfJson()
        {
            new NotificationTrigger().RegisterPromiseFunctionsWithRegistry(registry);
            // LocalMessages is static and may already hold messages from other tests, so the count
            // is measured from here.
            var before = StandInWorkstation.LocalMessages.Count;

            var sent = new Function();
            registry.OnPromiseFunctionCalled("triggerNotification", JSNamespace.PromisesWorkstation, new object[] { "{\"type\":\"alert\"}" }, sent, new Function());
            // The promise settles on another thread, so the test polls instead of reading Calls at
            // once.
            Assert.True(sent.WaitForCall());
            Assert.Equal("{\"type\":\"alert\"}", StandInWorkstation.LocalMessages.Last());

            var notJson = new Function();
            var twoArguments = new Function();
            // Malformed JSON and a second argument are each expected to reach the failure callback
            // and send nothing, which leaves the count only one above its start.
            registry.OnPromiseFunctionCalled("triggerNotification", JSNamespace.PromisesWorkstation, new object[] { "{not json" }, new Function(), notJson);
            registry.OnPromiseFunctionCalled("triggerNotification", JSNamespace.PromisesWorkstation, new object[] { "{}", "{}" }, new Function(), twoArguments);
            Assert.True(notJson.WaitForCall());
            Assert.True(twoArguments.WaitForCall());
            Assert.Equal(before + 1, StandInWorkstation.LocalMessages.Count);
        }

        [Fact]
        public void ALockChangeReachesTheCallbackThePageRegisteredForOnLockedChanged()
        {
            var navigation = new NullNavigationProperties();
            var callbacks = new JSEventCallbackRegistryImpl();
            // The dispatcher is not stored; the assertion below shows that constructing it is
            // enough for lock changes to reach the registered callback.
            new NavigationPropertiesDispatcher(callbacks, properties, navigation);
            var onLockedChanged = new Function();
            callbacks.Set("onLockedChanged", JSNamespace.PromisesControllerEvents, onLockedChanged);

            navigation.OnLockedChanged();

            // The callback is expected exactly once, with false as its only argument.
            Assert.Equal(new object[] { false }, onLockedChanged.Calls.Single());
        }

        [Fact]
        public void ADownloadNeverOverwritesAFile()
        {
            var dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            var report = Path.Combine(dir, "report.pdf");
            // When no file exists at the path, the name comes back unchanged.
            Assert.Equal(report, FileUtils.GetUniqueFileName(report));

            File.WriteAllText(report, "x");
            File.WriteAllText(Path.Combine(dir, "report (1).pdf"), "x");
            // With report.pdf and report (1).pdf both present, the helper skips them and returns
            // report (2).pdf.
            Assert.Equal(Path.Combine(dir, "report (2).pdf"), FileUtils.GetUniqueFileName(report));
            Directory.Delete(dir, true);
        }
    }
}
