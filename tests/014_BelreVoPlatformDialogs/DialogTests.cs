/*
 * Checks the default error page rendered from a session dictionary, and the registration of the
 * dialog API under one JavaScript namespace. The registry is built from callbacks that record each
 * function, event and property (with its access type) as namespace plus name. The assertions
 * therefore read the full names the wrapper produced.
 */
using System;
using System.Collections.Generic;
using BelreVo.Interop.BrowserMp;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Platform.Dialogs.JavaScriptUtilities;
using Xunit;

namespace BelreVo.Platform.Dialogs.Tests
{
    /// <summary>
    /// The HTML dialog's windows are WPF (the WinForms wrapper hosts WPF through ElementHost), which
    /// does not run here; these are the page it shows when its own page fails and the API it gives
    /// the page.
    /// </summary>
    public class DialogTests
    {
        [Fact]
        public void TheErrorPageCarriesTheStatusCode_AndRefusesAnythingButANumber()
        {
            // ErrorCode must be an int. Initialize records a wrong type in Errors rather than
            // throwing.
            var page = new DefaultErrorPage { Session = new Dictionary<string, object> { { "ErrorCode", 404 } } };
            page.Initialize();
            var html = page.TransformText();

            Assert.False(page.Errors.HasErrors);
            Assert.Contains("404", html);
            // Pins the exact prefix: four CRLF pairs come before the doctype.
            Assert.StartsWith("\r\n\r\n\r\n\r\n<!DOCTYPE html>", html);

            var wrong = new DefaultErrorPage { Session = new Dictionary<string, object> { { "ErrorCode", "404" } } };
            wrong.Initialize();
            Assert.True(wrong.Errors.HasErrors);
        }

        [Fact]
        public void TheDialogsApiIsRegisteredInItsNamespace_AndItsPropertiesAreWritableUnlessReadOnly()
        {
            var functions = new List<string>();
            var properties = new List<KeyValuePair<string, PropertyAccessType>>();
            var events = new List<string>();
            // The last two callbacks discard their input; only functions, properties and events
            // are recorded.
            var registry = new JSPromiseRegistryImpl((f, ns) => functions.Add(ns + "." + f), (p, ns, access) => properties.Add(new KeyValuePair<string, PropertyAccessType>(ns + "." + p, access)),
                (e, ns) => events.Add(ns + "." + e), (f, ns) => { }, (e, ns) => { });
            var dialog = new JsRegistryWrapper(registry, "FDS.promise.controller.dialog");

            dialog.RegisterProperty("Argument");
            // ereadonly is recorded as READ_ONLY, and the property registered without an access
            // type is recorded as READ_WRITE.
            dialog.RegisterProperty("DialogResults", PropertyAccessType.ereadonly);
            dialog.RegisterFunction("close", (Array args, ref object result) => { });
            dialog.RegisterEvent("interceptClose");

            Assert.Equal(new[]
            {
                new KeyValuePair<string, PropertyAccessType>("FDS.promise.controller.dialog.Argument", PropertyAccessType.READ_WRITE),
                new KeyValuePair<string, PropertyAccessType>("FDS.promise.controller.dialog.DialogResults", PropertyAccessType.READ_ONLY),
            }, properties);
            Assert.Equal(new[] { "FDS.promise.controller.dialog.close" }, functions);
            Assert.Equal(new[] { "FDS.promise.controller.dialog.interceptClose" }, events);
        }
    }
}
