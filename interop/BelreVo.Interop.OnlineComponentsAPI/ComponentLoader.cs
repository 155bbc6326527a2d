// The program's loader of its native components (OnlineComponentsAPI), written from its callers.
// A component is installed when the registry names its file (HKEY_CURRENT_USER\Software\BelreVo\
// OnlineComponents, a string value per component id) and that file exists; loading it maps the
// library into the process, so that the callers' DllImport finds it.
using System;
using System.IO;
using System.Runtime.InteropServices;
using BelreVo.Interop.FDSSettingsDLL;

namespace BelreVo.Interop.OnlineComponentsAPI
{
    [Guid("7C4E1A93-5B2F-4D86-9E0B-A3F6C1D8E245")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class ComponentLoaderClass
    {
        private const string OnlineComponentsPath = "OnlineComponents";

        [DllImport("kernel32", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern IntPtr LoadLibrary(string fileName);

        public void LoadComponent(string componentId, out IntPtr moduleHandle)
        {
            var file = ComponentFile(componentId);
            if (file == null || !File.Exists(file))
                throw new COMException("Component is not installed: " + componentId, unchecked((int)0x80040154));
            moduleHandle = LoadLibrary(file);
            if (moduleHandle == IntPtr.Zero)
                throw new COMException("Component could not be loaded: " + file, Marshal.GetHRForLastWin32Error());
        }

        private static string ComponentFile(string componentId)
        {
            var settings = new FDSSettingsClass();
            try
            {
                settings.open(OnlineComponentsPath, (int)FDSSettingsConstants.FDS_RA, (int)FDSSettingsConstants.FDS_MP);
                if (!Array.Exists((string[])settings.getValueNames(), n => string.Equals(n, componentId, StringComparison.OrdinalIgnoreCase)))
                    return null;
                settings.getStringValue(componentId, out var file, (int)eExpandType.XPT_None);
                return file;
            }
            finally
            {
                settings.close();
            }
        }
    }
}
