using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Input;
using System.Xml.Linq;
using Xunit;

namespace QuickReportUI.Tests
{
    /// <summary>
    /// The wizard bar of every report dialog (WizardBar.xaml): each of its six buttons binds the
    /// command of the dialog's view model (here the multiple-area dialog's) that passes the button's
    /// id, and hands it the window, which the command closes. Running a command needs WPF's Window
    /// type, which Mono lacks: the clicked id and the option written back are followed through the code.
    /// </summary>
    public class WizardBarTests
    {
        /// <summary>The id each command of DlgOption_ViewModel passes to OnWizardButton.</summary>
        private static readonly Dictionary<string, string> CommandOfId = new Dictionary<string, string>
        {
            ["IDCANCEL"] = "CancelDialog", ["IDM_HELP"] = "HelpDialog", ["IDM_PREV"] = "PrevDialog",
            ["IDM_MULTIPLEAREA"] = "MARDialog", ["IDM_NEXT"] = "NextDialog", ["IDM_END"] = "EndDialog",
        };

        [Fact]
        public void EachButtonBindsTheCommandOfItsIdAndHandsItTheWindow()
        {
            XNamespace x = "http://schemas.microsoft.com/winfx/2006/xaml";
            var bar = XDocument.Load(Path.Combine(Path.GetDirectoryName(typeof(WizardBarTests).Assembly.Location), "WizardBar.xaml"));
            var buttons = bar.Descendants().Where(e => e.Name.LocalName == "Button").ToList();

            Assert.Equal(CommandOfId.Keys.OrderBy(k => k), buttons.Select(b => (string)b.Attribute(x + "Name")).OrderBy(k => k));
            foreach (var button in buttons)
            {
                string command = CommandOfId[(string)button.Attribute(x + "Name")];
                Assert.Equal("{Binding " + command + "}", (string)button.Attribute("Command"));
                Assert.Equal(typeof(ICommand), typeof(MARPA_ViewModel).GetProperty(command)?.PropertyType);
            }

            var parameter = bar.Descendants().Single(e => (string)e.Attribute("Property") == "CommandParameter");
            Assert.Equal("Button", (string)parameter.Parent.Attribute("TargetType"));
            Assert.Equal("{Binding RelativeSource={RelativeSource AncestorType=Window}}", (string)parameter.Attribute("Value"));
        }
    }
}
