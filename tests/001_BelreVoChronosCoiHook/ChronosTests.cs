using System;
using System.IO;
using System.Threading;
using BelreVo.Chronos.Services;
using BelreVo.Interop.BelreVoUserInfo;
using Microsoft.Win32;
using Xunit;
using Outlook = Microsoft.Office.Interop.Outlook;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BelreVo.Chronos.CoiHook.Tests
{
    public class ChronosTests
    {
        /// <summary>
        /// Outlook, as OfficeHost runs it on its single-threaded apartment for the signed-in user,
        /// creates Chronos' COI handler, which takes its commands: the appointment monitor, the folder
        /// sync listener, and the start and stop of a sync. (The sync itself waits for Outlook's
        /// calendar list window, which it finds through user32: not here.)
        /// </summary>
        [Fact]
        public void OutlookLoadsChronosAndItsCommandsReachIt()
        {
            const string OfficeIntegration = @"Software\BelreVo\OfficeIntegration";
            var output = new StringWriter();
            StandInSignIn.SignIn("jdoe", "123456");
            using (var settings = Registry.CurrentUser.CreateSubKey(OfficeIntegration))
                settings.SetValue("DisableOfficeCache", 1);
            try
            {
                Sta.Run(() => global::OfficeHost.Program.Run(new[] { "outlook" },
                    new StringReader("Chronos.ConnectAppointmentMonitor\nChronos.BackgroundProcessStart\nChronos.StartSync\nChronos.StopSync\nChronos.BackgroundProcessStop\n"), output));
            }
            finally
            {
                using (var settings = Registry.CurrentUser.CreateSubKey(OfficeIntegration))
                    settings.DeleteValue("DisableOfficeCache", false);
                StandInSignIn.SignOut();
            }

            foreach (var command in new[] { "ConnectAppointmentMonitor", "BackgroundProcessStart", "StartSync", "StopSync", "BackgroundProcessStop" })
                Assert.Contains("Chronos." + command + ": handled by the program's component for it", output.ToString());
            Assert.Contains("OfficeHost: add-in disconnected", output.ToString());
        }

        /// <summary>
        /// The folder sync listener hears the end of Outlook's send/receive of the application
        /// folders while folder sync completion is notified, and only then.
        /// </summary>
        [Fact]
        public void FolderSyncCompletionIsHeardOnlyWhileNotified()
        {
            Sta.Run(() =>
            {
                var outlook = new Outlook.Application();
                var application = new ChronosOutlookApplication(outlook);
                int completed = 0;
                application.FolderSyncCompleted += (sender, e) => completed++;

                Assert.False(application.IsNotifyEnabled(ChronosOutlookApplicationEvent.FolderSyncCompletion));
                outlook.Session.SyncObjects.AppFolders.Start();
                Assert.Equal(0, completed);

                application.SetNotify(ChronosOutlookApplicationEvent.FolderSyncCompletion, true);
                Assert.True(application.IsNotifyEnabled(ChronosOutlookApplicationEvent.FolderSyncCompletion));
                outlook.Session.SyncObjects.AppFolders.Start();
                Assert.Equal(1, completed);

                application.SetNotify(ChronosOutlookApplicationEvent.FolderSyncCompletion, false);
                outlook.Session.SyncObjects.AppFolders.Start();
                Assert.Equal(1, completed);
            });
        }
    }
}
