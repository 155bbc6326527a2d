/*
 * Runs the ribbon Pruner over small XML documents for chosen users and checks which items survive,
 * then asks OfficeMenuResourceManagerWrapper for the full ribbon and action map. Kept registers
 * eight prune rules in a fixed order on a fresh Pruner and returns the ids left in one group. The
 * licence test registers only the licence and user-info rules. MenuTests signs in and sets a
 * registry value in its constructor; Dispose deletes that value and signs out.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Utilities.Atlas;
using Microsoft.Win32;
using Xunit;

namespace BelreVo.Office.MenuResource.Tests
{
    /// <summary>
    /// The rules that prune the ribbon, applied in the order the ribbon resource applies them.
    /// </summary>
    public class PruningTests
    {
        /// <summary>
        /// The employee flag goes to both CaccessInfo and ApvInfo. The APV set always holds IRN,
        /// and the Office version passed to PruneArgs is 16.
        /// </summary>
        private static PruneArgs User(bool employee, params string[] caccess) =>
            new PruneArgs(new UserInfo(new CaccessInfo(new HashSet<string>(caccess), employee), "jdoe", "123456", false,
                new ApvInfo(new HashSet<string> { "IRN" }, employee)), "16");

        /// <summary>
        /// The ids of the items that are left.
        /// </summary>
        private static string[] Kept(PruneArgs user, params XElement[] items)
        {
            // A new Pruner per call keeps rules from accumulating across calls.
            var pruner = new Pruner();
            foreach (var info in new[] { PruneInfo.CaccessPruneInfo, PruneInfo.UserInfoPruneInfo, PruneInfo.InternalUserPruneInfo,
                PruneInfo.CustomToolbarPruneInfo, PruneInfo.OfficeVersionPruneInfo, PruneInfo.AndSetPruneInfo, PruneInfo.OrSetPruneInfo, PruneInfo.ApvPruneInfo })
            {
                pruner.AddPruneInfo(info);
            }
            var menu = pruner.PruneXml(new XDocument(new XElement("group", items)), user);
            // Only direct children of the root group are read, so the ids come out in document
            // order.
            return menu.Root.Elements().Select(e => (string)e.Attribute("id")).ToArray();
        }

        private static XElement Item(string id, string attribute, string value) => new XElement("button", new XAttribute("id", id), new XAttribute(attribute, value));

        [Fact]
        public void CaccessExpressionsKeepOnlyWhatTheClientsRightsAllow()
        {
            // Codes match regardless of case (rt01, 00sc), and AND, OR, NOT and parentheses are
            // honoured. An expression ending in a dangling AND removes its item.
            var kept = Kept(User(false, "00SC", "RT01"),
                Item("has", "caccess", "00SC"),
                Item("lacks", "caccess", "RT02"),
                Item("not", "caccess", "00SC AND !RT02"),
                Item("grouped", "caccess", "(RT02 OR rt01) AND 00sc"),
                Item("broken", "caccess", "00SC AND"),
                Item("denied", "caccess", "!00SC"));

            Assert.Equal(new[] { "has", "not", "grouped" }, kept);
        }

        [Fact]
        public void EmployeesHaveEveryRightTheirListDoesNotDenyAndClientsNoInternalItems()
        {
            // A leading minus denies a code to an employee. 00SC is removed, while RT02, which the
            // list never mentions, is allowed, and the InternalUsersOnly item stays.
            var employee = User(true, "-00SC");
            Assert.Equal(new[] { "other", "internal" }, Kept(employee,
                Item("denied", "caccess", "00SC"),
                Item("other", "caccess", "RT02"),
                Item("internal", "InternalUsersOnly", "true"),
                Item("external", "InternalUsersOnly", "false")));

            // A client loses the internal item and keeps the one marked false.
            Assert.Equal(new[] { "external" }, Kept(User(false, "00SC"),
                Item("internal", "InternalUsersOnly", "true"),
                Item("external", "InternalUsersOnly", "false")));
        }

        [Fact]
        public void OfficeVersionsAndSetsOfRulesDecideTogether()
        {
            // Version lists are comma separated and matched against 16. An and-set needs every
            // bracketed rule to pass and an or-set any one, so either passes through its apv rule
            // on IRN.
            var kept = Kept(User(false, "00SC"),
                Item("old", "validPCOfficeVersions", "14, 15"),
                Item("current", "validPCOfficeVersions", "15, 16"),
                Item("both", "and-set", "[caccess=00SC][validPCOfficeVersions=16]"),
                Item("notBoth", "and-set", "[caccess=00SC][validPCOfficeVersions=15]"),
                Item("either", "or-set", "[caccess=RT02][apv=IRN]"),
                Item("neither", "or-set", "[caccess=RT02][validPCOfficeVersions=15]"));

            Assert.Equal(new[] { "current", "both", "either" }, kept);
        }

        [Fact]
        public void LicenceDaysBecomeTimesAndCaptionsNameTheUser()
        {
            // An empty ExpiresIn and a WarnIn of 1.5 days both become absolute seconds since the
            // Unix epoch. The empty value is expected to fall back to about 30.007 days ahead.
            var map = new XDocument(new XElement("root",
                new XElement("actionMap", new XAttribute("ExpiresIn", ""), new XAttribute("WarnIn", "1.5")),
                new XElement("button", new XAttribute("CaptionContainsProperties", ""), new XAttribute("label", "<user> (<serial>)"))));
            var pruner = new Pruner();
            pruner.AddPruneInfo(PruneInfo.LicensePruneInfo);
            pruner.AddPruneInfo(PruneInfo.UserInfoPruneInfo);
            // Taken before pruning; each check allows sixty seconds either way around the expected
            // offset.
            var now = (DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds;

            var pruned = pruner.PruneXml(map, User(false)).Root;

            var actionMap = pruned.Element("actionMap");
            Assert.InRange(double.Parse((string)actionMap.Attribute("ExpiresIn"), CultureInfo.InvariantCulture) - now, 30.007 * 86400 - 60, 30.007 * 86400 + 60);
            Assert.InRange(double.Parse((string)actionMap.Attribute("WarnIn"), CultureInfo.InvariantCulture) - now, 1.5 * 86400 - 60, 1.5 * 86400 + 60);
            var button = pruned.Element("button");
            // The <user> and <serial> tokens are replaced with the user name in capitals and the
            // serial, and the marker attribute is removed afterwards.
            Assert.Equal("JDOE (123456)", (string)button.Attribute("label"));
            Assert.Null(button.Attribute("CaptionContainsProperties"));
        }
    }

    /// <summary>
    /// The menus as the add-in asks for them, for the user signed in to the stand-in.
    /// </summary>
    public class MenuTests : IDisposable
    {
        public MenuTests()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            // The cache-disabling setting is set before any menu is requested; Dispose deletes it
            // again.
            RegistryHelper.SetRegistryBoolSetting(Constants.OfficeIntegrationPath, Constants.DisableOfficeCacheSetting, true);
        }

        public void Dispose()
        {
            // The key is opened writable under the current user. The false argument keeps
            // DeleteValue from throwing if the value is already absent.
            using (var settings = Registry.CurrentUser.OpenSubKey(@"Software\BelreVo\" + Constants.OfficeIntegrationPath, true))
                settings.DeleteValue(Constants.DisableOfficeCacheSetting, false);
            StandInSignIn.SignOut();
        }

        [Fact]
        public void TheRibbonAndActionMapComePrunedForTheSignedInUser()
        {
            var menus = new OfficeMenuResourceManagerWrapper();

            var ribbon = XDocument.Parse(menus.GetOfficeRibbonXml("16")).Root;
            var actionMap = XDocument.Parse(menus.GetOfficeActionMapXml()).Root;

            // The ribbon root has one child per Office application, in this order.
            Assert.Equal(new[] { "Excel", "PowerPoint", "Word", "Outlook" }, ribbon.Elements().Select(ui => (string)ui.Attribute("application")));
            Assert.Equal("PreInit.InitializeWinForms", (string)actionMap.Descendants("action").Single(a => (string)a.Parent.Attribute("progId") == "Coi.NetEnvironment").Attribute("id"));
            // The action map's ExpiresIn is whole seconds since the Unix epoch and must lie more
            // than 29 days ahead.
            Assert.True(long.Parse((string)actionMap.Attribute("ExpiresIn")) > (DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds + 29 * 86400);
        }
    }
}
