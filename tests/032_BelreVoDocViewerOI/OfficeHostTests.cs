using System.IO;
using BelreVo.Interop.BelreVoUserInfo;
using Microsoft.Win32;
using Xunit;

namespace BelreVo.DocViewerOI.Tests
{
    /// <summary>
    /// The document viewer's COI handler as Excel starts it, for the user signed in to the stand-in. The click
    /// reaches the handler, whose WPF clipboard does not load under Mono (it logs that); the paste itself is
    /// tested in SourceLinkPasteTests.
    /// </summary>
    public class OfficeHostTests
    {
        [Fact]
        public void ExcelShowsThePasteButtonAndItsActionReachesTheHandler()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            using (var settings = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\OfficeIntegration"))
                settings.SetValue("DisableOfficeCache", 1);
            try
            {
                var output = new StringWriter();
                Assert.Equal(0, global::OfficeHost.Program.Run(new[] { "excel" }, new StringReader("DocViewerOI.PasteDocViewerSourceLink\n"), output));
                Assert.Contains("button DocViewerOI.PasteDocViewerSourceLink \"Paste Source Link\" (command)", output.ToString());
                Assert.Contains("DocViewerOI.PasteDocViewerSourceLink: clicked", output.ToString());
            }
            finally
            {
                using (var settings = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\OfficeIntegration"))
                    settings.DeleteValue("DisableOfficeCache", false);
                StandInSignIn.SignOut();
            }
        }
    }
}
