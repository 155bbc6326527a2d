using System;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BelreVo.Fuel.Jag.Tests
{
    /// <summary>
    /// The chart editor's settings under the APW settings key, which decide how Jag.Main opens the
    /// editor (styleset manager only or the chart) and where its browser starts. The editor's
    /// windows are WPF and its chart controls ActiveX, which do not run here (README).
    /// </summary>
    public class JagSettingsTests : IDisposable
    {
        private const string JagKey = @"SOFTWARE\BelreVo\APW\apwSettings\Jag";

        public void Dispose() => Registry.CurrentUser.DeleteSubKeyTree(JagKey, false);

        private static void Set(string name, string value)
        {
            using (var key = Registry.CurrentUser.CreateSubKey(JagKey))
                key.SetValue(name, value);
        }

        [Fact]
        public void TheStylesetOnlyModeIsOnOnlyWhenItsSettingReadsTrue()
        {
            Assert.False(JagSettings.StylesetModeOnly);

            Set("StylesetModeOnly", "True");
            Assert.True(JagSettings.StylesetModeOnly);

            Set("StylesetModeOnly", "1");
            Assert.False(JagSettings.StylesetModeOnly);
        }

        [Fact]
        public void TheHomepageIsChosenByNameOrNumberAndAnUnknownOneFallsBackToTheDefault()
        {
            Assert.Equal(JagSettings.HomepageLogic.Lima, JagSettings.HomepageConfig);

            Set("HomepageConfig", "external");
            Assert.Equal(JagSettings.HomepageLogic.External, JagSettings.HomepageConfig);

            Set("HomepageDefault", "1");
            Assert.Equal(JagSettings.HomepageFallback.Staging, JagSettings.HomepageDefault);

            Set("HomepageConfig", "Intranet");
            Assert.Equal(JagSettings.HomepageLogic.Lima, JagSettings.HomepageConfig);
        }
    }
}
