/*
 * Checks two browser behaviours. First, the clipboard formatter takes HTML whose styles contain
 * braces and returns text that starts with a version header and still holds the markup unchanged.
 * Second, the script builder holds PDF and print actions requested while navigation is in progress
 * and runs them once it ends. A private handler records the ticker of each action it runs, under a
 * lock because actions may finish on other threads. The second test swaps in a plain
 * synchronization context while it runs and restores the previous one afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Platform.ApplicationInterface.Scripting;
using Xunit;

namespace BelreVo.Platform.Browser.Tests
{
    /// <summary>
    /// The browser's clipboard formatting and its script actions that wait for a page to load.
    /// </summary>
    public class ClipboardAndScriptTests
    {
        private class Handler : ScriptBuilderHandler
        {
            public readonly List<string> Run = new List<string>();

            public void ExecuteScriptPDFAction(ScriptBuilderInfo scriptInfo) { lock (Run) Run.Add(scriptInfo.Ticker); }

            public void ExecuteScriptPrintAction(ScriptBuilderInfo scriptInfo) { lock (Run) Run.Add(scriptInfo.Ticker); }

            public void ExecuteScriptSpreadSheetAction(ScriptBuilderInfo scriptInfo) { lock (Run) Run.Add(scriptInfo.Ticker); }

            public void ExecuteScriptDocumentAction(ScriptBuilderInfo scriptInfo) { lock (Run) Run.Add(scriptInfo.Ticker); }
        }

        [Fact]
        public void HtmlWithCurlyBracesInItsStylesIsCopiedAsClipboardHtml()
        {
            var html = "<style>p { color: red; }</style><p>Total</p>";

            var text = new ClipboardHtmlFormatter().Format(html);

            Assert.StartsWith("Version:0.9", text);
            Assert.Contains(html, text);
        }

        [Fact]
        public void EveryScriptActionRequestedWhileAPageLoadsRunsOnceItHasLoaded()
        {
            var context = SynchronizationContext.Current;
            // A base SynchronizationContext, whose Post queues work to the thread pool, gives the
            // script builder a context to capture; the finally block puts back whatever context
            // was current before.
            SynchronizationContext.SetSynchronizationContext(new SynchronizationContext());
            try
            {
                var handler = new Handler();
                var errors = new List<string>();
                var scripts = new ScriptBuilderDelegateImpl(TimeSpan.FromSeconds(10), handler);
                scripts.OnNavStateChanged(true);
                var pdf = scripts.ExecuteScriptPDFAction(new ScriptBuilderInfo("ACME-US", "a.pdf", r => { lock (errors) errors.Add(r.ErrorMessage); }));
                var print = scripts.ExecuteScriptPrintAction(new ScriptBuilderInfo("GLOBEX-US", "b.pdf", r => { lock (errors) errors.Add(r.ErrorMessage); }));
                // Both actions are waiting for the page before it finishes loading.
                Thread.Sleep(1000);

                scripts.OnNavStateChanged(false);

                Assert.True(Task.WaitAll(new[] { pdf, print }, TimeSpan.FromSeconds(5)));
                Assert.Empty(errors);
                // Sorting by ticker makes the check independent of which action the handler ran
                // first.
                Assert.Equal(new[] { "ACME-US", "GLOBEX-US" }, handler.Run.ToArray().OrderBy(t => t));
            }
            finally
            {
                SynchronizationContext.SetSynchronizationContext(context);
            }
        }
    }
}
