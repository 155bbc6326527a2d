using System;
using System.IO;
using BelreVo.Interop.BelreVoUserInfo;
using Microsoft.Win32;
using Xunit;

namespace BelreVo.COIWidgets.CoiHook.Tests
{
    /// <summary>
    /// The COI widgets' handler as each Office application starts it, for the user signed in to the stand-in:
    /// its buttons show and the progress meter events that other parts post reach it. Its commands open WPF
    /// windows, which do not load under Mono: the director logs the failure. (Tests that sign in run one at a time.)
    /// </summary>
    [Collection("Sign-in")]
    public class OfficeHostTests : IDisposable
    {
        public OfficeHostTests()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            using (var settings = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\OfficeIntegration"))
                settings.SetValue("DisableOfficeCache", 1);
        }

        public void Dispose()
        {
            using (var settings = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\OfficeIntegration"))
                settings.DeleteValue("DisableOfficeCache", false);
            StandInSignIn.SignOut();
        }

        [Theory]
        [InlineData("excel", "Registry Editor")]
        [InlineData("powerpoint", "Refresh ActiveFields and ActiveGraphs")]
        [InlineData("word", "Refresh ActiveFields and ActiveGraphs")]
        [InlineData("outlook", "Settings Manager")]
        public void EachApplicationLoadsTheHandler_ItsButtonsShowAndTheProgressMeterEventsReachIt(string application, string button)
        {
            var output = new StringWriter();

            Assert.Equal(0, global::OfficeHost.Program.Run(new[] { application }, new StringReader("ProgressMeter.Start\nProgressMeter.Complete\n"), output));

            Assert.Contains("\"" + button + "\" (command)", output.ToString());
            Assert.Contains("ProgressMeter.Start: handled by the program's component for it", output.ToString());
            Assert.Contains("ProgressMeter.Complete: handled by the program's component for it", output.ToString());
        }
    }
}
