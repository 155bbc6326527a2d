/*
 * Checks the rules under the sign-in pages without opening their windows. These are how HTTP
 * statuses map to error pages, how the login service's serial list deserializes into device rows,
 * which sync files a reset removes, which login URL each environment uses, and how the passcode
 * page reacts to input. Tests that switch to staging rely on Dispose. It deletes the environment
 * value and the staging login URL from the current user's registry, so the next test reads the
 * production setting again.
 */
using System;
using System.IO;
using System.Net;
using BelreVo.Interop.Environment;
using BelreVo.Interop.FDSSettingsDLL;
using Microsoft.Win32;
using Newtonsoft.Json;
using PelvaRio.Serializations;
using Xunit;

namespace PelvaRio.Tests
{
    /// <summary>
    /// The sign-in windows are WPF and the authentication library is native (loaded through
    /// kernel32), so neither runs here; these are the rules the device-limit, passcode and
    /// serial-number pages rest on. Each test leaves the environment setting at production.
    /// </summary>
    public class PelvaRioTests : IDisposable
    {
        public void Dispose()
        {
            // Passing false means a value that was never written causes no exception, and the ?.
            // skips a key that does not exist.
            Registry.CurrentUser.OpenSubKey(@"Software\BelreVo\Environment", true)?.DeleteValue("ServiceEnvironment", false);
            Registry.CurrentUser.OpenSubKey(@"Software\BelreVo\DataService", true)?.DeleteValue("BaseUrlForLoginServicesStaging", false);
        }

        [Fact]
        public void ServiceStatusesGiveTheirErrorPages()
        {
            var expired = ErrorViewModel.GenerateErrorView(HttpStatusCode.Unauthorized);
            Assert.Equal(ErrorViewModel.ErrorID.Unauthorized, expired.EID);
            // Unauthorized and BadGateway each get a page of their own, and both allow a reset.
            Assert.True(expired.CanReset);
            Assert.Equal("https://support.contoso.example/eid/4006/", expired.EIDUrl.ToString());

            var offline = ErrorViewModel.GenerateErrorView(HttpStatusCode.BadGateway);
            Assert.Equal(ErrorViewModel.ErrorID.UnableToCommunicate, offline.EID);
            Assert.True(offline.CanReset);

            // A status with no page of its own, such as 500, gets the generic page with its fixed
            // message, and no reset is offered.
            var other = ErrorViewModel.GenerateErrorView(HttpStatusCode.InternalServerError);
            Assert.Equal(ErrorViewModel.ErrorID.UnexpectedError, other.EID);
            Assert.False(other.CanReset);
            Assert.Equal("Unable to authenticate. An unexpected error has occurred.", other.MessageLine);
        }

        [Fact]
        public void TheServicesListOfSerialsGivesDeviceRows()
        {
            // Two devices under one serial. The first has a name in "user|device" form and valid
            // dates; the second has an empty name, an unparseable created date and a null
            // last-login date.
            const string answer = "{\"usernames\":{\"ACME_JD\":{\"serials\":{\"123456\":{\"deviceLimit\":null,\"devices\":{" +
                "\"key1\":{\"friendlyName\":\"jdoe|LAPTOP1\",\"createdDate\":\"2023-01-05T08:00:00Z\",\"lastLoginDate\":\"2024-03-01T10:00:00Z\"}," +
                "\"key2\":{\"friendlyName\":\"\",\"createdDate\":\"not a date\",\"lastLoginDate\":null}}}}}}}";

            var info = JsonConvert.DeserializeObject<OtpUserInfo>(answer);
            var serial = info.UserMap["ACME_JD"].SerialMap["123456"];
            // A null deviceLimit in the JSON stays null rather than becoming zero.
            Assert.Null(serial.DeviceLimit);

            var named = new ViewModels.Device("key1", serial.DeviceMap["key1"]);
            Assert.Equal("key1", named.ID);
            // The friendly name is split at the bar: the part before it is the Windows user name
            // and the part after it is the device name.
            Assert.Equal("jdoe", named.WindowsUsername);
            Assert.Equal("LAPTOP1", named.DeviceName);
            // LastUseDate is the last login converted from UTC to local time and written as a long
            // date. The expected text is built the same way, so the check holds in any time zone.
            Assert.Equal(new DateTime(2024, 3, 1, 10, 0, 0, DateTimeKind.Utc).ToLocalTime().ToString("dddd, dd MMMM yyyy"), named.LastUseDate);

            var unnamed = new ViewModels.Device("key2", serial.DeviceMap["key2"]);
            // An empty name or a date that is missing or unparseable each give the text "Unknown".
            Assert.Equal("Unknown", unnamed.DeviceName);
            Assert.Equal("Unknown", unnamed.WindowsUsername);
            Assert.Equal("Unknown", unnamed.LastUseDate);
        }

        [Fact]
        public void ResetRemovesTheSignOnFilesOfTheCurrentEnvironmentOnly()
        {
            // Switching to staging decides which device ID file counts as the current
            // environment's.
            new EnvironmentManagerClass().ServiceEnvironment = EnvironmentType_t.e_staging;
            var dir = new FDSFileLocationsClass().getFileLocationsDirectory("BelreVoDir");
            Directory.CreateDirectory(dir);
            foreach (var name in new[] { "signon.fid", "deviceID_staging.txt", "deviceID.txt" })
                File.WriteAllText(Path.Combine(dir, name), "x");

            // Of the three files, signon.fid and the staging device ID are removed. deviceID.txt
            // is kept and then deleted by hand below.
            Utils.DeleteSynchronizationFiles();

            Assert.False(File.Exists(Path.Combine(dir, "signon.fid")));
            Assert.False(File.Exists(Path.Combine(dir, "deviceID_staging.txt")));
            Assert.True(File.Exists(Path.Combine(dir, "deviceID.txt")));
            File.Delete(Path.Combine(dir, "deviceID.txt"));
        }

        [Fact]
        public void TheLoginServiceIsTheOneSetForTheCurrentEnvironment()
        {
            var settings = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\DataService");
            // The production value is saved first, so the finally block can put back or delete
            // exactly what was there before.
            var production = settings.GetValue("BaseUrlForLoginServices");
            settings.SetValue("BaseUrlForLoginServices", "http://localhost:8081");
            settings.SetValue("BaseUrlForLoginServicesStaging", "http://localhost:8082");
            try
            {
                // With no environment set, the production URL is read; after the switch to
                // staging, the staging URL is read.
                Assert.Equal("http://localhost:8081", Utils.GetLoginServicesBaseUrl());
                new EnvironmentManagerClass().ServiceEnvironment = EnvironmentType_t.e_staging;
                Assert.Equal("http://localhost:8082", Utils.GetLoginServicesBaseUrl());
            }
            finally
            {
                // A value that was absent before the test is deleted rather than left set to the
                // local URL.
                if (production == null) settings.DeleteValue("BaseUrlForLoginServices", false);
                else settings.SetValue("BaseUrlForLoginServices", production);
            }
        }

        [Fact]
        public void ThePasscodeIsTrimmed_AndResyncTextShowsOnlyWhileResyncing()
        {
            // In resync mode the resync messages show from the start, but the continue button
            // stays disabled until a passcode is entered.
            var page = new PasscodeViewModel("jdoe@example.com", isResyncing: true);
            Assert.True(page.ShowResyncMessages);
            Assert.False(page.IsContinueButtonEnabled);

            // A passcode of only whitespace counts as empty. Spaces around a real passcode are
            // removed from the stored value, and the button is enabled.
            page.Passcode = "   ";
            Assert.False(page.IsContinueButtonEnabled);
            page.Passcode = " 123456 ";
            Assert.Equal("123456", page.Passcode);
            Assert.True(page.IsContinueButtonEnabled);

            // A failed attempt hides the resync text, and FailedAttempts reads as an empty string
            // here.
            page.AuthenticationFailure = true;
            Assert.False(page.ShowResyncMessages);
            Assert.Equal(string.Empty, page.FailedAttempts);
        }
    }
}
