// The program's settings store (FDSSettingsDLL), written from its callers: settings live in the
// registry under HKEY_CURRENT_USER\Software\BelreVo\<path>; reads fall back to the same path under
// HKEY_LOCAL_MACHINE, writes go to the current user.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace BelreVo.Interop.FDSSettingsDLL
{
    public enum FDSSettingsConstants
    {
        /// <summary>Registry area: the BelreVo section of the registry.</summary>
        FDS_RA = 1,
        /// <summary>Merged read: the user's value, else the machine's.</summary>
        FDS_MP = 2,
        /// <summary>Read and write, in the user's section.</summary>
        FDS_RW = 4
    }

    public enum eExpandType
    {
        XPT_None = 0
    }

    [Guid("B3F8C0E1-6D2A-4F57-9C1B-2E7A5D4C3B10")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IFDSSettings
    {
        void open(string path, int area, int mode);
        void close();
        object getSubKeyNames();
        object getValueNames();
        void getDWORDValue(string name, out int value);
        void getStringValue(string name, out string value, int expandType);
        void setDWORDValue(string name, int value);
        void setStringValue(string name, string value);
        void deleteSubKey(string name);
    }

    [Guid("6A1E2C47-93B5-4D08-A1F6-C8E4B27D5A91")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class FDSSettingsClass : IFDSSettings
    {
        internal const string Root = @"Software\BelreVo";

        private RegistryKey _userKey;
        private RegistryKey _machineKey;

        public void open(string path, int area, int mode)
        {
            close();
            var subKey = string.IsNullOrEmpty(path) ? Root : Root + @"\" + path.Trim('\\');
            if ((mode & (int)FDSSettingsConstants.FDS_RW) != 0)
            {
                _userKey = Registry.CurrentUser.CreateSubKey(subKey);
                return;
            }
            _userKey = Registry.CurrentUser.OpenSubKey(subKey);
            _machineKey = Registry.LocalMachine.OpenSubKey(subKey);
        }

        public void close()
        {
            _userKey?.Close();
            _machineKey?.Close();
            _userKey = null;
            _machineKey = null;
        }

        public object getSubKeyNames()
        {
            return Keys().SelectMany(k => k.GetSubKeyNames()).Distinct(StringComparer.OrdinalIgnoreCase).ToArray();
        }

        public object getValueNames()
        {
            return Keys().SelectMany(k => k.GetValueNames()).Distinct(StringComparer.OrdinalIgnoreCase).ToArray();
        }

        public void getDWORDValue(string name, out int value)
        {
            value = Convert.ToInt32(Read(name));
        }

        /// <summary>
        /// A missing string setting reads as none (null), as the program's callers take it; a
        /// missing number fails (getDWORDValue).
        /// </summary>
        public void getStringValue(string name, out string value, int expandType)
        {
            value = Keys().Select(key => key.GetValue(name)).Where(found => found != null).Select(Convert.ToString).FirstOrDefault();
        }

        public void setDWORDValue(string name, int value)
        {
            Writable().SetValue(name, value, RegistryValueKind.DWord);
        }

        public void setStringValue(string name, string value)
        {
            Writable().SetValue(name, value, RegistryValueKind.String);
        }

        /// <summary>
        /// Deletes the key name below the open key, with all it holds; a missing key is no error.
        /// </summary>
        public void deleteSubKey(string name)
        {
            Writable().DeleteSubKeyTree(name, false);
        }

        private RegistryKey[] Keys()
        {
            return new[] { _userKey, _machineKey }.Where(k => k != null).ToArray();
        }

        private object Read(string name)
        {
            foreach (var key in Keys())
            {
                var value = key.GetValue(name);
                if (value != null)
                    return value;
            }
            // A missing setting fails as the COM call does: E_INVALIDARG.
            throw new COMException("Setting not found: " + name, unchecked((int)0x80070057));
        }

        private RegistryKey Writable()
        {
            if (_userKey == null || _machineKey != null)
                throw new COMException("Settings are not open for writing", unchecked((int)0x80070005));
            return _userKey;
        }
    }
}
