/*
 * Tests how ZalleVia clears add-ins from the Office resiliency DisabledItems keys in HKCU. The
 * tests share registry keys, a static history and static events, so they run in a collection with
 * parallel runs turned off. The constructor clears the Office and ZalleVia keys, points LogsDir at
 * a fresh temporary folder, resets the history and subscribes to the static events. Dispose undoes
 * every one of these steps. Each test writes entries with Disable, runs CheckClearedItems or
 * ManualReenable, and then checks which values remain, what the events reported and what was
 * logged.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.Win32;
using Xunit;

namespace ZalleVia.Tests
{
    /// <summary>
    /// ZalleVia's re-enabling of the add-ins that Office disabled, on a stand-in Office registry:
    /// the tests write Office's resiliency entries (DisabledItems under
    /// HKCU\Software\Microsoft\Office\16.0\APP\Resiliency) as Office writes them. ZalleVia's
    /// history and settings (HKCU\Software\BelreVo\ZalleVia) and the logs start empty.
    /// </summary>
    [CollectionDefinition("office registry", DisableParallelization = true)]
    public class OfficeRegistryCollection
    {
    }

    [Collection("office registry")]
    public class ReenablingTests : IDisposable
    {
        private const string Office = @"Software\Microsoft\Office\16.0";
        private const string ZalleViaKey = @"Software\BelreVo\ZalleVia";
        private const string BelreVoAddin = @"C:\Program Files\BelreVo\fdsxl32.xll";
        private readonly string _logs = Path.Combine(Path.GetTempPath(), "zallevia-tests-" + Guid.NewGuid().ToString("N"));
        private readonly List<string> _reenabled = new List<string>();
        private readonly List<string> _ignored = new List<string>();

        public ReenablingTests()
        {
            // Passing false means a missing key is not an error, so the first test on a clean
            // registry still starts.
            Registry.CurrentUser.DeleteSubKeyTree(Office, false);
            Registry.CurrentUser.DeleteSubKeyTree(ZalleViaKey, false);
            Directory.CreateDirectory(_logs);
            // LogsDir points at the temporary folder, so the usage log that the first test reads
            // is written there.
            Registry.SetValue(@"HKEY_CURRENT_USER\Software\BelreVo\FileLocations", "LogsDir", _logs);
            // The history is static, so it is reset here; otherwise re-enable counts from an
            // earlier test would carry over into the next one.
            HistoryManager.History = null;
            // These events are static, so Dispose must unsubscribe; otherwise old test instances
            // would keep collecting into their own lists.
            DisabledAddins.AddinsReenabled += OnReenabled;
            DisabledAddins.NewIgnoredAddinsDetected += OnIgnored;
        }

        public void Dispose()
        {
            DisabledAddins.AddinsReenabled -= OnReenabled;
            DisabledAddins.NewIgnoredAddinsDetected -= OnIgnored;
            HistoryManager.History = null;
            Registry.CurrentUser.DeleteSubKeyTree(Office, false);
            Registry.CurrentUser.DeleteSubKeyTree(ZalleViaKey, false);
            using (var key = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\FileLocations"))
                key.DeleteValue("LogsDir", false);
            Directory.Delete(_logs, true);
        }

        private void OnReenabled(AddinsEventArgs e) { _reenabled.AddRange(e.Addins); }

        private void OnIgnored(AddinsEventArgs e) { _ignored.AddRange(e.Addins); }

        /// <summary>
        /// A DisabledItems value as Office writes it: a 4-byte header, the lengths in bytes of the
        /// add-in's path and of its description, then both in UTF-16 with their terminators.
        /// </summary>
        private static void Disable(string app, string valueName, string addinPath, string description)
        {
            // For the BelreVoAddin path, 36 characters plus the terminator give 37 UTF-16
            // characters, so its length field is 74 bytes.
            var path = Encoding.Unicode.GetBytes(addinPath + "\0");
            var text = Encoding.Unicode.GetBytes(description + "\0");
            // The header fills bytes 0 to 3, the path length bytes 4 to 7 and the description
            // length bytes 8 to 11, and the path starts at byte 12.
            var data = BitConverter.GetBytes(1).Concat(BitConverter.GetBytes(path.Length)).Concat(BitConverter.GetBytes(text.Length)).Concat(path).Concat(text).ToArray();
            using (var key = Registry.CurrentUser.CreateSubKey(Office + @"\" + app + @"\Resiliency\DisabledItems"))
                key.SetValue(valueName, data, RegistryValueKind.Binary);
        }

        private static string[] DisabledValues(string app)
        {
            using (var key = Registry.CurrentUser.OpenSubKey(Office + @"\" + app + @"\Resiliency\DisabledItems"))
                return key == null ? new string[0] : key.GetValueNames();
        }

        [Fact]
        public void ADisabledBelreVoAddinIsReenabledAndOthersAreLeft()
        {
            Disable("Excel", "A1", BelreVoAddin, "BelreVo Excel add-in");
            Disable("Excel", "A2", @"C:\Other\thirdparty.xll", "Another add-in");

            DisabledAddins.CheckClearedItems();

            // Only the add-in under BelreVoAddin is removed; the other add-in's value stays.
            Assert.Equal(new[] { "A2" }, DisabledValues("Excel"));
            Assert.Single(_reenabled);
            Assert.Contains("fdsxl32.xll", _reenabled[0]);
            Assert.Empty(_ignored);
            Assert.Contains("ReenableActionEnable", File.ReadAllText(Path.Combine(_logs, "AtlasUsage.log")));
        }

        [Fact]
        public void AnAddinIsReenabledWhereTheDecimalSeparatorIsAComma()
        {
            var culture = CultureInfo.CurrentCulture;
            // fr-FR uses a comma as its decimal separator, and re-enabling is expected to work
            // regardless. CurrentCulture is per thread, so the finally block restores it before
            // the next test runs.
            CultureInfo.CurrentCulture = new CultureInfo("fr-FR");
            try
            {
                Disable("Excel", "A1", BelreVoAddin, "BelreVo Excel add-in");

                DisabledAddins.CheckClearedItems();

                Assert.Empty(DisabledValues("Excel"));
            }
            finally
            {
                CultureInfo.CurrentCulture = culture;
            }
        }

        [Fact]
        public void AnAddinReenabledTooOftenIsIgnoredUntilReenabledByHand()
        {
            // With a threshold of 2, the first clear only re-enables. The second clear re-enables
            // again (2 re-enabled) and reports the add-in as ignored. The third clear leaves A1 in
            // place, and only ManualReenable clears it (3 re-enabled).
            Registry.SetValue(@"HKEY_CURRENT_USER\" + ZalleViaKey, "RepeatEnableThreshold", 2, RegistryValueKind.DWord);

            Disable("Excel", "A1", BelreVoAddin, "BelreVo Excel add-in");
            DisabledAddins.CheckClearedItems();
            Assert.Empty(_ignored);

            Disable("Excel", "A1", BelreVoAddin, "BelreVo Excel add-in");
            DisabledAddins.CheckClearedItems();
            Assert.Single(_ignored);
            Assert.True(HistoryManager.HasIgnoredAddin());

            Disable("Excel", "A1", BelreVoAddin, "BelreVo Excel add-in");
            DisabledAddins.CheckClearedItems();
            Assert.Equal(new[] { "A1" }, DisabledValues("Excel"));
            Assert.Equal(2, _reenabled.Count);

            DisabledAddins.ManualReenable("Excel");
            Assert.Empty(DisabledValues("Excel"));
            Assert.Equal(3, _reenabled.Count);
        }

        [Fact]
        public void SkippedOfficeApplicationsAreNotTouched()
        {
            // Excel is still expected to be skipped even though it is written in lower case after
            // a comma and a space, while PowerPoint is not in the list and is cleared.
            Registry.SetValue(@"HKEY_CURRENT_USER\" + ZalleViaKey, "SkipOfficeProducts", "Word, excel", RegistryValueKind.String);
            Disable("Excel", "A1", BelreVoAddin, "BelreVo Excel add-in");
            Disable("PowerPoint", "P1", @"C:\Program Files\BelreVo\comshim.dll", "BelreVo add-in");

            DisabledAddins.CheckClearedItems();

            Assert.Equal(new[] { "A1" }, DisabledValues("Excel"));
            Assert.Empty(DisabledValues("PowerPoint"));
        }

        [Fact]
        public void ATruncatedEntryIsSkipped()
        {
            // These 14 bytes hold the 12-byte header, which claims a 200-byte path, and then only
            // 2 path bytes; the entry is expected to be left alone and nothing re-enabled.
            using (var key = Registry.CurrentUser.CreateSubKey(Office + @"\Excel\Resiliency\DisabledItems"))
                key.SetValue("A1", new byte[] { 1, 0, 0, 0, 200, 0, 0, 0, 0, 0, 0, 0, 65, 0 }, RegistryValueKind.Binary);

            DisabledAddins.CheckClearedItems();

            Assert.Equal(new[] { "A1" }, DisabledValues("Excel"));
            Assert.Empty(_reenabled);
        }
    }
}
