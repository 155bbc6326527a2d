/*
 * Builds the bool setting view models that the settings dialog binds to: one registry-backed
 * switch per Office application, one switch that turns automatic re-enabling of missing add-ins on
 * or off, and an entry in Outlook's DoNotDisableAddinList. All of them share the SettingEvents
 * passed to the constructor. The Outlook entry's key path depends on the installed Outlook major
 * version, which FindOutlookVersion reads from the class registry. When that version can't be
 * found, the Outlook entry is null.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using BelreVo.COIWidgets.CoiHook;
using BelreVo.Utilities.Atlas;
using Microsoft.Win32;

namespace ZalleVia
{
    internal class AddinManager
    {
        private readonly SettingEvents _dialogEvents;
        private readonly RegistryElementViewModel<bool> _checkForDisabledAddinsSetting;
        private readonly DoNotDisableAddinListRegistryElement _alwaysLoadOutlookAddin;

        public readonly SettingElementViewModel<bool> ExcelAddin;
        public readonly SettingElementViewModel<bool> WordAddin;
        public readonly SettingElementViewModel<bool> PowerPointAddin;
        public readonly SettingElementViewModel<bool> OutlookAddin;
        public readonly SettingElementViewModel<bool> OneNoteAddin;

        public RegistryElementViewModel<bool> CheckForDisabledAddinsSetting { get { return _checkForDisabledAddinsSetting; } }
        public DoNotDisableAddinListRegistryElement AlwaysLoadOutlookAddin { get { return _alwaysLoadOutlookAddin; } }

        internal AddinManager(SettingEvents dialogEvents)
        {
            // Must be set first: the helper calls below read _dialogEvents, and before this
            // assignment the field is still null.
            _dialogEvents = dialogEvents;

            _checkForDisabledAddinsSetting = GetCheckForDisabledAddinsSetting();
            // Null when no Outlook version was found, so anyone using AlwaysLoadOutlookAddin must
            // handle null.
            _alwaysLoadOutlookAddin = GetAlwaysLoadOutlookAddin();

            // Each add-in switch lives under Setup\Office, uses the product name as its setting
            // name and defaults to true; the resource string becomes the element's content.
            ExcelAddin = GetAddin(BelreVo.COIWidgets.CoiHook.Properties.Resources.ExcelAltShortcut, Constants.OfficeProductName.Excel);
            WordAddin = GetAddin(BelreVo.COIWidgets.CoiHook.Properties.Resources.WordAltShortcut, Constants.OfficeProductName.Word);
            PowerPointAddin = GetAddin(BelreVo.COIWidgets.CoiHook.Properties.Resources.PowerPointAltShortcut, Constants.OfficeProductName.PowerPoint);
            OutlookAddin = GetAddin(BelreVo.COIWidgets.CoiHook.Properties.Resources.OutlookAltShortcut, Constants.OfficeProductName.Outlook);
            OneNoteAddin = GetAddin(BelreVo.COIWidgets.CoiHook.Properties.Resources.OneNoteAltShortcut, Constants.OfficeProductName.OneNote);
        }

        [SuppressMessage("ReSharper", "AccessToDisposedClosure", Justification = "reviewed.")]
        public static int? FindOutlookVersion()
        {
            try
            {
                using (var versionKey = Registry.ClassesRoot.OpenSubKey("Outlook.Application\\CurVer"))
                {
                    if (versionKey == null)
                    {
                        return null; //Outlook is not installed.
                    }

                    var rawVersion = (string)versionKey.GetValue(string.Empty);
                    // With no dot, LastIndexOf returns -1, so the whole string is parsed.
                    rawVersion = rawVersion.Substring(rawVersion.LastIndexOf(".", StringComparison.Ordinal) + 1);
                    return int.Parse(rawVersion);
                }
            }
            catch (Exception err)
            {
                Log.Error(err);
            }

            return null;
        }

        private SettingElementViewModel<bool> GetAddin(string shortcut, string name)
        {
            return new BinaryRegistryElement(shortcut, @"Setup\Office", name,
                true, _dialogEvents);
        }

        private BinaryRegistryElement GetCheckForDisabledAddinsSetting()
        {
            return new BinaryRegistryElement(
                content: "Automatically enable missing add-ins", 
                registryPath: nameof(ZalleVia), 
                settingName: "ShouldCheckForDisabledAddins", 
                defaultValue: true,
                events: _dialogEvents);
        }

        private DoNotDisableAddinListRegistryElement GetAlwaysLoadOutlookAddin()
        {
            var officeVersion = FindOutlookVersion();
            if (officeVersion == null)
            {
                return null; // outlook is not installed
            }

            // For version 16 this gives
            // Software\Microsoft\Office\16.0\Outlook\Resiliency\DoNotDisableAddinList, with the
            // add-in ProgID as value name and None as the starting value.
            var parentPath = $@"{Constants.PathToOffice}\{officeVersion}.0\Outlook\Resiliency\DoNotDisableAddinList";

            return new DoNotDisableAddinListRegistryElement(
                content: "Always enable BelreVo add-in in Outlook", 
                registryPath: parentPath,
                settingName: Constants.BelreVoAddinProgID, 
                defaultValue: DoNotDisableAddinList.None,
                events: _dialogEvents);
        }
    }
}
