/*
 * Holds three small helpers. AtlasOfficeSettings reads one boolean setting from an XML document
 * fetched from an in-process COM office service. DirectoryService puts Directory.Exists behind
 * IDirectoryService. DisabledProgressMeterScope switches
 * ProgressMeterWrapperImpl.ShowProgressMeter off for a using block and puts the earlier value back
 * on Dispose.
 */
using BelreVo.Interop.AtlasResourceHelper;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Properties;
using System;
using System.Runtime.InteropServices;
using System.Security.Authentication;
using System.Xml;

namespace BelreVo.Utilities.Office
{
    /// <summary>
    /// Reads Office settings.
    /// </summary>
    public static class AtlasOfficeSettings
    {
        // First arg of OfficeService.Get method
        private const string OfficeResourceName = "ATLAS_OFFICE_SETTINGS";

        /// <summary>
        /// Returns the named setting's value attribute as parsed by Convert.ToBoolean, which
        /// accepts "true" or "false" in any case. A missing node gives false, and forceNewValue
        /// goes straight to the service.
        /// </summary>
        public static bool IsActive(string setting, bool forceNewValue)
        {
            IOfficeService service = CoCreateInstanceInProc.Create<IOfficeService>(typeof(OfficeServiceClass).GUID);

            try
            {
                string xmlSettings = service.Get(OfficeResourceName, forceNewValue);
                // Load the settings
                var selectedSettingsDocument = new XmlDocument { XmlResolver = null };
                selectedSettingsDocument.LoadXml(xmlSettings);

                // Select our settings node with the XPath search string and read its value.
                var settingNode = selectedSettingsDocument.SelectSingleNode(SettingNodeXPath(setting));

                if (settingNode != null && settingNode.Attributes != null)
                {
                    return Convert.ToBoolean(settingNode.Attributes["value"].Value);
                }

                return false;
            }
            finally
            {
                // Runs even when LoadXml or Convert.ToBoolean throws, so the COM reference is
                // released on every path.
                Marshal.ReleaseComObject(service);
            }
        }

        private static string SettingNodeXPath(string setting)
        {
            // For setting "Foo" this yields atlasUserSettings/setting[@name='Foo'], which is
            // evaluated from the document node, so atlasUserSettings must be the root element.
            return $"{"atlasUserSettings"}/{"setting"}[@name='{setting}']";
        }
    }

    public class DirectoryService : IDirectoryService
    {
        public bool Exists(string path)
        {
            return System.IO.Directory.Exists(path);
        }
    }

    public sealed class DisabledProgressMeterScope : IDisposable
    {
        private readonly bool _isProgressMeterInitiallyEnabled;

        /// <summary>
        /// Disables the progress meter while the object is in scope.
        /// </summary>
        public DisabledProgressMeterScope()
        {
            // The current value is captured before it is switched off, so Dispose restores
            // whatever was there, including an already-disabled state left by an outer scope.
            _isProgressMeterInitiallyEnabled = ProgressMeterWrapperImpl.ShowProgressMeter;
            ProgressMeterWrapperImpl.ShowProgressMeter = false;
        }

        public void Dispose()
        {
            // Restore initial state.
            ProgressMeterWrapperImpl.ShowProgressMeter = _isProgressMeterInitiallyEnabled;
        }
    }
}
