/*
 * Resolves named directories through the COM interop class FDSFileLocationsClass, creating a new
 * instance for each property read and releasing it afterwards. The name CacheDir goes to a
 * dedicated cache method, and every other name goes to the general directory lookup.
 */
using BelreVo.Interop.FDSSettingsDLL;
using System.Runtime.InteropServices;

namespace BelreVo.Utilities.Atlas
{
    public static class FileLocations
    {
        private const string SpecialLocationCacheDir = "CacheDir";

        public static string ProgramDir
        {
            get { return GetFileLocation("ProgramDir"); }
        }

        public static string BelreVoDir
        {
            get { return GetFileLocation("BelreVoDir"); }
        }

        public static string CacheDir
        {
            get { return GetFileLocation(SpecialLocationCacheDir); }
        }

        /// <summary>
        /// The finally block releases the COM object even when the lookup throws. The null check
        /// covers a constructor that failed, and IsComObject keeps ReleaseComObject from being
        /// called on a non-COM instance, where it would throw.
        /// </summary>
        private static string GetFileLocation(string directoryName)
        {
            FDSFileLocationsClass fdsSettings = null;
            try
            {
                fdsSettings = new FDSFileLocationsClass();

                if (directoryName == SpecialLocationCacheDir)
                {
                    return fdsSettings.getCacheDirectory();
                }
                else
                {
                    return fdsSettings.getFileLocationsDirectory(directoryName);
                }
            }
            finally
            {
                if (fdsSettings != null && Marshal.IsComObject(fdsSettings))
                    Marshal.ReleaseComObject(fdsSettings);
            }
        }
    }
}
