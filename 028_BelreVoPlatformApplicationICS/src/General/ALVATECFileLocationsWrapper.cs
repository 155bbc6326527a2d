using System;
using System.Runtime.InteropServices;
using System.IO;

using BelreVo.Interop.FDSSettingsDLL;
using BelreVo.Platform.Application.ICS.Core.Logging;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Provides safe DLL alvatec file  functionality for the rest of ICS
    /// </summary>
    public static class AlvatecFileLocationsWrapper
    {
        #region Private Members

        private static FDSFileLocationsClass _locations;
        private static FDSFileLocationsClass Locations
        {
            get
            {
                // A failed creation leaves the field null, so the next access tries again.
                if (_locations == null)
                {
                    try
                    {
                        _locations = new FDSFileLocationsClass();
                    }
                    catch (COMException e)
                    {
                        BelreVo.Platform.Application.ICS.Core.Logging.AtlasLogger.Warn(e);
                    }
                }
                return _locations;
            }
        }
        #endregion

        #region Public API
        /// <summary>
        /// Tries to return the ConfigDirectory from the ALVATECFileLocations Interop DLL
        /// </summary>
        /// <param name="configDirectory">Out Paramter that gets set to the value returned by the DLL if sucessful</param>
        /// <returns>False if it fails, true otherwise</returns>
        public static bool TryGetConfigDirectory(out string configDirectory)
        {
            configDirectory = string.Empty;

            String cacheDirectory;
            if (!TryGetCacheDirectory(out cacheDirectory))
            {
                return false;
            }

            try
            {
                // Gives the same OnlineConfig folder that ConfigFileReader builds on its own.
                configDirectory = Path.Combine(cacheDirectory, "OnlineConfig");
            }
            catch (ArgumentException e)
            {
                AtlasLogger.Warn(e);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Tries to return the CacheDirectory from the ALVATECFileLocations Interop DLL
        /// </summary>
        /// <param name="directory">Out Paramter that gets set to the value returned by the DLL if sucessful</param>
        /// <returns>False if it fails, true otherwise</returns>
        public static bool TryGetCacheDirectory(out String directory)
        {
            directory = string.Empty;
            if(Locations == null)
            {
                return false;
            }
            try
            {
                // If the call returns null, directory ends up null while the method still returns
                // true.
                directory = Locations.getCacheDirectory();
            }
            catch(COMException e)
            {
                AtlasLogger.Warn(e);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Tries to return the LogDirectory from the ALVATECFileLocations Interop DLL
        /// </summary>
        /// <param name="directory">Out Paramter that gets set to the value returned by the DLL if sucessful</param>
        /// <returns>False if it fails, true otherwise</returns>
        public static bool TryGetLogDirectory(out String directory)
        {
            directory = string.Empty;
            if (Locations == null)
            {
                return false;
            }
            try
            {
                directory = Locations.getLogsDirectory();
            }
            catch (COMException e)
            {
                AtlasLogger.Warn(e);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Tries to return the UserDataDirectory from the ALVATECFileLocations Interop DLL
        /// </summary>
        /// <param name="directory">Out Parameter that gets set to the value returned by the DLL if sucessful</param>
        /// <returns>False if it fails, true otherwise</returns>
        public static bool TryGetUserDataDirectory(out String directory)
        {
            directory = string.Empty;
            if (Locations == null)
            {
                return false;
            }

            try
            {
                directory = Locations.getFileLocationsDirectory("BelreVoDir");
            }
            catch (COMException e)
            {
                AtlasLogger.Warn(e);
                return false;
            }
            return true;
        }
        #endregion
    }
}
