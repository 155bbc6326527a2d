/*
 * Maps an application version string to a product name through a native function in a component.
 * The nested OfficeCppUtilities class loads that component once in its static constructor,
 * choosing the 32-bit or 64-bit build to match the process. A parse or call failure is logged and
 * returns an empty string, and a failed load also gives an empty string.
 */
using BelreVo.Interop.OnlineComponentsAPI;
using System;
using System.Globalization;
using System.Runtime.InteropServices;

namespace BelreVo.Utilities.Atlas
{
    public static class OfficeVersionName
    {
        public static string GetOfficeVersionName(string applicationVersion)
        {
            try
            {
                // Parsing with the invariant culture reads "16.0" the same under any locale. The
                // float is then rounded to an Int16, halves to even, so "16.0" gives 16 and "14.5"
                // gives 14. Out-of-range values throw OverflowException, which is caught below.
                return OfficeCppUtilities.OfficeProductName(Convert.ToInt16(float.Parse(applicationVersion, CultureInfo.InvariantCulture)));
            }
            catch (Exception ex)
            {
                Log.Error(ex);
                return "";
            }
        }

        private static class OfficeCppUtilities
        {
            private const string OfficeCppUtilities32Bit = "{4857F195-C4FB-4660-B980-17EFBE5D11BE}";
            private const string OfficeCppUtilities64Bit = "{606766B0-E488-4671-8A05-9BBE95FD5AFD}";

            /// <summary>
            /// Runs once, on first use of OfficeCppUtilities. If the load fails, DllLoadFail is set
            /// so later calls return an empty string instead of calling the native entry point.
            /// </summary>
            static OfficeCppUtilities()
            {
                try
                {
                    ComponentLoaderClass loader = new ComponentLoaderClass();
                    if (Environment.Is64BitProcess)
                    {
                        loader.LoadComponent(OfficeCppUtilities64Bit, out _);
                    }
                    else
                    {
                        loader.LoadComponent(OfficeCppUtilities32Bit, out _);
                    }
                }
                catch (Exception ex)
                {
                    Log.Error($"Failed to load OfficeCppUtilities.fvm", ex);
                    DllLoadFail = true;
                }
            }

            /// <summary>
            /// Stays false unless the static constructor caught an exception.
            /// </summary>
            public static bool DllLoadFail;

            [DllImport("OfficeCppUtilities.fvm", CallingConvention = CallingConvention.Cdecl, EntryPoint = "officeProductName")]
            [return: MarshalAs(UnmanagedType.BStr)]
            private static extern string officeProductNamex86(int version);

            [DllImport("OfficeCppUtilities_x64.fvm", CallingConvention = CallingConvention.Cdecl, EntryPoint = "officeProductName")]
            [return: MarshalAs(UnmanagedType.BStr)]
            private static extern string officeProductNamex64(int version);

            /// <summary>
            /// Both imports bind the same entry point in different module files. Process bitness
            /// picks the one that matches the build loaded in the static constructor.
            /// </summary>
            public static string OfficeProductName(int version)
            {
                if (DllLoadFail) return "";
                if (Environment.Is64BitProcess)
                    return officeProductNamex64(version);
                return officeProductNamex86(version);
            }
        }
    }
}
