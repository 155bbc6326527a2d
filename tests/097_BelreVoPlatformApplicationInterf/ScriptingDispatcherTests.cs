/*
 * Checks ScriptingDispatcher, which finds ScriptAction-marked methods on a component, runs one by
 * name with ticker and file arguments, and reports the outcome through HostHook to an
 * IEventSinkNative. Load creates the component with GetUninitializedObject, so no constructor or
 * field initializer runs, then wires in a recording sink. ScriptedComponent declares dispatchable
 * actions alongside ones whose signatures the dispatcher must leave out. EventSink keeps each
 * (success, message) pair fired.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using BelreVo.Interop.MelsaTor;
using BelreVo.Platform.ApplicationInterface.Scripting;
using Xunit;

namespace BelreVo.Platform.ApplicationInterface.Tests
{
    /// <summary>
    /// The host runs a component's script actions by name (RunScriptAction); the dispatcher calls the
    /// marked method and reports the outcome to the host's event sink through the host hook.
    /// </summary>
    public class ScriptingDispatcherTests
    {
        [Fact]
        public void RunsTheNamedActionWithTickerAndFile_AndReportsSuccessToTheHost()
        {
            var (component, sink, dispatcher) = Load();

            // Lowercase 'pdf' reaches the action declared as 'PDF', so names match regardless of
            // case. Ticker and file go to their marked parameters, and success is reported with an
            // empty message.
            dispatcher.Dispatch("pdf", null, "FDS-US", "/tmp/report.pdf");

            Assert.Equal(new[] { "FDS-US", "/tmp/report.pdf" }, component.Exported);
            Assert.Equal(new[] { (true, "") }, sink.Completed);
        }

        [Fact]
        public void ReportsUnknownActions_Exceptions_AndFalseOrNullResultsAsFailures()
        {
            var (component, sink, dispatcher) = Load();

            dispatcher.Dispatch("Nothing", null, null, null);
            dispatcher.Dispatch("Throws", null, null, null);
            dispatcher.Dispatch("Refuses", null, null, null);
            dispatcher.Dispatch("ReturnsNull", null, null, null);
            dispatcher.Dispatch("ReturnsError", null, null, null);

            // Each failure gives its own message: an unknown name, the thrown exception's text, a
            // false bool, a null ScriptResult, and the text of ScriptResult.Error.
            Assert.Equal(new[]
            {
                (false, "No such scripting method " + typeof(ScriptedComponent) + ".Nothing"),
                (false, "boom"),
                (false, "Scripting action returned a result of false"),
                (false, "Scripting action return null."),
                (false, "no data"),
            }, sink.Completed);
        }

        /// <summary>
        /// Reporting through the callback marshals to the caller's dispatcher with Dispatcher.Invoke(Action),
        /// which Mono's WindowsBase lacks, so only the hand-over is checked here.
        /// </summary>
        [Fact]
        public void ActionsWithACallbackGetItAndReportNothingThemselves()
        {
            var (component, sink, dispatcher) = Load();

            // An action that takes a ScriptResultCallback receives it, and the dispatcher fires
            // nothing itself, leaving completion to that callback.
            dispatcher.Dispatch("Later", null, null, null);

            Assert.NotNull(component.Callback);
            Assert.Empty(sink.Completed);
        }

        [Fact]
        public void OffersOnlyActionsWhoseSignatureCanBeDispatched()
        {
            var (component, sink, dispatcher) = Load();

            // Four actions are left out: ReturnsNumber's int result, TwoTickers' second ticker,
            // ByRef's ref parameter, and CallbackAndResult's mix of callback and result. Ordinal
            // order puts 'Later' before 'PDF'.
            Assert.Equal(new[] { "Later", "PDF", "Refuses", "ReturnsError", "ReturnsNull", "Throws" },
                dispatcher.AvailableActions.Select(a => a.Name).OrderBy(n => n, StringComparer.Ordinal));
        }

        /// <summary>
        /// ComponentApplication's constructor builds HostApplicationSettings, which needs WPF and does
        /// not load under Mono, so the component is created without it.
        /// </summary>
        private static (ScriptedComponent, EventSink, ScriptingDispatcher) Load()
        {
            // Because the constructor is skipped, Exported and Callback start as null.
            var component = (ScriptedComponent)FormatterServices.GetUninitializedObject(typeof(ScriptedComponent));
            var sink = new EventSink();
            return (component, sink, new ScriptingDispatcher(component, new HostHook(component, sink)));
        }

        public class ScriptedComponent : ComponentApplication
        {
            public string[] Exported;
            public ScriptResultCallback Callback;

            public override IHostedWindow CreateWindow(IntPtr parentHwnd) => null;

            [ScriptAction("PDF")]
            public void Export([ScriptTickerParameter] string ticker, [ScriptFileParameter] string file) => Exported = new[] { ticker, file };

            [ScriptAction("Throws")]
            public void Throws() => throw new InvalidOperationException("boom");

            [ScriptAction("Refuses")]
            public bool Refuses() => false;

            [ScriptAction("ReturnsNull")]
            public ScriptResult ReturnsNull() => null;

            /// <summary>
            /// Private, yet it appears among the offered actions, so non-public methods are
            /// searched too.
            /// </summary>
            [ScriptAction("ReturnsError")]
            private ScriptResult ReturnsError() => ScriptResult.Error("no data");

            [ScriptAction("Later")]
            public void Later(ScriptResultCallback callback) => Callback = callback;

            [ScriptAction("ReturnsNumber")]
            public int ReturnsNumber() => 1;

            [ScriptAction("TwoTickers")]
            public void TwoTickers([ScriptTickerParameter] string a, [ScriptTickerParameter] string b) { }

            [ScriptAction("ByRef")]
            public void ByRef(ref string ticker) { }

            [ScriptAction("CallbackAndResult")]
            public bool CallbackAndResult(ScriptResultCallback callback) => true;
        }

        private class EventSink : IEventSinkNative
        {
            public readonly List<(bool, string)> Completed = new List<(bool, string)>();

            /// <summary>
            /// Only this event is recorded; the sink's other events do nothing.
            /// </summary>
            public void FireScriptActionCompleteEvent(bool success, string errMsg) => Completed.Add((success, errMsg));

            public void FireCaptionChangedEvent(string newCaption) { }
            public void FireSymbolChangedEvent(string newSymbol) { }
            public void FireContextMenuEvent(IMenu contextMenu) { }
            public void FireRequestCloseEvent() { }
            public void FireSymbolsChangedEvent(string[] newSymbols) { }
            public void FireUpdatePropertyEvent(ComponentProperties_t prop, object val) { }
            public void FirePortfoliosChangedEvent(object[] portfolios) { }
        }
    }
}
