using System;
using System.IO;
using System.Linq;
using System.Threading;
using BelreVo.Chronos.Services;
using BelreVo.Chronos.Services.Sync;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.CoiAddin;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Office.Outlook;
using Extensibility;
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

        /// <summary>
        /// A subscription saved before 2016.71 names its calendar by path (\\mailbox\folder): Chronos,
        /// in OfficeHost's Outlook for the signed-in user, reads it as the calendar's key, from which
        /// the sync fetches the calendar (both walk and release Outlook's session and folders).
        /// </summary>
        [Fact]
        public void AnOldSubscriptionsCalendarPathBecomesTheKeyTheSyncFetchesItsCalendarBy()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            try
            {
                Sta.Run(() =>
                {
                    var addin = new OfficeAddinClass();
                    Array custom = new object[0];
                    addin.OnConnection(global::OfficeHost.Program.CreateApplication("outlook"), ext_ConnectMode.ext_cm_Startup, addin, ref custom);
                    SynchronizationContext.SetSynchronizationContext(new SynchronizationContext());
                    var context = new ChronosContext((ICoiDirectorInternal)addin.GetCoiDirector());

                    var calendar = SubscriptionManager.GetInstance(context)
                        .Read(@"[{""Id"":3,""CalendarPath"":""\\\\Outlook\\Calendar"",""Owner"":""jdoe"",""Link"":""https://chronos.example/3""}]")
                        .Single().Calendar;
                    using (var folder = (OutlookFolder)context.Application.FetchObject(new OutlookObjKey(calendar.StoreID, calendar.EntryID)))
                        Assert.Equal("Calendar", folder.Name);
                    addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
                });
            }
            finally
            {
                StandInSignIn.SignOut();
            }
        }
    }
}
