/*
 * Drives the template library inside a live Excel instance through the Office add-in and the COI
 * director, with a user signed in through StandInSignIn. The constructor signs in, turns off the
 * Office cache, points the library's cache at a new temporary folder, registers the hook keys and
 * connects the add-in. Dispose undoes these steps and then removes the cache. Tests post actions
 * to the director as the ribbon does and read the menu XML from the add-in's getContent callback.
 * They also check the files the library writes: the template list, the history of opened templates
 * with their etags, and the recently viewed list.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.CoiAddin;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas.Tests;
using Extensibility;
using Microsoft.Office.Core;
using Microsoft.Win32;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BelreVo.TemplateLibrary.Tests
{
    /// <summary>
    /// The template library in Excel as Office runs it: OfficeHost's add-in and director load it from
    /// HookKeys.reg, the signed-in user's menus route its actions, and the template library service
    /// of the data service stand-in serves the templates. Each test has a cache folder of its own.
    /// </summary>
    public class TemplateLibraryTests : IDisposable
    {
        private const string OfficeIntegration = @"Software\BelreVo\OfficeIntegration";
        private const string EnvironmentSettings = @"Software\BelreVo\Environment";
        /// <summary>
        /// Each instance gets its own folder, so one test's downloaded list and history do not
        /// carry into the next.
        /// </summary>
        private readonly string _cache = Path.Combine(Path.GetTempPath(), "tl-" + Guid.NewGuid().ToString("N"));
        private readonly OfficeAddinClass _addin = new OfficeAddinClass();
        private readonly Excel.Application _excel = new Excel.Application();
        /// <summary>
        /// The custom array is passed by ref to both OnConnection and OnDisconnection, so it has to
        /// be a variable.
        /// </summary>
        private Array _custom = new object[0];

        public TemplateLibraryTests()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            using (var settings = Registry.CurrentUser.CreateSubKey(OfficeIntegration))
            {
                settings.SetValue("DisableOfficeCache", 1);
                // The trailing backslash is part of the value stored as the cache path.
                settings.SetValue("TemplateLibraryCachePath", _cache + "\\");
            }
            // Registration runs before OnConnection, so the hook keys are in place when the add-in
            // starts.
            global::OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"));
            // Connects as at Excel startup, with the add-in passed as its own instance argument.
            _addin.OnConnection(_excel, ext_ConnectMode.ext_cm_Startup, _addin, ref _custom);
        }

        public void Dispose()
        {
            // Disconnects before removing the settings and the sign-in it was connected with.
            _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref _custom);
            using (var settings = Registry.CurrentUser.CreateSubKey(OfficeIntegration))
            {
                settings.DeleteValue("DisableOfficeCache", false);
                settings.DeleteValue("TemplateLibraryCachePath", false);
            }
            // Deletes the whole environment key, including the morph values that one test writes.
            Registry.CurrentUser.DeleteSubKeyTree(EnvironmentSettings, false);
            StandInSignIn.SignOut();
            // A download the menu started may still be writing into the cache.
            for (int attempt = 0; Directory.Exists(_cache); attempt++)
            {
                // An IOException is retried after 100 ms for attempts 0 to 49, which is about five
                // seconds. On the 51st failure the filter no longer matches, and the exception
                // escapes from Dispose.
                try { Directory.Delete(_cache, true); }
                catch (IOException) when (attempt < 50) { Thread.Sleep(100); }
            }
        }

        private static ICoiDirectorInternal Director => new CoiDirectorClass();

        /// <summary>
        /// Posts an action as a ribbon button would, adding the button's tag as BUTTON_TAG when one
        /// is given. The test fails if no loaded component takes the event.
        /// </summary>
        private static void Post(string actionId, string tag = null)
        {
            var coiEvent = new CoiEventImplClass { ActionID = actionId };
            if (tag != null)
                coiEvent.SetProperty("BUTTON_TAG", tag);
            Assert.True(Director.PostEventIfComponentLoaded(coiEvent), actionId + " reached no component");
        }

        /// <summary>What the ribbon's template library menu shows: its getContent callback's answer.</summary>
        private string MenuContent() => _addin.GetContent(new RibbonControlClass("TemplateLibrary.OfficeMenu", "TemplateLibrary.OfficeMenu.TL2022Content"));

        /// <summary>
        /// Polls every 50 ms for up to 20 seconds for work that finishes after a post returns, then
        /// asserts once more, so a condition still false at the deadline fails the test.
        /// </summary>
        private static void WaitFor(Func<bool> condition)
        {
            var watch = Stopwatch.StartNew();
            while (!condition() && watch.Elapsed < TimeSpan.FromSeconds(20))
                Thread.Sleep(50);
            Assert.True(condition());
        }

        [Fact]
        public void OfficeHostsExcelShowsTheTemplateLibraryMenuAndPassesItsUpdateToTheLibrary()
        {
            var output = new StringWriter();
            // Runs OfficeHost as Excel with a single input line, the update action, and collects
            // everything it prints.
            global::OfficeHost.Program.Run(new[] { "excel" }, new StringReader("TemplateLibrary.UpdateMenu\n"), output);

            Assert.Contains("dynamicMenu TemplateLibrary.OfficeMenu \"Template Library\"", output.ToString());
            Assert.Contains("TemplateLibrary.UpdateMenu: handled by the program's component for it", output.ToString());
        }

        [Fact]
        public void UpdatingTheMenuDownloadsTheTemplateListIntoTheCacheAndGivesItsRibbonXml()
        {
            // The menu is read only after the update post returns, and by then repo.json is
            // expected in the cache.
            Post("TemplateLibrary.UpdateMenu");

            var menu = MenuContent();
            Assert.Contains("<menu label=\"Financial Models\"", menu);
            Assert.Contains("label=\"DCF Model\" tag=\"Financial Models/DCF Model.xlsx\"", menu);
            Assert.Contains("ActionID=\"TemplateLibrary.Template\"", menu);
            Assert.Contains("label=\"Template Library help\" tag=\"https://templates.belrevo.example/help\"", menu);
            // Comparables carries a new icon until it is first downloaded; its menu shows it too.
            Assert.Contains("<menu label=\"Financial Models\" imageMso=\"WhatsNewRecentUpdates\"", menu);
            // repo.json is the template list as it was downloaded into the cache.
            Assert.True(File.Exists(Path.Combine(_cache, "repo.json")));
        }

        [Fact]
        public void OpeningATemplateMakesAWorkbookFromItAndRemembersItsEtagInTheJsonCache()
        {
            Post("TemplateLibrary.UpdateMenu");

            // The tag is the template's path in the list: the folder and the file name joined by a
            // slash.
            Post("TemplateLibrary.Template", "Financial Models/Comparables.xlsx");

            // Excel names a workbook created from a template after the file with 1 appended, so
            // this name shows the template was used to create a new workbook rather than opened.
            Assert.Equal("Comparables1", _excel.ActiveWorkbook.Name);
            // The downloaded file is kept in the cache under the same folder path as its tag.
            Assert.True(File.Exists(Path.Combine(_cache, "Financial Models", "Comparables.xlsx")));
            var history = File.ReadAllText(Path.Combine(_cache, "history.json"));
            // history.json keys its entries by tag and stores the etag that came with the
            // download.
            Assert.Contains("\"Financial Models/Comparables.xlsx\":{\"Etag\":\"3a54408bba6571a1a758897c1f6bdcbb\"", history);
            // Downloaded once, the template's new icon is gone from the menu.
            Post("TemplateLibrary.UpdateMenu");
            Assert.DoesNotContain("WhatsNewRecentUpdates", MenuContent());
        }

        [Fact]
        public void ATemplateRepublishedSinceItWasOpenedShowsItsNewIconAgain()
        {
            // Comparables was opened when it had other content; the list now gives a new etag and,
            // as before, no new-until date.
            Directory.CreateDirectory(_cache);
            // The stored etag differs from the one the list now gives, and NewUntil holds
            // DateTime's default value, so only the etag change can bring the icon back.
            File.WriteAllText(Path.Combine(_cache, "history.json"),
                "{\"Financial Models/Comparables.xlsx\":{\"Etag\":\"0b1c2d3e4f5a6b7c8d9e0f1a2b3c4d5e\",\"NewUntil\":\"0001-01-01T00:00:00\",\"RefreshOnOpen\":false}}");

            Post("TemplateLibrary.UpdateMenu");

            Assert.Contains("<menu label=\"Financial Models\" imageMso=\"WhatsNewRecentUpdates\"", MenuContent());
        }

        [Fact]
        public void ForAMorphedUserAnOpenedTemplateJoinsTheRecentlyViewedMenu()
        {
            // Writing a morph address and password to the environment key makes the signed-in user
            // a morphed one; Dispose deletes the key afterwards.
            using (var environment = Registry.CurrentUser.CreateSubKey(EnvironmentSettings))
            {
                environment.SetValue("MorphEmailAddress", "client@example.com");
                environment.SetValue("MorphPassword", "secret");
            }
            Post("TemplateLibrary.UpdateMenu");
            // There is no Recently Viewed menu until a template has been opened.
            Assert.DoesNotContain("Recently Viewed", MenuContent());

            Post("TemplateLibrary.Template", "Financial Models/DCF Model.xlsx");

            var recentlyViewed = Path.Combine(_cache, "recently_viewed_templates.json");
            // The recently viewed list is written after the post returns, so the test waits until
            // the file names the template.
            WaitFor(() => File.Exists(recentlyViewed) && File.ReadAllText(recentlyViewed).Contains("DCF Model.xlsx"));
            Post("TemplateLibrary.UpdateMenu");
            var menu = MenuContent();
            Assert.Contains("<menu label=\"Recently Viewed\">", menu);
            // Splitting on the tag and subtracting one counts its occurrences. Two means the
            // template appears in its folder's menu and again under Recently Viewed.
            Assert.Equal(2, menu.Split(new[] { "tag=\"Financial Models/DCF Model.xlsx\"" }, StringSplitOptions.None).Length - 1);
        }

        [Fact]
        public void SignedOutTheListCannotBeFetchedAndTheMenuSaysItIsDownloading()
        {
            // Signing out after setup leaves the add-in connected while the sign-in is gone.
            StandInSignIn.SignOut();

            Post("TemplateLibrary.UpdateMenu");

            // With no list fetched, the menu shows a placeholder item and no repo.json is written.
            Assert.Contains("label=\"Downloading...\"", MenuContent());
            Assert.False(File.Exists(Path.Combine(_cache, "repo.json")));
        }

        [Fact]
        public void ATemplateMissingFromTheListOpensNoWorkbook()
        {
            Post("TemplateLibrary.UpdateMenu");

            // Button 0 is clicked when the error dialog appears, and the dialog's text is kept for
            // the assert below.
            using (var answerer = new DialogAnswerer(0))
            {
                Post("TemplateLibrary.Template", "Financial Models/Unknown.xlsx");
                // Single also requires that exactly one dialog was shown.
                Assert.StartsWith("Failed to download template 'Financial Models/Unknown.xlsx'.", answerer.Texts.Single());
            }
            // No workbook was created, so Excel reports no active workbook.
            Assert.Null(_excel.ActiveWorkbook);
        }
    }
}
