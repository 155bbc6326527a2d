/*
 * Tests daily backups with rotation in BackupSaveManager, and the usage logging and disposal
 * helpers that write to the log directory. SettingsBackup subclasses the manager. It records each
 * path it is asked to save and writes a small file there. UsageAndDisposalTests point the per-user
 * LogsDir registry value at a fresh temp folder before each test and remove the value and the
 * folder afterwards. The log files read here are therefore the ones the code under test wrote.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BelreVo.Utilities.Office.Excel;
using DMUtilities.StorageManager;
using DMUtilities.Usage;
using EvtaTra;
using Microsoft.Office.Interop.Excel;
using Microsoft.Win32;
using Xunit;

namespace DMUtilities.Tests
{
    public class BackupSaveManagerTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "DMBackups" + Guid.NewGuid().ToString("N"));

        private class SettingsBackup : BackupSaveManager
        {
            private readonly string _dir;
            public readonly List<string> Saved = new List<string>();

            /// <summary>
            /// The base gets the file name, folder, dialog filter and extension. The expected
            /// backup names show the date inserted between the Settings stem and .xml.
            /// </summary>
            public SettingsBackup(string dir) : base(new SaveDialogInfo("Settings.xml", dir, "XML (*.xml)|*.xml", ".xml"))
            {
                _dir = dir;
            }

            /// <summary>
            /// Overridden so that backups and rotation use the per-test temp folder.
            /// </summary>
            public override string BackupDirectory => _dir;

            public override bool SaveSettingsToFile(string fullFilename)
            {
                Saved.Add(fullFilename);
                File.WriteAllText(fullFilename, "<Settings />");
                return true;
            }

            public override void ShowExportConfirmationMessage(string filename)
            {
            }
        }

        public BackupSaveManagerTests() => Directory.CreateDirectory(_dir);

        public void Dispose() => Directory.Delete(_dir, true);

        [Fact]
        public void Backup_SavesTodaysCopyAndKeepsTheNewestThree()
        {
            // Four older dated Settings copies, plus one file with a different stem that rotation
            // must leave alone.
            foreach (var day in new[] { "20240101", "20240102", "20240103", "20240104" })
                File.WriteAllText(Path.Combine(_dir, "Settings_" + day + ".xml"), "");
            File.WriteAllText(Path.Combine(_dir, "Other_20230101.xml"), "");
            var manager = new SettingsBackup(_dir);

            manager.Backup();

            // The name of today's copy uses the local date in yyyyMMdd form.
            string today = Path.Combine(_dir, $"Settings_{DateTime.Now:yyyyMMdd}.xml");
            Assert.Equal(new[] { today }, manager.Saved);
            // Today's copy plus the two newest earlier copies make three Settings files. The two
            // oldest are deleted, and the Other_ file stays.
            Assert.Equal(new[] { "Other_20230101.xml", "Settings_20240103.xml", "Settings_20240104.xml", Path.GetFileName(today) },
                Directory.GetFiles(_dir).Select(Path.GetFileName).OrderBy(f => f, StringComparer.Ordinal));
        }
    }

    public class UsageAndDisposalTests : IDisposable
    {
        private const string FileLocations = @"Software\BelreVo\FileLocations";
        private readonly string _logs = Path.Combine(Path.GetTempPath(), "dm-logs-" + Guid.NewGuid().ToString("N"));

        public UsageAndDisposalTests()
        {
            using (var key = Registry.CurrentUser.CreateSubKey(FileLocations))
                key.SetValue("LogsDir", _logs);
        }

        public void Dispose()
        {
            // The usage test sets this shared global. Clearing it keeps that Excel application
            // from leaking into other tests.
            Globals.OfficeApplication = null;
            using (var key = Registry.CurrentUser.CreateSubKey(FileLocations))
                key.DeleteValue("LogsDir", false);
            if (Directory.Exists(_logs))
                Directory.Delete(_logs, true);
        }

        [Fact]
        public void UserActionCommand_LogsItsActionAsUsageAndRuns()
        {
            // The Office application answers its name and version on the main (STA) thread only.
            bool ran = false;
            // ran is set on the STA thread and read after Sta.Run has joined it. A failure inside
            // the body is rethrown, so the checks below run only if the command completed.
            Sta.Run(() =>
            {
                Globals.OfficeApplication = new ExcelApplication(new ApplicationClass());
                var command = new UserActionRelayCommand(() => ran = true, "DM_PASTE_LINKS",
                    () => new Dictionary<string, string> { ["Source"] = "Ribbon" });

                command.Execute(null);
            });

            Assert.True(ran);
            // The usage entry is expected to hold the event kind, ActionID= with the action name,
            // and each key=value pair from the supplier.
            var usage = File.ReadAllText(Path.Combine(_logs, "AtlasUsage.log"));
            Assert.Contains("CoiEvent", usage);
            Assert.Contains("ActionID=DM_PASTE_LINKS", usage);
            Assert.Contains("Source=Ribbon", usage);
            // A whitespace-only action name is rejected at construction.
            Assert.Throws<ArgumentNullException>(() => new UserActionRelayCommand(() => { }, " "));
        }

        private class Resource : DisposableBase
        {
            /// <summary>
            /// Counts OnDispose calls. Fail makes each call throw.
            /// </summary>
            public int Disposals;
            public bool Fail;

            protected override void OnDispose()
            {
                Disposals++;
                if (Fail)
                    throw new InvalidOperationException("handle already closed");
            }
        }

        [Fact]
        public void DisposableBase_DisposesOnceAndLogsAFailureInsteadOfThrowing()
        {
            var resource = new Resource();
            resource.Dispose();
            resource.Dispose();
            // A second Dispose after a successful one does not call OnDispose again.
            Assert.Equal(1, resource.Disposals);

            var failing = new Resource { Fail = true };
            failing.Dispose();
            failing.Dispose();

            // When OnDispose throws, the next Dispose tries again, so two calls give 2. The error
            // goes to Atlas.log instead of being thrown.
            Assert.Equal(2, failing.Disposals);
            var log = File.ReadAllText(Path.Combine(_logs, "Atlas.log"));
            Assert.Contains("Error disposing class of type Resource", log);
        }
    }
}
