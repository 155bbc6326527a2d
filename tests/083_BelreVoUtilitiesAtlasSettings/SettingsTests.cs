/*
 * Exercises the Atlas settings library: SettingList's add, delete and JSON round trip and its
 * refusal of duplicate names, and SettingsClient's static count of failed server connections,
 * which switches it into failure mode.
 */
using System;
using System.Linq;
using BelreVo.Utilities.Atlas.Settings;
using Xunit;

namespace BelreVo.Utilities.Atlas.Settings.Tests
{
    public class SettingListTests
    {
        [Fact]
        public void SettingsSurviveTheJsonTheServerSends()
        {
            var list = new SettingList();
            list.AddSetting("Theme", "Dark");
            list.AddSetting("Zoom", "120");
            // Adding an existing name replaces its value instead of adding a second entry, so the
            // copy holds two names and Theme reads Light.
            list.AddSetting("Theme", "Light");
            // Deleting a name that is not present is expected to pass silently.
            list.DeleteSetting("Missing");

            var copy = SettingList.FromJson(list.ToJson());

            // The order of the copy's settings is not asserted, hence the sort before comparing.
            Assert.Equal(new[] { "Theme", "Zoom" }, copy.Select(s => s.Name).OrderBy(n => n));
            Assert.Equal("Light", copy.GetSettingValue("Theme"));
            Assert.Null(copy.GetSettingValue("Missing"));
            Assert.Empty(SettingList.FromJson(""));
        }

        [Fact]
        public void DuplicateNamesAreRefused()
        {
            Assert.ThrowsAny<ArgumentException>(() =>
                SettingList.FromSettings(new[] { new Setting("A", "1"), new Setting("A", "2") }));
        }
    }

    public class SettingsClientTests
    {
        /// <summary>
        /// The settings server (BelraFen.exe) is not beside this program: each connect fails and is
        /// counted, and past MaxConsecutiveFailures (4) the client refuses at once until reset.
        /// </summary>
        [Fact]
        public void ConnectFailuresLeadToFailureModeUntilReset()
        {
            // Connection attempts are counted in static state shared by every SettingsClient. The
            // test resets it at the start and again at the end so later tests begin with a clean
            // count.
            SettingsClient.ResetConnectionAttempts();
            Assert.False(SettingsClient.DoesServerExist());

            for (int failure = 1; failure <= 5; failure++)
            {
                var error = Assert.Throws<Exception>(() => new SettingsClient());
                Assert.Equal("Error starting AtlasSettings server - failure #" + failure, error.Message);
                Assert.Contains("Could not locate settings server", error.InnerException.Message);
            }
            Assert.True(SettingsClient.IsInFailureMode);
            Assert.Throws<ClientCreationFailedException>(() => new SettingsClient());

            SettingsClient.ResetConnectionAttempts();
            Assert.False(SettingsClient.IsInFailureMode);
            // After a reset the numbering starts over at failure #1.
            Assert.Equal("Error starting AtlasSettings server - failure #1", Assert.Throws<Exception>(() => new SettingsClient()).Message);
            SettingsClient.ResetConnectionAttempts();
        }
    }
}
