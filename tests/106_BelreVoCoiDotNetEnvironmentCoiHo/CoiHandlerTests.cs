/*
 * Checks that the WinForms initialisation command primes the message loop only once, even across
 * two handler instances. The check counts WinformInitIdle entries in the usage log after an
 * unrelated command and again after two initialisation commands. The constructor points the
 * per-user LogsDir registry value at a fresh temp folder so the log lands where Primed reads it.
 * Dispose removes both the value and the folder.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using BelreVo.Interop.CoiEvent;
using Microsoft.Win32;
using Xunit;

namespace BelreVo.CoiDotNetEnvironment.CoiHook.Tests
{
    public class CoiHandlerTests : IDisposable
    {
        private const string FileLocations = @"Software\BelreVo\FileLocations";
        /// <summary>
        /// A GUID in the folder name keeps each run's log apart, so every test starts from an empty
        /// log and a count of zero.
        /// </summary>
        private readonly string _logs = Path.Combine(Path.GetTempPath(), "coi-environment-logs-" + Guid.NewGuid().ToString("N"));

        public CoiHandlerTests()
        {
            using (var key = Registry.CurrentUser.CreateSubKey(FileLocations))
                key.SetValue("LogsDir", _logs);
        }

        public void Dispose()
        {
            using (var key = Registry.CurrentUser.CreateSubKey(FileLocations))
                key.DeleteValue("LogsDir", false);
            if (Directory.Exists(_logs))
                Directory.Delete(_logs, true);
        }

        private int Primed()
        {
            var usage = Path.Combine(_logs, "AtlasUsage.log");
            // Counts occurrences of the marker, not lines. A log that does not exist yet means
            // nothing was primed and reads as 0.
            return File.Exists(usage) ? Regex.Matches(File.ReadAllText(usage), "WinformInitIdle").Count : 0;
        }

        [Fact]
        public void OnlyTheFirstWinFormsInitialisationPrimesTheMessageLoop()
        {
            var handler = new CoiHandler();

            handler.ProcessCommand(new CoiEventImplClass { ActionID = "Sidebar.Toggle" });
            Assert.Equal(0, Primed());

            handler.ProcessCommand(new CoiEventImplClass { ActionID = "PreInit.InitializeWinForms" });
            // A fresh handler must not prime again. The expected count of 1 shows the once-only
            // guard outlives a single handler instance.
            new CoiHandler().ProcessCommand(new CoiEventImplClass { ActionID = "PreInit.InitializeWinForms" });

            Assert.Equal(1, Primed());
        }
    }
}
