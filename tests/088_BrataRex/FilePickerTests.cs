/*
 * Drives the file picker with fakes in place of its collaborators, raising the page's calls
 * directly through the JavaScript promise registry. Open resets the registry, builds a
 * FilePickerApp with the fakes, counts its close requests and loads it. Call then dispatches a
 * named binding with recording success and failure callbacks. The tests check that a pick is
 * parsed into Result and closes the picker, that a cancel closes without a result, and that bad
 * input or a fatal error shows one error message and closes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Interop.Browser;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Services;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BrataRex.FilePicker;
using BrataRex.FilePicker.Models;
using Microsoft.Identity.Client;
using Microsoft.VisualBasic;
using Newtonsoft.Json.Linq;
using QuavoTec;
using Xunit;

namespace BrataRex.Tests
{
    public class FilePickerTests
    {
        /// <summary>
        /// Records each asynchronous call's arguments. The synchronous variants throw, so any path
        /// that used them would fail the test.
        /// </summary>
        private class Function : IJavaScriptFunction
        {
            public readonly List<object[]> Calls = new List<object[]>();
            public object Execute(Array arguments) => throw new NotSupportedException();
            public void AsyncExecute(Array arguments) => Calls.Add(arguments.Cast<object>().ToArray());
            public void AsyncExecuteWithReturnValue(Array arguments, object returnValueCallback) => throw new NotSupportedException();
        }

        /// <summary>
        /// HasAppLoaded turns true after the first navigation, and the load-failure event is never
        /// raised.
        /// </summary>
        private class Loader : IWebAppLoader
        {
            public int Navigations;
            public bool HasAppLoaded => Navigations > 0;
            public void NavigateUrlOnLoad() => Navigations++;
            public event EventHandler<int> WebAppLoadFailed;
            public void Dispose() { }
        }

        /// <summary>
        /// Records the requested scopes and answers with a token built from the first scope. The
        /// other token calls throw.
        /// </summary>
        private class Tokens : IMicrosoftIdentityTokenManager
        {
            public readonly List<string> Scopes = new List<string>();
            public Task<string> AcquireAccessTokenAsync(string[] scopes = null, CancellationToken cancellationToken = default, bool allowInteractiveFallback = true)
            {
                Scopes.AddRange(scopes);
                return Task.FromResult("token-for-" + scopes[0]);
            }
            public Task<AuthenticationResult> AcquireTokenInteractiveAsync(string[] scopes = null, CancellationToken cancellationToken = default) => throw new NotSupportedException();
            public Task<AuthenticationResult> AcquireTokenSilentlyAsync(string[] scopes = null, CancellationToken cancellationToken = default) => throw new NotSupportedException();
            public Task RemoveAccountsAsync() => Task.CompletedTask;
        }

        /// <summary>
        /// Records every message shown and always answers Ok.
        /// </summary>
        private class Dialog : ICustomWinformDialogWrapper
        {
            public readonly List<string> Messages = new List<string>();
            public MsgBoxResult ShowDialog(string message, DMUtilities.CustomWinformDialogOptions options = null)
            {
                Messages.Add(message);
                return MsgBoxResult.Ok;
            }
        }

        /// <summary>
        /// Every callback the registry would send to the page is a no-op, so only the registry's
        /// dispatch of page calls matters here.
        /// </summary>
        private readonly JSPromiseRegistryImpl _registry = new JSPromiseRegistryImpl((f, ns) => { }, (p, ns, a) => { }, (e, ns) => { }, (f, ns) => { }, (e, ns) => { });
        private readonly Loader _loader = new Loader();
        private readonly Tokens _tokens = new Tokens();
        private readonly Dialog _dialog = new Dialog();
        private readonly Function _success = new Function();
        private readonly Function _failure = new Function();
        /// <summary>
        /// Counts CloseRequested across every picker opened within one test; xUnit gives each test
        /// a fresh instance, so the count starts at zero.
        /// </summary>
        private int _closes;

        private FilePickerApp Open()
        {
            var options = new FilePickerInputOptions
            {
                BaseUrl = "https://contoso.sharepoint.example",
                PickedItemsOptions = new PickedItemsOptions { Mode = PickedItemMode.Default }
            };
            // As the picker's dialog does, each picker starts on an emptied registry.
            _registry.Reset();
            var app = new FilePickerApp(options, _registry, _loader, _tokens, _dialog);
            app.CloseRequested += (s, e) => _closes++;
            app.LoadPicker();
            return app;
        }

        private void Call(string function, params object[] arguments) =>
            _registry.OnPromiseFunctionCalled(function, FilePickerBindings.FilePickerBindingsNamespace, arguments, _success, _failure);

        // The page's calls that answer a value (GetPickerInputOptions, GetAccessToken) answer through
        // WPF's dispatcher, which Mono does not implement: the calls that end the picker are tested.
        [Fact]
        public void LoadingNavigatesThePicker_APickIsKeptAndClosesIt_ACancelClosesWithoutOne()
        {
            var picked = Open();

            // The pick payload is JSON text. Result exposes it parsed, indexed here by items,
            // first entry, then name.
            Call(FilePickerBindings.OnPick, "{\"items\":[{\"name\":\"Model.xlsx\"}]}");

            Assert.Equal(1, _loader.Navigations);
            Assert.Equal("Model.xlsx", (string)picked.Result["items"][0]["name"]);
            Assert.Equal(1, _closes);

            // The second picker shares the loader and the close counter, so closes now reaches 2.
            var cancelled = Open();
            Call(FilePickerBindings.OnCancel);

            Assert.Null(cancelled.Result);
            Assert.Equal(2, _closes);
            Assert.Empty(_dialog.Messages);
        }

        [Theory]
        [InlineData("OnPick", "not json")]
        [InlineData("OnFatalError", "403")]
        public void ABadPickOrAFatalErrorShowsTheErrorAndCloses(string function, string argument)
        {
            var app = Open();

            // An unparseable pick and a fatal-error report end the same way: no result, exactly
            // one FatalErrorMessage dialog and one close.
            Call(function, argument);

            Assert.Null(app.Result);
            Assert.Equal(new[] { FilePickerApp.FatalErrorMessage }, _dialog.Messages);
            Assert.Equal(1, _closes);
        }
    }
}
