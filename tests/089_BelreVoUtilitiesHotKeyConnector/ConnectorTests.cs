/*
 * Checks the hot-key models that turn settings into shortcuts, hot keys and macros, then runs
 * Connector.GetHotKeysXml end to end. ConnectorTests writes a JSON defaults file and an
 * OnlineComponents.ini naming it into a fresh temp folder. It points the current user's BelreVoDir
 * registry value at that folder only for the duration of the call, then parses the XML returned.
 * ActionJson builds the action JSON used by both classes.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.Utilities.HotKeyConnector.Models;
using Microsoft.Win32;
using Newtonsoft.Json;
using Xunit;

namespace BelreVo.Utilities.HotKeyConnector.Tests
{
    public class ModelTests
    {
        [Fact]
        public void Shortcut_IsTheLastPartOfTheSettingsNameWithAnExtendedKeyAsItsCode()
        {
            // The shortcut is taken from the end of the setting name. é (character 233) is written
            // as Chr(233), and a key that is itself a slash comes out as 'Ctrl /' rather than an
            // empty part.
            Assert.Equal("Ctrl Shift V", Mappings.GetShortcut(new Setting("RalroMex/Hotkeys/Excel/Mappings/Common/Ctrl Shift V", "x")));
            Assert.Equal("Ctrl Chr(233)", Mappings.GetShortcut(new Setting("RalroMex/Hotkeys/Excel/Mappings/Common/Ctrl \u00e9", "x")));
            Assert.Equal("Ctrl /", Mappings.GetShortcut(new Setting("RalroMex/Hotkeys/Excel/Mappings/Common/Ctrl /", "x")));
        }

        [Fact]
        public void HotKey_MarkedDeletedIsDisabledAndHasNoAction()
        {
            var deleted = new HotKeys.HotKey(new Setting("Mappings/Common/Ctrl Q", "Deleted"));
            var live = new HotKeys.HotKey(new Setting("Mappings/Common/Ctrl W", "CloseLinks"));

            // Disabled is the string 'True' or 'False', not a bool, and a 'Deleted' value leaves
            // Name empty.
            Assert.Equal("True", deleted.Disabled);
            Assert.Equal("", deleted.Name);
            Assert.Equal("False", live.Disabled);
            Assert.Equal("CloseLinks", live.Name);
            Assert.Equal("Ctrl W", live.KeyCombo);
            // Of these two mappings, one has the lowercase value 'deleted', and the list is
            // expected to keep a single hot key.
            Assert.Single(new HotKeys(new[] { new Setting("M/Ctrl Q", "deleted"), new Setting("M/Ctrl W", "CloseLinks") }).Hotkeys);
        }

        [Fact]
        public void Macro_IsReadFromTheJsonOfItsAction()
        {
            // PermanentName comes from the last segment of the setting name and the other fields
            // from the action JSON. Priority is read into Importance, and DefaultKey is empty
            // because the JSON has none.
            var macro = new Macros.Macro(new Setting("RalroMex/Hotkeys/Excel/Actions/PasteLinks", ConnectorTests.ActionJson("DM_PASTE", "Paste links")));

            Assert.Equal("PasteLinks", macro.PermanentName);
            Assert.Equal("DM_PASTE", macro.ActionId);
            Assert.Equal("Paste links", macro.FriendlyName);
            Assert.Equal("High", macro.Importance);
            Assert.Equal("", macro.DefaultKey);
            // A name with no slash is rejected with ApplicationException.
            Assert.Throws<ApplicationException>(() => new Macros.Macro(new Setting("NoSlash", "{}")));
        }

        [Fact]
        public void Macros_SkipAMalformedActionAndKeepTheOthers()
        {
            var macros = new Macros(SettingList.FromSettings(new[]
            {
                new Setting("NoSlash", "{}"),
                new Setting("RalroMex/Hotkeys/Excel/Actions/PasteLinks", ConnectorTests.ActionJson("DM_PASTE", "Paste links"))
            }));

            // The malformed action is skipped, not fatal, leaving only the well-formed one.
            Assert.Equal("DM_PASTE", Assert.Single(macros.MacroList).ActionId);
        }
    }

    public class ConnectorTests
    {
        /// <summary>
        /// Section header written into the ini file. The PATH line under it names the defaults file
        /// the connector reads.
        /// </summary>
        private const string DefaultsGuid = "{83A4CDF8-30C2-44E7-82A9-2F0E078CD468}";

        internal static string ActionJson(string id, string friendly) => JsonConvert.SerializeObject(new
        {
            FriendlyName = friendly,
            ActionID = id,
            Category = "Links",
            Priority = "High",
            Application = "Excel",
            Comments = ""
        });

        /// <summary>
        /// No settings server runs here, so the connector reads the defaults file that the user's
        /// OnlineComponents configuration names. Its settings are read once a process: one test only.
        /// </summary>
        [Fact]
        public void GetHotKeysXml_GathersMacrosKeysAndTheRegionsHotKeysFromTheDefaults()
        {
            var dir = Path.Combine(Path.GetTempPath(), "HotKeys" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            var defaults = Path.Combine(dir, "defaults.json");
            File.WriteAllText(defaults, JsonConvert.SerializeObject(new System.Collections.Generic.Dictionary<string, string>
            {
                ["RalroMex/Hotkeys/Excel/CurrentRegion"] = "UK",
                ["RalroMex/Hotkeys/Excel/Keys/UK"] = "<Keys layout=\"UK\"><Key name=\"Ctrl\" /></Keys>",
                ["RalroMex/Hotkeys/Excel/Actions/PasteLinks"] = ActionJson("DM_PASTE", "Paste links"),
                ["RalroMex/Hotkeys/Excel/Actions/Refresh"] = ActionJson("DM_REFRESH", "Refresh"),
                ["RalroMex/Hotkeys/Excel/Mappings/Common/Ctrl Shift V"] = "PasteValues",
                ["RalroMex/Hotkeys/Excel/Mappings/Common/Ctrl Shift R"] = "Refresh",
                ["RalroMex/Hotkeys/Excel/Mappings/UK/Ctrl Shift V"] = "PasteLinks",
            }));
            File.WriteAllLines(Path.Combine(dir, "OnlineComponents.ini"), new[] { "[" + DefaultsGuid + "]", "PATH=" + defaults });

            // The earlier value is saved first, so the finally block can restore it, or delete the
            // value when there was none.
            var locations = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\FileLocations");
            var previous = locations.GetValue("BelreVoDir");
            locations.SetValue("BelreVoDir", dir);
            string xml;
            try
            {
                xml = new Connector().GetHotKeysXml();
            }
            finally
            {
                if (previous == null) locations.DeleteValue("BelreVoDir", false);
                else locations.SetValue("BelreVoDir", previous);
            }

            var root = XElement.Parse(xml);
            Assert.Equal("AllHotKeys", root.Name.LocalName);
            Assert.Equal(new[] { "MacrosRoot", "KeysRoot", "HotKeyCustom" }, root.Elements().Select(e => e.Name.LocalName));
            Assert.Equal(new[] { "DM_PASTE", "DM_REFRESH" },
                root.Descendants("Macro").Select(m => (string)m.Attribute("ActionID")).OrderBy(a => a));
            Assert.Equal("UK", (string)root.Element("KeysRoot").Element("Keys").Attribute("layout"));
            var hotKeys = root.Descendants("HotKey").ToDictionary(h => (string)h.Attribute("HotKey"), h => (string)h.Attribute("Name"));
            // For the same shortcut, the UK mapping replaces the common one. The common-only Ctrl
            // Shift R remains, giving exactly two hot keys.
            Assert.Equal("PasteLinks", hotKeys["Ctrl Shift V"]);
            Assert.Equal("Refresh", hotKeys["Ctrl Shift R"]);
            Assert.Equal(2, hotKeys.Count);
        }
    }
}
