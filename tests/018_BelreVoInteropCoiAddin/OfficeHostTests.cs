using System;
using System.Diagnostics;
using System.IO;
using BelreVo.Interop.BelreVoUserInfo;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BelreVo.Interop.CoiAddin.Tests
{
    /// <summary>
    /// Office's part played by OfficeHost, for the user signed in to the stand-in; 031 prunes the
    /// menus afresh for each run.
    /// </summary>
    public class SignedIn : IDisposable
    {
        private const string OfficeIntegration = @"Software\BelreVo\OfficeIntegration";

        public SignedIn()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            using (var settings = Registry.CurrentUser.CreateSubKey(OfficeIntegration))
                settings.SetValue("DisableOfficeCache", 1);
        }

        public virtual void Dispose()
        {
            using (var settings = Registry.CurrentUser.CreateSubKey(OfficeIntegration))
                settings.DeleteValue("DisableOfficeCache", false);
            StandInSignIn.SignOut();
        }

        protected static string OfficeHost(string application, string input)
        {
            var output = new StringWriter();
            Assert.Equal(0, global::OfficeHost.Program.Run(new[] { application }, new StringReader(input), output));
            return output.ToString();
        }
    }

    public class OfficeHostTests : SignedIn
    {
        [Theory]
        [InlineData("excel", "Microsoft Excel")]
        [InlineData("powerpoint", "Microsoft PowerPoint")]
        [InlineData("word", "Microsoft Word")]
        [InlineData("outlook", "Outlook")]
        public void EachOfficeApplicationConnectsTheAddinAndShowsItsRibbon(string application, string name)
        {
            var output = OfficeHost(application, "");

            Assert.Contains("OfficeHost: " + name + " 16.0 connected the add-in", output);
            Assert.Contains("tab BelreVo.Tab \"BelreVo\"", output);
            Assert.EndsWith("OfficeHost: add-in disconnected" + System.Environment.NewLine, output);
        }

        [Fact]
        public void AnActionTypedInReachesTheComponentThatHandlesIt()
        {
            var output = OfficeHost("excel", "PreInit.InitializeWinForms\n");

            Assert.Contains("PreInit.InitializeWinForms: handled by the program's component for it", output);
        }

        [Fact]
        public void AnUnknownCommandIsRefused()
        {
            var output = OfficeHost("word", "Sidebar.Nowhere\n");

            Assert.Contains("Sidebar.Nowhere: refused, no ribbon command or component of the program handles it", output);
        }
    }

    /// <summary>
    /// OfficeHost started as the README starts it, in a process of its own, reading the given lines.
    /// </summary>
    public class StartTests
    {
        private static string StartOfficeHost(string input, string dataFolder = null)
        {
            var start = new ProcessStartInfo("mono", "OfficeHost.exe excel")
            {
                WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            };
            if (dataFolder != null)
                start.EnvironmentVariables["BELREVO_STUB_DATA"] = dataFolder;
            using (var officeHost = Process.Start(start))
            {
                officeHost.StandardInput.Write(input);
                officeHost.StandardInput.Close();
                var output = officeHost.StandardOutput.ReadToEnd();
                officeHost.WaitForExit();
                return output;
            }
        }

        /// <summary>
        /// The user the workstation has signed in sees the ribbon pruned for that user's rights, and a
        /// command of it runs.
        /// </summary>
        [Fact]
        public void TheWorkstationsUserSeesTheRibbonAndRunsACommand()
        {
            var output = StartOfficeHost("Sidebar.ToggleVisibility\n");

            Assert.Contains("button Sidebar.ToggleVisibility \"Sidebar\" (command)", output);
            Assert.Contains("Sidebar.ToggleVisibility: clicked", output);
        }

        /// <summary>
        /// A workstation that has nobody signed in (its data holds no user): the user's rights are
        /// unknown, so the menus are empty and every command is refused.
        /// </summary>
        [Fact]
        public void WithNobodySignedInTheRibbonIsEmptyAndCommandsAreRefused()
        {
            var workstation = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()));
            try
            {
                var output = StartOfficeHost("PreInit.InitializeWinForms\n", workstation.FullName);

                Assert.Contains("Ribbon: none", output);
                Assert.Contains("PreInit.InitializeWinForms: refused", output);
            }
            finally
            {
                workstation.Delete(true);
            }
        }
    }
}
