// The program's environment (Environment), written from its callers; it answers from this machine.
// A standalone Office user has the Office add-ins without the workstation program beside them.
// The service environment (production or staging) is a setting: Environment\ServiceEnvironment.
using System.IO;
using System.Runtime.InteropServices;
using BelreVo.Interop.FDSSettingsDLL;

namespace BelreVo.Interop.Environment
{
    [Guid("C61E8A37-4B2D-4F09-9D53-E7A1B8C4F026")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IEnvironmentManager
    {
        bool IsStandaloneOfficeUser { get; }
    }

    /// <summary>
    /// There are only two distinct values, 0 and 1, and every other member is an alias of one of
    /// them.
    /// </summary>
    public enum EnvironmentType_t
    {
        e_production = 0,
        e_staging = 1,
        EnvironmentType_Staging = e_staging,
        EnvironmentType_t_PRODUCTION = e_production,
        EnvironmentType_t_STAGING = e_staging,
        EnvironmentStaging = e_staging,
    }

    [Guid("5E0C7A92-D4B1-4E36-8F27-A93B6C15D8E4")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IEnvironmentManager3
    {
        EnvironmentType_t ServiceEnvironment { get; set; }

        /// <summary>True when the user is morphed into another (GetMorphSettings).</summary>
        bool isMorphed();

        /// <summary>The override of the staging environment in use (setting Environment\ActiveOverride); empty when none.</summary>
        string ActiveOverride { get; }
    }

    [Guid("2B94D6F1-7E3A-4C58-A1B7-0F8E5D3C9A62")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class EnvironmentManagerClass : IEnvironmentManager, IEnvironmentManager3
    {
        /// <summary>
        /// IsStandaloneOfficeUser looks for this file in ProgramDir.
        /// </summary>
        private const string WorkstationProgram = "fendemex32.exe";
        private const string EnvironmentPath = "Environment";
        private const string ServiceEnvironmentName = "ServiceEnvironment";

        public bool IsStandaloneOfficeUser
        {
            get
            {
                // ProgramDir comes from a FileLocations registry value when one exists, otherwise
                // from the folder holding the FDSSettingsDLL assembly; nothing is cached, so each
                // read hits the registry and the disk again.
                var programDir = new FDSFileLocationsClass().getFileLocationsDirectory("ProgramDir");
                return !File.Exists(Path.Combine(programDir, WorkstationProgram));
            }
        }

        /// <summary>
        /// The sign-in of the user this one is morphed into (an internal user working as a
        /// client), kept in the settings Environment\MorphEmailAddress and MorphPassword; false
        /// when the user is not morphed.
        /// </summary>
        public bool GetMorphSettings(out string emailAddress, out string password)
        {
            // Both out values are assigned before anything can return or throw, as the language
            // requires; every false return leaves them null.
            emailAddress = null;
            password = null;
            var settings = new FDSSettingsClass();
            try
            {
                // A merged read takes the user's value first and falls back to the machine's; a
                // missing Environment key leaves both keys null, so getValueNames returns an empty
                // array and the method returns false.
                settings.open(EnvironmentPath, (int)FDSSettingsConstants.FDS_RA, (int)FDSSettingsConstants.FDS_MP);
                var names = (string[])settings.getValueNames();
                // The names are matched with ordinal, case-sensitive ==. Both values must exist,
                // so an address stored without a password still gives false.
                if (!System.Array.Exists(names, n => n == MorphEmailAddressName) || !System.Array.Exists(names, n => n == MorphPasswordName))
                    return false;
                settings.getStringValue(MorphEmailAddressName, out emailAddress, 0);
                settings.getStringValue(MorphPasswordName, out password, 0);
                // A password paired with an empty address reads as not morphed, although password
                // is still filled.
                return !string.IsNullOrEmpty(emailAddress);
            }
            finally
            {
                // close releases both registry keys even when open or a read throws.
                settings.close();
            }
        }

        public bool isMorphed()
        {
            string emailAddress, password;
            return GetMorphSettings(out emailAddress, out password);
        }

        public string ActiveOverride
        {
            get
            {
                var settings = new FDSSettingsClass();
                try
                {
                    settings.open(EnvironmentPath, (int)FDSSettingsConstants.FDS_RA, (int)FDSSettingsConstants.FDS_MP);
                    // A missing value reads as an empty string, never null.
                    if (!System.Array.Exists((string[])settings.getValueNames(), n => n == ActiveOverrideName))
                        return string.Empty;
                    settings.getStringValue(ActiveOverrideName, out var value, 0);
                    return value ?? string.Empty;
                }
                finally
                {
                    settings.close();
                }
            }
        }

        private const string ActiveOverrideName = "ActiveOverride";
        private const string MorphEmailAddressName = "MorphEmailAddress";
        private const string MorphPasswordName = "MorphPassword";

        /// <summary>
        /// Production unless the setting names another environment.
        /// </summary>
        public EnvironmentType_t ServiceEnvironment
        {
            get
            {
                var settings = new FDSSettingsClass();
                try
                {
                    settings.open(EnvironmentPath, (int)FDSSettingsConstants.FDS_RA, (int)FDSSettingsConstants.FDS_MP);
                    // When no ServiceEnvironment value exists, the result is production (0) rather
                    // than the COMException that getDWORDValue throws for a missing value.
                    if (!System.Array.Exists((string[])settings.getValueNames(), n => n == ServiceEnvironmentName))
                        return EnvironmentType_t.e_production;
                    settings.getDWORDValue(ServiceEnvironmentName, out var value);
                    // The cast does not check the number: a stored 1 gives e_staging, while a
                    // stored 2 gives the unnamed value 2, not an error.
                    return (EnvironmentType_t)value;
                }
                finally
                {
                    settings.close();
                }
            }
            set
            {
                var settings = new FDSSettingsClass();
                try
                {
                    // FDS_RW creates the user key if it is absent and opens no machine key, which
                    // is what Writable requires. The DWORD is written only under the current user,
                    // where it then takes precedence over any machine value on later merged reads.
                    settings.open(EnvironmentPath, (int)FDSSettingsConstants.FDS_RA, (int)FDSSettingsConstants.FDS_RW);
                    settings.setDWORDValue(ServiceEnvironmentName, (int)value);
                }
                finally
                {
                    settings.close();
                }
            }
        }
    }
}
