/*
 * Checks the Atlas utilities: registry settings, the log and usage log files, feature checks with
 * no licence, encryption round trips and the custom dialog's return value. Each registry test
 * works under a key named by a new GUID below Tests and deletes that whole tree afterwards. Each
 * logging test points LogsDir at a new temporary folder through the FileLocations key and removes
 * both afterwards. The dialog test uses DialogAnswerer to click a button while ShowDialog waits in
 * its modal loop.
 */
using System;
using System.IO;
using BelreVo.Utilities.Atlas;
using Microsoft.Win32;
using Xunit;

namespace BelreVo.Utilities.Atlas.Tests
{
    /// <summary>
    /// Settings of the program live under HKEY_CURRENT_USER\Software\BelreVo; each test writes under
    /// its own key and removes it.
    /// </summary>
    public class RegistryTests : IDisposable
    {
        /// <summary>
        /// A GUID in "N" format gives 32 hex digits without dashes, so repeated runs do not share a
        /// key.
        /// </summary>
        private readonly string _path = "Tests\\" + Guid.NewGuid().ToString("N");

        public void Dispose()
        {
            // Passing false means a key that was never created, because a test failed before
            // writing, does not make Dispose throw.
            Registry.CurrentUser.DeleteSubKeyTree(@"Software\BelreVo\" + _path, false);
        }

        [Fact]
        public void SettingsWrittenThroughRegistryHelperAreReadBack()
        {
            // Before anything is written, each read returns the default it was given.
            Assert.Equal(7, RegistryHelper.GetRegistryIntSetting(_path, "Count", 7));
            Assert.Equal("none", RegistryHelper.GetRegistryStringSetting(_path, "Name", "none"));

            Assert.True(RegistryHelper.SetRegistryIntSetting(_path, "Count", 3));
            Assert.True(RegistryHelper.SetRegistryStringSetting(_path, "Name", "value"));

            Assert.Equal(3, RegistryHelper.GetRegistryIntSetting(_path, "Count", 7));
            Assert.Equal("value", RegistryHelper.GetRegistryStringSetting(_path, "Name"));
            Assert.True(RegistryHelper.RegistrySettingExists(_path, "Count"));
            // RegistryKeyExists gets the parent and the child name in upper case and still finds
            // the key, because registry key names are compared without regard to case.
            Assert.True(RegistryHelper.RegistryKeyExists("Tests", _path.Substring("Tests\\".Length).ToUpperInvariant()));
        }

        [Fact]
        public void BoolAndEnumSettingsFollowTheirRules()
        {
            // Flag is 2, which is not 1, and Mode is 42, which is not a DayOfWeek member (those
            // run from 0 to 6).
            RegistryHelper.SetRegistryIntSetting(_path, "Flag", 2);
            RegistryHelper.SetRegistryIntSetting(_path, "Mode", 42);

            // Only 1 reads as true; a number with no enum member gives the default.
            Assert.False(RegistryHelper.GetRegistryBoolSetting(_path, "Flag", true));
            Assert.Equal(DayOfWeek.Monday, RegistryHelper.GetRegistryEnumSetting(_path, "Mode", DayOfWeek.Monday));
            RegistryHelper.SetRegistryIntSetting(_path, "Mode", 5);
            // 5 is Friday in DayOfWeek, so a number that matches a member is returned as that
            // member.
            Assert.Equal(DayOfWeek.Friday, RegistryHelper.GetRegistryEnumSetting(_path, "Mode", DayOfWeek.Monday));
        }

        [Fact]
        public void LazyRegistryBoolWritesThroughAndReadsOnce()
        {
            // With nothing stored yet, Value gives the default, true.
            var setting = new LazyRegistryBool(_path, "Enabled", true);
            Assert.True(setting.Value);

            setting.Value = false;

            Assert.False(setting.Value);
            // A new instance reads the key again and gets false, which shows that setting Value
            // wrote to the registry and not only to the instance.
            Assert.False(new LazyRegistryBool(_path, "Enabled", true).Value);
        }

        [Fact]
        public void MissingIntSettingWithoutDefaultFails()
        {
            // Without a default, a missing value raises an exception instead of returning 0.
            Assert.ThrowsAny<Exception>(() => RegistryHelper.GetRegistryIntSetting(_path, "Missing"));
        }
    }

    public class LoggingTests : IDisposable
    {
        private const string FileLocations = @"Software\BelreVo\FileLocations";
        /// <summary>
        /// A new temporary folder per instance keeps one test's log text out of another's.
        /// </summary>
        private readonly string _logs = Path.Combine(Path.GetTempPath(), "atlas-logs-" + Guid.NewGuid().ToString("N"));

        public LoggingTests()
        {
            // Log finds its folder through this value, so the value is written before any test
            // logs.
            using (var key = Registry.CurrentUser.CreateSubKey(FileLocations))
                key.SetValue("LogsDir", _logs);
        }

        public void Dispose()
        {
            using (var key = Registry.CurrentUser.CreateSubKey(FileLocations))
                key.DeleteValue("LogsDir", false);
            // The folder may not exist if nothing was logged, so it is checked before deleting.
            if (Directory.Exists(_logs))
                Directory.Delete(_logs, true);
        }

        /// <summary>
        /// The file is read on each use, so it includes everything logged up to that point.
        /// </summary>
        private string LogText => File.ReadAllText(Path.Combine(_logs, "Atlas.log"));

        [Fact]
        public void LogWritesLevelCallerAndMessageToTheLogFile()
        {
            Log.Info("info for the log file");
            Log.Error("it failed", new InvalidOperationException("bad state"));

            Assert.Contains("[AtlasLogLevelInfo]", LogText);
            // The caller is recorded as namespace, class and method, and the source file name
            // follows with a parenthesis.
            Assert.Contains("BelreVo.Utilities.Atlas.Tests.LoggingTests.LogWritesLevelCallerAndMessageToTheLogFile: info for the log file", LogText);
            Assert.Contains("AtlasTests.cs(", LogText);
            // The exception's message follows the log message after a full stop and two spaces.
            Assert.Contains("it failed.  Exception: bad state", LogText);
        }

        [Fact]
        public void LoggingTimerLogsItsScopeAndSeconds()
        {
            using (new LoggingTimer("loading the workbook"))
            {
            }

            // The elapsed time varies, so the pattern accepts any whole number of seconds with
            // exactly two decimals.
            Assert.Matches(@"loading the workbook = \d+\.\d\d seconds", LogText);
        }

        [Fact]
        public void UsageEventsGoToTheUsageLog()
        {
            // Timing entries go to a separate usage file, not to Atlas.log.
            Log.LogTiming("Open", 1.5f, "Excel", "16.0");

            var usage = File.ReadAllText(Path.Combine(_logs, "AtlasUsage.log"));
            Assert.Contains("AtlasTiming", usage);
            Assert.Contains("Metric=Open", usage);
            Assert.Contains("APP=Excel", usage);
        }
    }

    public class ProductValidityTests
    {
        [Fact]
        public void NoAtlasFeatureIsActiveWithoutALicence()
        {
            Assert.False(AtlasProductValidity.IsAtlasFeatureActive("IL4"));
            // The second argument changes nothing here: with no licence, the feature is inactive
            // either way.
            Assert.False(AtlasProductValidity.IsAtlasFeatureActive("InternalUser", true));
            Assert.False(AtlasProductValidity.IsInhouseUser);
        }
    }

    public class EncryptionTests
    {
        [Fact]
        public void EncryptedStringDecryptsToTheOriginal()
        {
            var encrypted = Log.EncryptString("user:secret");

            // The encrypted text differs from the input yet decrypts back to it exactly.
            Assert.NotEqual("user:secret", encrypted);
            Assert.Equal("user:secret", Log.DecryptString(encrypted));
        }
    }

    public class CustomDialogTests
    {
        [Fact]
        public void ShowDialogGivesBackTheIndexOfTheClickedButton()
        {
            // The answerer clicks the button named 1 once the dialog is up, and ShowDialog returns
            // that index as an unsigned number.
            using (new DialogAnswerer(1))
                Assert.Equal(1u, CustomDialog.ShowDialog("BelreVo", "Go on?", new[] { "Yes", "No", "Cancel" }, IconType.Question));
        }
    }
}
