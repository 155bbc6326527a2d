/*
 * Tests the settings server by calling its interface directly, on an instance that reflection
 * creates from the assembly holding CredentialDetails. A shared fixture points the CacheDir and
 * LogsDir values under the current user's registry key at a fresh temp folder, signs in, and
 * creates the server once; on disposal it undoes all three. The collection definition turns off
 * parallel runs because the fixture, the registry values and the sign-in are shared. The tests
 * read layered values, push a change to the settings service and cache, restore a default, and log
 * an operation's start and end.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.Utilities.Atlas.Settings.CompletionLogging;
using Microsoft.Win32;
using Newtonsoft.Json;
using Xunit;

namespace BelraFen.Tests
{
    /// <summary>
    /// The settings server as a client's calls reach it (IAtlasSettingsServer; WCF creates the
    /// internal AtlasSettingsServer the same way). Its channel is a named pipe, which Mono's WCF
    /// opens but cannot connect to, so the calls are made on the service object. The user is jdoe,
    /// signed in to the stand-in; settings come from the stand-in UserSettings service; the cache
    /// and logs go to a folder of the test run.
    /// </summary>
    [CollectionDefinition("settings server", DisableParallelization = true)]
    public class SettingsServerCollection : ICollectionFixture<SettingsServerFixture>
    {
    }

    public class SettingsServerFixture : IDisposable
    {
        /// <summary>
        /// A GUID in the folder name keeps each run's cache and logs apart.
        /// </summary>
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "belrafen-tests-" + Guid.NewGuid().ToString("N"));
        public readonly IAtlasSettingsServer Server;

        public SettingsServerFixture()
        {
            Directory.CreateDirectory(Folder);
            // CreateSubKey opens the key if it already exists, so the values are set either way;
            // they are written before the server is created.
            using (var key = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\FileLocations"))
            {
                key.SetValue("CacheDir", Folder);
                key.SetValue("LogsDir", Folder);
            }
            StandInSignIn.SignIn("jdoe", "123456");
            // The true argument lets Activator use a non-public constructor.
            Server = (IAtlasSettingsServer)Activator.CreateInstance(typeof(CredentialDetails).Assembly.GetType("BelraFen.AtlasSettingsServer"), true);
        }

        public void Dispose()
        {
            StandInSignIn.SignOut();
            using (var key = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\FileLocations"))
            {
                // Passing false means disposal does not throw if a value is already gone.
                key.DeleteValue("CacheDir", false);
                key.DeleteValue("LogsDir", false);
            }
            Directory.Delete(Folder, true);
        }
    }

    [Collection("settings server")]
    public class SettingsServerTests
    {
        private readonly SettingsServerFixture _fixture;

        public SettingsServerTests(SettingsServerFixture fixture)
        {
            _fixture = fixture;
        }

        [Fact]
        public void TheServerAnswersTheUsersCustomizationsOverTheLayeredDefaults()
        {
            var server = _fixture.Server;
            Assert.Equal("Dark", server.GetValue("Excel", "Theme"));
            Assert.Equal("3", server.GetValue("Excel", "DecimalPlaces"));
            Assert.Equal("True", server.GetValue("Excel", "ShowGridlines"));
            Assert.Null(server.GetValue("Excel", "Unknown"));
            Assert.Equal(4, server.GetStatusCode());

            var excel = SettingList.FromJson(server.GetSettings("Excel"));
            Assert.Equal("Dark", excel.GetSettingValue("Excel/Theme"));
        }

        [Fact]
        public void AChangedValueIsKeptAndPushedToTheSettingsService()
        {
            var server = _fixture.Server;
            server.SetValue("Excel", "Zoom", "150");
            Assert.Equal("150", server.GetValue("Excel", "Zoom"));

            var stopwatch = Stopwatch.StartNew();
            string pushed = null;
            // The push to the settings service is not immediate, so the loop polls every 250 ms,
            // for at most 20 seconds, until the raw value under Data/Excel/Zoom reads 150.
            while (pushed != "150" && stopwatch.Elapsed < TimeSpan.FromSeconds(20))
            {
                Thread.Sleep(250);
                new UserSettingsServiceWrapper(new OnlineCache()).GetRawSettings("client/123456/user/JDOE").TryGetValue("Data/Excel/Zoom", out pushed);
            }
            Assert.Equal("150", pushed);
            // The change is also written to PersistedSettings.json in the OfficeSettings folder
            // inside the cache directory.
            Assert.Contains("150", File.ReadAllText(Path.Combine(_fixture.Folder, "OfficeSettings", "PersistedSettings.json")));
        }

        [Fact]
        public void RestoringADefaultDropsOnlyTheCustomization()
        {
            var server = _fixture.Server;
            server.SetValue("Word", "Font", "Calibri");
            Assert.Equal("Calibri", server.GetValue("Word", "Font"));

            server.RestoreSingleDefault("Word", "Font");
            // After the default is restored, the key reads back null rather than the earlier
            // value; an empty key name throws ArgumentNullException.
            Assert.Null(server.GetValue("Word", "Font"));
            Assert.Throws<ArgumentNullException>(() => server.GetValue("Word", ""));
        }

        [Fact]
        public void ACompletedOperationIsLoggedAsAUsageEvent()
        {
            var start = new OperationStartParams
            {
                Data = new OperationData { Name = "Refresh.All|BelreVo.Refresh", StartTime = DateTime.Now, Level = 1 },
                AppInfo = ProcessHelper.ProcessIdentification.FromCurrentProcess(),
            };
            var id = _fixture.Server.OperationStart(JsonConvert.SerializeObject(start));
            // The returned id starts with the level and then the operation name, each followed by
            // a bar.
            Assert.StartsWith("1|Refresh.All|BelreVo.Refresh|", id);
            // The id from OperationStart is passed back with a null second argument, and the usage
            // line checked below is still written.
            _fixture.Server.OperationEnd(id, null);

            var usage = File.ReadAllText(Path.Combine(_fixture.Folder, "AtlasUsage.log"));
            Assert.Contains("Refresh.All", usage);

            // Text that is not valid JSON still gets an id, prefixed UNLOGGED_OPERATION_, instead
            // of throwing.
            Assert.StartsWith("UNLOGGED_OPERATION_", _fixture.Server.OperationStart("not json"));
        }

        [Fact]
        public void TheUsageEventsIncludeInSreFlagIsSentAsJson()
        {
            var start = new OperationStartParams
            {
                Data = new OperationData { Name = "Refresh.All|BelreVo.Refresh", StartTime = DateTime.Now, Level = 1 },
                AppInfo = ProcessHelper.ProcessIdentification.FromCurrentProcess(),
            };

            var properties = new CompletionLogging.CompletionLogProperties(true, start).GetUsageLogProperties();

            // The flag is stored as a string, "@JSON:" followed by the serialized true.
            Assert.Equal("@JSON:true", properties["includeInSre"]);
        }
    }
}
