/*
 * Integration tests for the update check. A fixture shared by the whole collection points the
 * per-user file-location and update settings in the registry at a temp folder and at a local
 * update server started for the run. Each test then writes an installed package configuration and
 * a Windows version, builds the application view model or the components monitor, and waits for
 * the page or event it reaches. The collection turns off parallel runs because every test rewrites
 * the same registry keys and files. Tests that change a registry value put it back in a finally
 * block, so later tests see the fixture's settings again. A separate class checks the
 * single-dialog mutex through reflection.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.TaldeTor;
using Microsoft.Win32;
using Xunit;

namespace TelneTec.Tests
{
    /// <summary>
    /// The update dialog's check, as its window's view model runs it: the retirement check and the
    /// online components monitor ask the stand-in update server (on this machine: the Update
    /// settings point at it). The user's folders are folders of the test run; the installed
    /// package version is the user's configuration's; Windows' version is read where Windows keeps
    /// it, which the fixture writes as Windows would.
    /// </summary>
    [CollectionDefinition("update server", DisableParallelization = true)]
    public class UpdateServerCollection : ICollectionFixture<UpdateServerFixture>
    {
    }

    /// <summary>
    /// xUnit creates this once for the collection and shares it with every test in it, so its
    /// constructor and Dispose bracket all the tests, and the registry values it writes persist
    /// from one test to the next.
    /// </summary>
    public class UpdateServerFixture : IDisposable
    {
        /// <summary>
        /// A GUID makes the folder unique to this run; Dispose deletes it recursively.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "telnetec-tests-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Field initializers run before the constructor body, so Server.Url is already set when
        /// the constructor writes it into the registry.
        /// </summary>
        public readonly UpdateServer.UpdateServer Server = UpdateServer.UpdateServer.Start();

        public UpdateServerFixture()
        {
            Directory.CreateDirectory(Folder);
            // CreateSubKey opens the key when it already exists, so a repeated run overwrites the
            // values instead of failing.
            using (var key = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\FileLocations"))
            {
                key.SetValue("BelreVoDir", Folder);
                // The cache is a Cache subfolder of the same temp folder; the download test later
                // expects the installer under Cache\Updates here.
                key.SetValue("CacheDir", Path.Combine(Folder, "Cache"));
                key.SetValue("ProgramDir", Folder);
            }
            using (var key = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\Update"))
            {
                // The $$...$$ placeholders are left for the code under test to fill in. Plain
                // concatenation with Server.Url only gives a valid page path if that URL ends with
                // a slash.
                key.SetValue("OCRetirementCheckUrl", Server.Url + "RetirementCheck.aspx?Username=$$USERNAME$$&Serial=$$SERIAL_NUMBER$$&Framework=$$FRAMEWORK_VERSION$$&Overlay=$$PACKAGE_VERSION$$&BaseVersion=&&BASE_VERSION$$&OSVersion=$$OS_BUILD$$");
                key.SetValue("UpdateServerUrl", Server.Url);
            }
            // Copies the assembly that holds ApplicationViewModel into the folder under the
            // program's file name, so the folder has the program file in place.
            File.Copy(typeof(ApplicationViewModel).Assembly.Location, Path.Combine(Folder, "fendemex32.exe"));
        }

        /// <summary>
        /// Resets the per-test state: writes the installed configuration's version, removes any
        /// pending upgrade an earlier test left behind, and writes the Windows version values.
        /// File.Delete does nothing when the file is missing, so the first call does not fail.
        /// </summary>
        public void InstallPackage(string version, int windowsBuild)
        {
            // The tests vary VERSION: 8.5.0 is expected to lead to the 9.1.0 installer download,
            // 9.0.5 to a pending upgrade, and 9.1.0 to no newer package.
            File.WriteAllText(Path.Combine(Folder, "OnlineComponents.ini"), "[HEADER]\nVERSION=" + version + "\nFRAMEWORKVERSION=4.8\n");
            File.Delete(Path.Combine(Folder, "PendingUpgrade.ini"));
            // Writing under HKEY_LOCAL_MACHINE needs write access to that hive. Major and minor
            // are stored as DWORDs and the build as a string, the kinds Windows itself uses for
            // these values.
            using (var key = Registry.LocalMachine.CreateSubKey(@"Software\Microsoft\Windows NT\CurrentVersion"))
            {
                key.SetValue("CurrentMajorVersionNumber", 10, RegistryValueKind.DWord);
                key.SetValue("CurrentMinorVersionNumber", 0, RegistryValueKind.DWord);
                key.SetValue("CurrentBuildNumber", windowsBuild.ToString());
                key.SetValue("ReleaseId", "2009");
            }
        }

        /// <summary>
        /// Signs out, stops the server, then removes the Update key tree and the three location
        /// values. The false arguments stop missing keys or values from throwing. The folder is
        /// deleted last.
        /// </summary>
        public void Dispose()
        {
            StandInSignIn.SignOut();
            Server.Dispose();
            Registry.CurrentUser.DeleteSubKeyTree(@"Software\BelreVo\Update", false);
            using (var key = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\FileLocations"))
            {
                key.DeleteValue("BelreVoDir", false);
                key.DeleteValue("CacheDir", false);
                key.DeleteValue("ProgramDir", false);
            }
            Directory.Delete(Folder, true);
        }
    }

    [Collection("update server")]
    public class UpdateCheckTests : IDisposable
    {
        private readonly UpdateServerFixture _fixture;

        public UpdateCheckTests(UpdateServerFixture fixture)
        {
            _fixture = fixture;
        }

        /// <summary>
        /// Signing out after every test keeps one test's sign-in from carrying into the next.
        /// </summary>
        public void Dispose()
        {
            StandInSignIn.SignOut();
        }

        /// <summary>
        /// The view model changes pages asynchronously, so this polls CurrentViewModel every 100 ms
        /// for up to 20 seconds. If the time runs out, Assert.IsType fails and reports the page
        /// that was actually shown.
        /// </summary>
        private static T WaitForPage<T>(ApplicationViewModel application) where T : class
        {
            var stopwatch = Stopwatch.StartNew();
            while (!(application.CurrentViewModel is T) && stopwatch.Elapsed < TimeSpan.FromSeconds(20))
                Thread.Sleep(100);
            return Assert.IsType<T>(application.CurrentViewModel);
        }

        [Fact]
        public void ARetiredPackageDownloadsTheOfferedInstallerAndOffersToInstallIt()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            // An 8.5.0 package on build 19045 is expected to end on the install-ready page, with
            // installer 9.1.0 downloaded into the cache folder.
            _fixture.InstallPackage("8.5.0", 19045);

            var application = new ApplicationViewModel();

            var ready = WaitForPage<MsiUpdateReadyViewModel>(application);
            Assert.NotNull(ready.InstallCommand);
            Assert.True(File.Exists(Path.Combine(_fixture.Folder, "Cache", "Updates", "BelreVo-9.1.0.msi")));
        }

        [Fact]
        public void ADeniedLocationShowsTheRestrictionMessage()
        {
            StandInSignIn.SignIn("jdoe", "999999");
            _fixture.InstallPackage("9.1.0", 19045);

            // There is no wait here: the restriction page is expected to be current as soon as the
            // constructor returns. It follows from signing in with serial 999999 rather than
            // 123456.
            var page = Assert.IsType<IpRestrictedViewModel>(new ApplicationViewModel().CurrentViewModel);
            Assert.StartsWith("Access to BelreVo has been restricted to specific locations", page.Message);
        }

        [Fact]
        public void ARetiredWindowsWithNoNewerPackageEndsOnTheOsMessage()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            // Same package version as the restriction test, but build 14393; only the operating
            // system makes the check end on the error page.
            _fixture.InstallPackage("9.1.0", 14393);

            var error = WaitForPage<ErrorViewModel>(new ApplicationViewModel());
            Assert.Equal("You are trying to access BelreVo from an unsupported Microsoft Operating System.", error.MessageLine);
        }

        [Fact]
        public void AnErrorStatusFromTheRetirementCheckStillOpensTheDialog()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            _fixture.InstallPackage("9.1.0", 19045);
            // Saves the URL template before pointing the check at a page the server does not
            // serve; the finally block restores it so later tests keep the template.
            var url = Registry.GetValue(@"HKEY_CURRENT_USER\Software\BelreVo\Update", "OCRetirementCheckUrl", null);
            Registry.SetValue(@"HKEY_CURRENT_USER\Software\BelreVo\Update", "OCRetirementCheckUrl", _fixture.Server.Url + "Missing.aspx");
            try
            {
                // The test expects an error status from the check to still land on the restriction
                // page at once.
                Assert.IsType<IpRestrictedViewModel>(new ApplicationViewModel().CurrentViewModel);
            }
            finally
            {
                Registry.SetValue(@"HKEY_CURRENT_USER\Software\BelreVo\Update", "OCRetirementCheckUrl", url);
            }
        }

        [Fact]
        public void ANewerConfigurationIsDownloadedAsThePendingUpgrade()
        {
            // The monitor is driven directly, so no sign-in is needed here.
            _fixture.InstallPackage("9.0.5", 19045);
            var monitor = new TaldeTorCoClassClass();
            var ready = new ManualResetEventSlim();
            // The event's own Set is the handler, so the bounded wait below returns as soon as the
            // update is ready.
            monitor.OnOCUpdateReady += ready.Set;

            // For 9.0.5, CheckRetirement(true) is expected to report SOON_RETIRED before the
            // update thread starts.
            Assert.Equal(RETIREMENT_STATUS.SOON_RETIRED, monitor.CheckRetirement(true));
            monitor.StartUpdateThread();

            Assert.True(ready.Wait(TimeSpan.FromSeconds(20)));
            Assert.Equal(OC_STATE.OCSTATE_PENDING_UPGRADE_OVERLAY, monitor.CheckStatus());
            // The downloaded configuration lands as PendingUpgrade.ini in the program folder;
            // InstallPackage deletes it again for the next test.
            Assert.Contains("VERSION=9.1.0", File.ReadAllText(Path.Combine(_fixture.Folder, "PendingUpgrade.ini")));
        }

        [Fact]
        public void WithoutAnUpdateServerTheCheckFails()
        {
            _fixture.InstallPackage("8.5.0", 19045);
            // An empty server URL; the finally block restores the fixture's URL.
            Registry.SetValue(@"HKEY_CURRENT_USER\Software\BelreVo\Update", "UpdateServerUrl", "");
            try
            {
                var monitor = new TaldeTorCoClassClass();
                string error = null;
                var failed = new ManualResetEventSlim();
                // The assertion below relies on OnError having run by the time OnUpdateFailed
                // fires, because the message is read only after the failed wait.
                monitor.OnError += message => error = message;
                monitor.OnUpdateFailed += failed.Set;

                monitor.RetirementUpdate();

                Assert.True(failed.Wait(TimeSpan.FromSeconds(20)));
                Assert.Contains("UpdateServerUrl", error);
                Assert.Equal(OC_STATE.OCSTATE_ERROR, monitor.CheckStatus());
            }
            finally
            {
                Registry.SetValue(@"HKEY_CURRENT_USER\Software\BelreVo\Update", "UpdateServerUrl", _fixture.Server.Url);
            }
        }
    }

    /// <summary>
    /// One dialog per session: Program's lock on the named mutex (its Main needs WPF, which Mono
    /// does not have, so the lock is taken as Main takes it).
    /// </summary>
    public class RetirementDialogMutexTests
    {
        [Fact]
        public void ASecondDialogCannotLockWhileTheFirstHoldsTheMutex()
        {
            // Program and its lock methods are non-public, so they are reached through reflection
            // on the assembly that holds ApplicationViewModel.
            var program = typeof(ApplicationViewModel).Assembly.GetType("TelneTec.Program");
            Func<bool> tryLock = () => (bool)program.GetMethod("TryToLockRetirementDialogMutex", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { 0 });
            Action release = () => program.GetMethod("TryReleaseRetirementDialogMutex", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);

            Assert.True(tryLock());
            bool otherThread = true;
            // A mutex is owned by the thread that acquired it, so a lock attempt from another
            // thread stands for a second dialog while the test thread still holds the first lock.
            var other = new Thread(() => otherThread = tryLock());
            other.Start();
            other.Join();
            Assert.False(otherThread);

            // Only the owning test thread can release the mutex. The second thread then releases
            // its own lock so the mutex is not left held when the test ends.
            release();
            other = new Thread(() => { otherThread = tryLock(); release(); });
            other.Start();
            other.Join();
            Assert.True(otherThread);
        }
    }
}
