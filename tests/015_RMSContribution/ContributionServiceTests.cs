/*
 * Runs the contribution service against a local contribution server started for each test. The
 * registry value CacheDir points at a unique temporary folder. Downloads and uploads are
 * asynchronous: each reports percentages through a callback and moves OngoingDownloads or
 * OngoingUploads, so the tests poll with WaitFor. Files the server keeps sit under its Folder by
 * contribution ID and file type, and the tests check them there after upload and removal.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.Win32;
using RMSContribution.Contribution;
using Xunit;

namespace RMSContribution.Tests
{
    /// <summary>
    /// The contribution editor's service against the stand-in contribution server on this machine.
    /// The editor's work folder is the cache folder, here a folder of the test run.
    /// </summary>
    public class ContributionServiceTests : IDisposable
    {
        /// <summary>
        /// A field initializer, so each test instance starts its own server and Dispose stops it.
        /// </summary>
        private readonly ContributionServer.ContributionServer _server = ContributionServer.ContributionServer.Start();
        /// <summary>
        /// A GUID in the name keeps different runs from sharing a cache folder.
        /// </summary>
        private readonly string _cache = Path.Combine(Path.GetTempPath(), "rms-tests-" + Guid.NewGuid().ToString("N"));
        private readonly ContributionService _service;

        public ContributionServiceTests()
        {
            // The asserted description path lies under this folder, so the value is set before the
            // service is created.
            using (var key = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\FileLocations"))
                key.SetValue("CacheDir", _cache);
            // TrimEnd drops the URL's trailing slash before the URL is used as the host.
            _service = new ContributionService { ContributionHost = _server.Url.TrimEnd('/'), ContributionAuth = "token;jdoe|123456", ContributionId = "C100" };
        }

        public void Dispose()
        {
            _server.Dispose();
            // Deletes only the value; passing false means a missing value does not throw.
            using (var key = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\FileLocations"))
                key.DeleteValue("CacheDir", false);
            if (Directory.Exists(_cache))
                Directory.Delete(_cache, true);
        }

        /// <summary>
        /// Polls every 50 ms for up to 20 s and then asserts once more, so a condition that never
        /// holds fails the test instead of hanging it.
        /// </summary>
        private static void WaitFor(Func<bool> condition)
        {
            var stopwatch = Stopwatch.StartNew();
            while (!condition() && stopwatch.Elapsed < TimeSpan.FromSeconds(20))
                Thread.Sleep(50);
            Assert.True(condition());
        }

        [Fact]
        public void AContributionLoadsItsDescriptionAndAttachmentsWhoseHashesMatch()
        {
            string description;
            List<ContributionFile> files;
            _service.DownloadContribution("C100", out description, out files);

            // Backslashes in the returned path become forward slashes before it is compared with
            // Path.Combine's result.
            Assert.Equal(Path.Combine(_cache, "contribution", "jdoe_123456", "C100", "description.rtf"), description.Replace('\\', '/'));
            Assert.Contains("Quarterly outlook", File.ReadAllText(description));
            var assumptions = files.Single(f => f.type == "ATTACHMENT");
            Assert.Equal("assumptions.txt", assumptions.name);

            // RemoteHash comes from the file list; after the download, LocalHash must equal it.
            var attachment = new Attachment { Name = assumptions.name, RemoteHash = assumptions.hash, LocalFile = _service.GetWorkDir() + "\\assumptions.txt" };
            var progress = new List<int>();
            _service.DownloadAsync(attachment.Name, attachment.LocalFile, "ATTACHMENT", (file, percent) => { lock (progress) progress.Add(percent); });
            // Waits until no download is ongoing and a 100 report has arrived. The list is locked
            // because the callbacks may run off the test thread.
            WaitFor(() => _service.OngoingDownloads == 0 && progress.Contains(100));

            attachment.UpdateLocalHash();
            Assert.Equal(attachment.RemoteHash, attachment.LocalHash);
            // The first report is 0, so progress is reported from the start of the transfer.
            Assert.Equal(0, progress[0]);
        }

        [Fact]
        public void AnUploadedAttachmentIsListedAndCanBeRemoved()
        {
            var local = Path.Combine(Path.GetTempPath(), "rms-upload-" + Guid.NewGuid().ToString("N") + ".txt");
            File.WriteAllText(local, "new figures");
            try
            {
                var done = new ManualResetEventSlim();
                // Done is set at 100 percent; the OngoingUploads wait that follows confirms the
                // upload is no longer counted.
                _service.UploadFileAsync(local, "figures.txt", "ATTACHMENT", (file, percent) => { if (percent == 100) done.Set(); });
                Assert.True(done.Wait(TimeSpan.FromSeconds(20)));
                WaitFor(() => _service.OngoingUploads == 0);

                string description;
                List<ContributionFile> files;
                _service.DownloadContribution("C100", out description, out files);
                var uploaded = files.Single(f => f.name == "figures.txt");
                var attachment = new Attachment { LocalFile = local };
                attachment.UpdateLocalHash();
                Assert.Equal(attachment.LocalHash, uploaded.hash);
                // 11 is the byte length of "new figures".
                Assert.Equal(11, uploaded.size);

                _service.RemoveFile("figures.txt", "ATTACHMENT");
                // Removal is checked in the server's folder and polled, because it finishes
                // asynchronously.
                WaitFor(() => !File.Exists(Path.Combine(_server.Folder, "C100", "ATTACHMENT", "figures.txt")));
            }
            finally
            {
                File.Delete(local);
            }
        }

        [Fact]
        public void AnAttachmentWhoseNameHoldsAnAmpersandKeepsItsName()
        {
            var local = Path.Combine(Path.GetTempPath(), "rms-upload-" + Guid.NewGuid().ToString("N") + ".txt");
            File.WriteAllText(local, "R and D");
            try
            {
                var done = new ManualResetEventSlim();
                _service.UploadFileAsync(local, "R&D #1.txt", "ATTACHMENT", (file, percent) => { if (percent == 100) done.Set(); });
                Assert.True(done.Wait(TimeSpan.FromSeconds(20)));
                // The stored name must keep "&" and "#" unchanged.
                var stored = Path.Combine(_server.Folder, "C100", "ATTACHMENT", "R&D #1.txt");
                Assert.True(File.Exists(stored));

                _service.RemoveFile("R&D #1.txt", "ATTACHMENT");
                WaitFor(() => !File.Exists(stored));
            }
            finally
            {
                File.Delete(local);
            }
        }

        [Fact]
        public void AFailedTransferIsNotReportedAsComplete()
        {
            var progress = new List<int>();
            // missing.txt is not on the server, so this download fails; the wait only needs the
            // counter to fall back to zero.
            _service.DownloadAsync("missing.txt", _service.GetWorkDir() + "\\missing.txt", "ATTACHMENT", (file, percent) => { lock (progress) progress.Add(percent); });
            WaitFor(() => _service.OngoingDownloads == 0);

            var local = Path.Combine(Path.GetTempPath(), "rms-upload-" + Guid.NewGuid().ToString("N") + ".txt");
            File.WriteAllText(local, "new figures");
            try
            {
                // With no authorization the upload is refused, and neither of the two failed
                // transfers may report 100.
                _service.ContributionAuth = null;
                _service.UploadFileAsync(local, "figures.txt", "ATTACHMENT", (file, percent) => { lock (progress) progress.Add(percent); });
                WaitFor(() => _service.OngoingUploads == 0);
            }
            finally
            {
                File.Delete(local);
            }
            Assert.DoesNotContain(100, progress);
        }

        [Fact]
        public void TheConnectionTestSucceedsOnlyAgainstAServer()
        {
            // HasConnected turns true once the asynchronous test reaches the server.
            _service.TestConnectionAsync();
            WaitFor(() => _service.HasConnected);

            var unreachable = new ContributionService { ContributionHost = "http://localhost:1" };
            unreachable.TestConnectionAsync();
            // A fixed wait is used because HasConnected stays false here, so there is nothing to
            // poll for.
            Thread.Sleep(1000);
            Assert.False(unreachable.HasConnected);
        }

        [Fact]
        public void WithoutAuthorizationTheServerRefusesTheFileList()
        {
            _service.ContributionAuth = null;
            List<ContributionFile> files;
            // The WebException carries the server's response, whose status must be Unauthorized.
            var error = Assert.Throws<System.Net.WebException>(() => _service.DownloadFileList("C100", out files));
            Assert.Equal(System.Net.HttpStatusCode.Unauthorized, ((System.Net.HttpWebResponse)error.Response).StatusCode);
            // After the refusal, IsReady reports false.
            Assert.False(_service.IsReady());
        }
    }

    /// <summary>
    /// The HTML of the contribution's description, from the document the RTF loads into (WPF's
    /// RTF reader does not run under Mono: the document is given as its XAML).
    /// </summary>
    public class HtmlFromXamlConverterTests
    {
        [Fact]
        public void ADocumentBecomesHtmlWithItsStyles()
        {
            // Each element declares the WPF presentation namespace itself, while the FlowDocument
            // root declares none.
            const string xaml = "<FlowDocument><Paragraph xmlns=\"http://schemas.microsoft.com/winfx/2006/xaml/presentation\" TextAlignment=\"Center\" Margin=\"0,0,0,10\">"
                + "<Run FontWeight=\"Bold\" Foreground=\"#FFFF0000\">Q3 &amp; Q4</Run><LineBreak /><Hyperlink NavigateUri=\"http://example.com/?a=1&amp;b=2\">link</Hyperlink></Paragraph>"
                + "<List xmlns=\"http://schemas.microsoft.com/winfx/2006/xaml/presentation\" MarkerStyle=\"Decimal\"><ListItem><Paragraph>one</Paragraph></ListItem></List>"
                + "<Table xmlns=\"http://schemas.microsoft.com/winfx/2006/xaml/presentation\"><Table.Columns><TableColumn /></Table.Columns><TableRowGroup><TableRow><TableCell ColumnSpan=\"2\"><Paragraph>cell</Paragraph></TableCell></TableRow></TableRowGroup></Table></FlowDocument>";

            // Trace: center alignment and margin 0,0,0,10 become one style attribute with px
            // units. The ARGB colour #FFFF0000 becomes #FF0000. The decimal list becomes ol, and
            // ColumnSpan becomes colspan.
            Assert.Equal(
                "<div><p style=\"text-align:center;margin:0px 0px 10px 0px\"><span style=\"font-weight:bold;color:#FF0000\">Q3 &amp; Q4</span><br /><a href=\"http://example.com/?a=1&amp;b=2\">link</a></p>"
                + "<ol><li><p>one</p></li></ol>"
                + "<table><tbody><tr><td colspan=\"2\"><p>cell</p></td></tr></tbody></table></div>",
                HtmlFromXamlConverter.ConvertXamlToHtml(xaml, false));
            // Passing true as the second argument wraps the output in html and body.
            Assert.StartsWith("<html><body><div>", HtmlFromXamlConverter.ConvertXamlToHtml("<FlowDocument />", true));
        }
    }
}
