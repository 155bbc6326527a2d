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

    public class SignedOutTests
    {
        /// <summary>
        /// As the README starts it: without a signed-in user the user's rights are unknown, so the
        /// menus are empty and every command is refused.
        /// </summary>
        [Fact]
        public void WithNobodySignedInTheRibbonIsEmptyAndCommandsAreRefused()
        {
            var start = new ProcessStartInfo("mono", "OfficeHost.exe excel")
            {
                WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            };
            using (var officeHost = Process.Start(start))
            {
                officeHost.StandardInput.WriteLine("PreInit.InitializeWinForms");
                officeHost.StandardInput.Close();
                var output = officeHost.StandardOutput.ReadToEnd();
                officeHost.WaitForExit();

                Assert.Contains("Ribbon: none", output);
                Assert.Contains("PreInit.InitializeWinForms: refused", output);
            }
        }
    }
}
