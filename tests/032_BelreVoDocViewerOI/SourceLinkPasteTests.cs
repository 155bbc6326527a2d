/*
 * Drives the document viewer's SourceLinkPaster through reflection, handing it an Excel
 * Application and an IClipboardContentGetter that returns fixed text. Paste creates the instance
 * through a possibly non-public constructor and calls its Paste method. It rethrows the inner
 * exception of a TargetInvocationException, so Assert.Throws sees the paster's own exception type.
 * The tests expect JSON content to be written downward from the selected cell, with hyperlinks
 * only where a source link is given. Empty, non-JSON and unknown-action input are expected to
 * fail.
 */
using System;
using System.Reflection;
using BelreVo.DocViewerOI.CoiHandlerHelpers;
using BelreVo.DocViewerOI.Interfaces;
using BelreVo.Interop.CoiDirector;
using Microsoft.Office.Interop.Excel;
using Xunit;

namespace BelreVo.DocViewerOI.Tests
{
    /// <summary>
    /// The document viewer's paste of source links into Excel. Its clipboard is WPF's, which does not run under
    /// Mono: the paste is driven here with the clipboard's text handed in, as the dispatcher hands in its getter.
    /// </summary>
    public class SourceLinkPasteTests
    {
        /// <summary>
        /// Returns the same text on every call, so the paster reads exactly what the test supplies.
        /// </summary>
        private sealed class ClipboardText : IClipboardContentGetter
        {
            private readonly string _text;
            public ClipboardText(string text) { _text = text; }
            public string GetText() => _text;
        }

        private static void Paste(Application excel, string clipboard)
        {
            // Looked up by full type name through the handler's assembly. Constructor arguments
            // are the Excel application and the clipboard getter, in that order.
            var paster = typeof(CoiHandler).Assembly.GetType("BelreVo.DocViewerOI.Services.SourceLinkPaster");
            var instance = Activator.CreateInstance(paster, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance, null,
                new object[] { excel, new ClipboardText(clipboard) }, null);
            try
            {
                paster.GetMethod("Paste").Invoke(instance, null);
            }
            catch (TargetInvocationException failure)
            {
                // Unwrapping keeps the paster's exception type for Assert.Throws.
                throw failure.InnerException;
            }
        }

        [Fact]
        public void Paste_WritesEachItemDownFromTheActiveCellWithItsSourceLink()
        {
            var excel = new Application();
            var sheet = (Worksheet)excel.Workbooks.Add().ActiveSheet;
            // The selection sets where writing starts: the first item goes to B2, the next to B3.
            sheet.Range["B2"].Select();

            Paste(excel, @"{ ""action"": ""copy"", ""content"": [
                { ""text"": ""Revenue 2023"", ""additional_info"": { ""source_link"": ""https://docs.example/10-K#p12"" } },
                { ""text"": ""No link here"" } ] }");

            Assert.Equal("Revenue 2023", sheet.Range["B2"].Value2);
            Assert.Equal("No link here", sheet.Range["B3"].Value2);
            Hyperlink link = sheet.Range["B2"].Hyperlinks[1];
            Assert.Equal("https://docs.example/10-K#p12", link.Address);
            // The second item has no additional_info, so the sheet holds one hyperlink only.
            Assert.Equal(1, sheet.Hyperlinks.Count);
        }

        [Fact]
        public void Paste_RefusesAClipboardWithoutDocViewerContent_AndOtherActionsAreNotSupported()
        {
            var excel = new Application();
            excel.Workbooks.Add();
            // Empty text throws InvalidOperationException, and text that is not JSON fails in the
            // JSON reader. An action id the dispatcher does not handle throws
            // NotSupportedException.
            Assert.Throws<InvalidOperationException>(() => Paste(excel, ""));
            Assert.Throws<Newtonsoft.Json.JsonReaderException>(() => Paste(excel, "plain text"));

            var other = new BelreVo.Interop.CoiEvent.CoiEventImplClass { ActionID = "DocViewerOI.SomethingElse" };
            Assert.Throws<NotSupportedException>(() => new CoiCommandDispatcher(excel).ExecuteCommand(other));
        }
    }
}
