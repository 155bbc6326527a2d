using System.IO;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.TaskPane.Lib;
using Microsoft.Win32;
using Xunit;

namespace BelreVo.TaskPane.CoiHook.Tests
{
    /// <summary>
    /// The sidebar's COI component (TPCoiHook.CoiHandler) as each Office application starts it, for the
    /// user signed in to the stand-in. The sidebar and its pane manager are WPF and do not load under
    /// Mono (the component logs that): its button, the routing of its actions and the component's start
    /// are tested.
    /// </summary>
    public class OfficeHostTests
    {
        private static string OfficeHost(string application, string input)
        {
            Globals.OfficeAppInfo = null;
            StandInSignIn.SignIn("jdoe", "123456");
            using (var settings = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\OfficeIntegration"))
                settings.SetValue("DisableOfficeCache", 1);
            try
            {
                // Office calls its add-ins on its main thread, an STA thread.
                var output = new StringWriter();
                int code = -1;
                Sta.Run(() => code = global::OfficeHost.Program.Run(new[] { application }, new StringReader(input), output));
                Assert.Equal(0, code);
                return output.ToString();
            }
            finally
            {
                using (var settings = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\OfficeIntegration"))
                    settings.DeleteValue("DisableOfficeCache", false);
                StandInSignIn.SignOut();
            }
        }

        [Theory]
        [InlineData("excel", "Microsoft Excel")]
        [InlineData("powerpoint", "Microsoft PowerPoint")]
        [InlineData("word", "Microsoft Word")]
        [InlineData("outlook", "Outlook")]
        public void EachApplicationShowsTheSidebarButtonWhoseClickReachesTheSidebarComponent(string application, string officeName)
        {
            var output = OfficeHost(application, "Sidebar.ToggleVisibility\nSidebar.FdsCodeRecalc_StartNotification\n");

            Assert.Contains("button Sidebar.ToggleVisibility \"Sidebar\" (command)", output);
            Assert.Contains("Sidebar.ToggleVisibility: clicked", output);
            Assert.Contains("Sidebar.FdsCodeRecalc_StartNotification: handled by the program's component for it", output);
            // The component set up the sidebar for the application it was loaded in; the pane
            // manager that PaneManagerFactory chooses by this name is WPF and does not load here.
            Assert.Equal(officeName, Globals.OfficeAppInfo.Name);
            Assert.NotNull(Globals.CoiDirector);
        }
    }
}
