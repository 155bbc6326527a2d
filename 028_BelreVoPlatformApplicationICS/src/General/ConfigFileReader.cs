using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Interop.FDSSettingsDLL;
using BelreVo.Interop.DataService;

using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Provides functionality for reading configuration data files. It has a fallback mechanism to multiple data sources (<see cref="ConfigFileSource"/>
    /// derived classes).
    ///
    /// Default policy:
    /// 1) Local
    /// 2) ThirdPipe
    /// 3) MQ
    /// 4) Embedded
    ///
    /// Prefer Embedded
    /// 1) Local
    /// 2) Embedded
    /// 3) ThirdPipe
    /// 4) MQ
    /// </summary>
    public sealed class ConfigFileReader
    {
        #region Config Files Reading Policies

        /// <summary>
        /// Abstract class to define config file reading policies
        /// </summary>
        private abstract class ConfigFileReaderPolicy
        {
            /// <summary>
            /// Tries to read a config file data. It tries to read the file from multiple places depends on the policy.
            /// </summary>
            /// <param name="fileName">The name of the file to be read.</param>
            /// <param name="fileContent">The data from the config file. This value is only populated if the return value is true.</param>
            /// <param name="subFolder">if this method is called within ICS then subFolder parameter should be "ic".</param>
            /// <returns>Returns true if the config file is read and the file data is populated in the fileContent variable. Returns false otherwise.</returns>
            public abstract bool TryReadFile(string fileName, ref string fileContent, string subFolder);

            // Some standard policies
            public static readonly DefaultPolicy Default = new DefaultPolicy();
            public static readonly PreferEmbeddedResourcesPolicy PreferEmbedded = new PreferEmbeddedResourcesPolicy();
        }

        /// <summary>
        /// The default config file reading policy.
        /// 1) Local
        /// 2) ThirdPipe
        /// 3) MQ
        /// 4) Embedded
        /// </summary>
        private sealed class DefaultPolicy : ConfigFileReaderPolicy
        {
            /// <summary>
            /// Tries to read a config file data. It tries to read the file from multiple places in following order: Local, ThirdPipe, MQ and Embedded Resource.
            /// </summary>
            /// <param name="fileName">The name of the file to be read.</param>
            /// <param name="fileContent">The data from the config file. This value is only populated if the return value is true.</param>
            /// <param name="subFolder">if this method is called within ICS then subFolder parameter should be "ic".</param>
            /// <returns>Returns true if the config file is read and the file data is populated in the fileContent variable. Returns false otherwise.</returns>
            public override bool TryReadFile(string fileName, ref string fileContent, string subFolder)
            {
                // Null or empty names are rejected before any source is queried.
                if (String.IsNullOrEmpty(fileName))
                {
                    return false;
                }

                // A file in the local override folder always wins over every other source.
                if (ConfigFileSource.Local.TryReadFile(fileName, ref fileContent, subFolder))
                {
                    return true;
                }

                if (ConfigFileSource.WFS.TryReadFile(fileName, ref fileContent, subFolder))
                {
                    return true;
                }

                if (ConfigFileSource.MqConfig.TryReadFile(fileName, ref fileContent, subFolder))
                {
                    return true;
                }

                // Embedded resources are the last fallback, so a build without network access
                // still has defaults.
                return ConfigFileSource.EmebeddedResource.TryReadFile(fileName, ref fileContent, subFolder);
            }
        }

        /// <summary>
        /// The policy that does the following in this order
        /// 1) Local
        /// 2) Embedded
        /// 3) ThirdPipe
        /// 4) MQ
        /// </summary>
        private sealed class PreferEmbeddedResourcesPolicy : ConfigFileReaderPolicy
        {
            /// <summary>
            /// Tries to read a config file data. It tries to read the file from multiple places in following order: Local, Embedded Resource, ThirdPipe and MQ.
            /// </summary>
            /// <param name="fileName">The name of the file to be read.</param>
            /// <param name="fileContent">The data from the config file. This value is only populated if the return value is true.</param>
            /// <param name="subFolder">if this method is called within ICS then subFolder parameter should be "ic".</param>
            /// <returns>Returns true if the config file is read and the file data is populated in the fileContent variable. Returns false otherwise.</returns>
            public override bool TryReadFile(string fileName, ref string fileContent, string subFolder)
            {
                if (String.IsNullOrEmpty(fileName))
                {
                    return false;
                }

                if (ConfigFileSource.Local.TryReadFile(fileName, ref fileContent, subFolder))
                {
                    return true;
                }

                // The embedded copy is tried before any remote request, which avoids network calls
                // when the file is bundled.
                if (ConfigFileSource.EmebeddedResource.TryReadFile(fileName, ref fileContent, subFolder))
                {
                    return true;
                }

                if (ConfigFileSource.WFS.TryReadFile(fileName, ref fileContent, subFolder))
                {
                    return true;
                }

                return ConfigFileSource.MqConfig.TryReadFile(fileName, ref fileContent, subFolder);
            }
        }

        #endregion

        #region Config File Sources

        /// <summary>
        /// Abstract class to define config file sources.
        /// </summary>
        private abstract class ConfigFileSource
        {
            /// <summary>
            /// Tries to read a config file data.
            /// </summary>
            /// <param name="fileName">The name of the file to be read.</param>
            /// <param name="fileContent">The data from the config file. This value is only populated if the return value is true.</param>
            /// <param name="subFolder">if this method is called within ICS then subFolder parameter should be "ic".</param>
            /// <returns>Returns true if the config file is read and the file data is populated in the fileContent variable. Returns false otherwise.</returns>
            public abstract bool TryReadFile(string fileName, ref string fileContent, string subFolder);

            // Standard config file locations
            public static readonly LocalFileReader Local = new LocalFileReader();
            public static readonly WFSFileReader WFS = new WFSFileReader();
            public static readonly MqConfigFileReader MqConfig = new MqConfigFileReader();
            public static readonly EmebeddedResourceFileReader EmebeddedResource = new EmebeddedResourceFileReader();
        }

        /// <summary>
        /// Defines a source where configuration files from local folder can be read.
        /// </summary>
        private sealed class LocalFileReader : ConfigFileSource
        {
            /// <summary>
            /// Tries to read a config file from the local folder.
            /// </summary>
            /// <param name="fileName">The name of the file to be read.</param>
            /// <param name="fileContent">The data from the config file. This value is only populated if the return value is true.</param>
            /// <param name="subFolder">if this method is called within ICS then subFolder parameter should be "ic".</param>
            /// <returns>Returns true if the config file is read and the file data is populated in the fileContent variable. Returns false otherwise.</returns>
            public override bool TryReadFile(string fileName, ref string fileContent, string subFolder)
            {
                // This source is off unless ICS_CONFIG_BASE is set. subFolder is ignored, so the
                // file is looked up directly under that folder.
                if (!String.IsNullOrEmpty(_configBaseDirectory))
                {
                    try
                    {
                        string localPath = System.IO.Path.Combine(_configBaseDirectory, fileName);
                        FileInfo info = new FileInfo(localPath);
                        if (info.Exists)
                        {
                            using (StreamReader sr = new StreamReader(localPath))
                            {
                                fileContent = sr.ReadToEnd();
                                return true;
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // A failed local read is logged at Info and falls through to the next
                        // source.
                        AtlasLogger.Info(e);
                    }
                }

                return false;
            }
        }

        /// <summary>
        /// Defines the source where configuration files from WFS can be read.
        /// </summary>
        private sealed class WFSFileReader : ConfigFileSource
        {
            /// <summary>
            /// Only these names are requested remotely. The lookup ignores case, so
            /// "PRICE.ICS_CHART" matches.
            /// </summary>
            private static readonly HashSet<string> _wfsWhitelistedFileNames = new HashSet<string>(new[] {
                                                                                                            "currencyinfo.xml",
                                                                                                            "ics_labels.xml",
                                                                                                            "ics_series.xml",
                                                                                                            "ic_bw.xmlss",
                                                                                                            "ic_carbon.xmlss",
                                                                                                            "icscharttypebehaviors.json",
                                                                                                            "icsecontransformations.json",
                                                                                                            "intradaypriceprototype.ics_chart",
                                                                                                            "Price Volume.ics_chart",
                                                                                                            "Price.ics_chart",
                                                                                                            "Price Volume (Line).ICS_CHART",
                                                                                                            "rangeattributes.txt",
                                                                                                            "valuation scenario.json",
                                                                                                            "yieldcurve.json",
                                                                                                            "Economic Analysis.ICS_CHART"}
                                                                                                            , StringComparer.OrdinalIgnoreCase);
            /// <summary>
            /// Tries to read a config file from WFS
            /// </summary>
            /// <param name="fileName">The name of the file to be read.</param>
            /// <param name="fileContent">The data from the config file. This value is only populated if the return value is true.</param>
            /// <param name="subFolder">if this method is called within ICS then subFolder parameter should be "ic".</param>
            /// <returns>Returns true if the config file is read and the file data is populated in the fileContent variable. Returns false otherwise.</returns>
            public override bool TryReadFile(string fileName, ref string fileContent, string subFolder)
            {
                if(!_wfsWhitelistedFileNames.Contains(fileName))
                {
                    // Don't attempt to request WFS if the file wasn't whitelisted
                    return false;
                }
                try
                {
                    // For example, "ic" and "Price.ics_chart" give
                    // "/real_time/config/ic/Price.ics_chart".
                    string wfsPath = string.Format("/real_time/config/{0}/{1}", subFolder, fileName);

                    var response = FetcherWrapper.ThirdPipeWrapper.RequestWFSFile(wfsPath);
                    if (response.RequestSucceeded())
                    {
                        fileContent = response.DataAsString;
                        return true;
                    }
                    else
                    {
                        // Only a request that returns a failed status flags the remote source as
                        // failing; an exception is only logged.
                        StartupTimingManager.StartupTimingManager.Instance.SetThirdpipeIsFailing();
                        AtlasLogger.Warn(string.Format("DataServices config file request failure for '{0}'.{1}Status: '{2}')", 
                                                       fileName, Environment.NewLine, response.StatusText));
                    }
                }
                catch (System.Exception e)
                {
                    AtlasLogger.Warn(string.Format("DataServices config file exception for '{0}': {1}", fileName, e.Message));
                }
                return false;
            }
        }
        /// <summary>
        /// Defines the source where configuration files from MQ can be read.
        /// </summary>
        private sealed class MqConfigFileReader : ConfigFileSource
        {
            /// <summary>
            /// Tries to read a config file from MQ
            /// </summary>
            /// <param name="fileName">The name of the file to be read.</param>
            /// <param name="fileContent">The data from the config file. This value is only populated if the return value is true.</param>
            /// <param name="subFolder">if this method is called within ICS then subFolder parameter should be "ic".</param>
            /// <returns>Returns true if the config file is read and the file data is populated in the fileContent variable. Returns false otherwise.</returns>
            public override bool TryReadFile(string fileName, ref string fileContent, string subFolder)
            {
                // Set before the try so the catch can log the path it tried.
                string filePath = String.Empty;

                try
                {
                    // Reads from the OnlineConfig cache folder. If that folder could not be found,
                    // OnlineConfigDirectory is empty and the name resolves against the working
                    // directory.
                    filePath = System.IO.Path.Combine(ConfigFileReader.OnlineConfigDirectory, fileName);

                    FileInfo info = new FileInfo(filePath);
                    if (info.Exists)
                    {
                        using (StreamReader sr = new StreamReader(filePath))
                        {
                            fileContent = sr.ReadToEnd();
                            return true;
                        }
                    }
                }
                catch (System.Exception e)
                {
                    AtlasLogger.Warn(string.Format("Local config file exception for '{0}', '{1}': {2}", fileName, filePath, e.Message));
                }
                return false;
            }
        }

        /// <summary>
        /// Defines the source where configuration files from embeded resource can be read.
        /// </summary>
        private sealed class EmebeddedResourceFileReader : ConfigFileSource
        {
            /// <summary>
            /// Tries to read a config file from the embedded resource
            /// </summary>
            /// <param name="fileName">The name of the file to be read.</param>
            /// <param name="fileContent">The data from the config file. This value is only populated if the return value is true.</param>
            /// <param name="subFolder">if this method is called within ICS then subFolder parameter should be "ic".</param>
            /// <returns>Returns true if the config file is read and the file data is populated in the fileContent variable. Returns false otherwise.</returns>
            public override bool TryReadFile(string fileName, ref string fileContent, string subFolder)
            {
                Contract.Requires(fileName != null);
                try
                {
                    // Resource names are prefixed with the namespace and Resources folder, for
                    // example
                    // "BelreVo.Platform.Application.ICS.General.Resources.yieldcurve.json".
                    string configFileName = String.Format("BelreVo.Platform.Application.ICS.General.Resources.{0}", fileName);

                    // A missing resource returns a null stream, which gives false without logging.
                    using (Stream fs = _generalAssembly.GetManifestResourceStream(configFileName))
                    {
                        if (fs != null)
                        {
                            using (StreamReader sr = new StreamReader(fs))
                            {
                                fileContent = sr.ReadToEnd();
                                return true;
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    AtlasLogger.Warn(string.Format("Embeded resource file exception for '{0}' : {1}", fileName, e.Message));
                }
                return false;
            }
        }

        #endregion

        private static string _onlineConfigDirectory = null;
        public static string OnlineConfigDirectory
        {
            get
            {
               // The lookup runs once. A failure caches an empty string, so the lookup is not
               // retried for the life of the process.
               if(_onlineConfigDirectory == null)
               {
                   try
                   {
                       // A null cache directory becomes empty, so the path falls back to the
                       // relative "OnlineConfig".
                       _onlineConfigDirectory = System.IO.Path.Combine(new FDSFileLocationsClass().getCacheDirectory() ?? string.Empty, "OnlineConfig");
                   }
                   catch(COMException e)
                   {
                       AtlasLogger.Warn(e);
                   }
                   catch(ArgumentException e)
                   {
                       AtlasLogger.Warn(e);
                   }
                   if(_onlineConfigDirectory == null)
                   {
                       _onlineConfigDirectory = string.Empty;
                   }
               }
               return _onlineConfigDirectory; 
            }
        }

        /// <summary>
        /// Tries to read a config file content
        /// </summary>
        /// <param name="fileName">The name of the file to be read.</param>
        /// <param name="fileContent">The data from the config file. This value is only populated if the return value is true.</param>
        /// <param name="subFolder">if this method is called within ICS then subFolder parameter should be "ic".</param>
        /// <returns>Returns true if the config file is read and the file data is populated in the fileContent variable. Returns false otherwise.</returns>
        public static bool TryReadFile(string fileName, ref string fileContent, string subFolder)
        {
            // The policy is read on every call, so a change to the flag takes effect at the next
            // read.
            return ReaderPolicy.TryReadFile(fileName, ref fileContent, subFolder);
        }

        public static bool TryReadFileFromEmbeddedResource(string fileName, ref string fileContent)
        {
            // Bypasses every policy. subFolder is unused by this source.
            return ConfigFileSource.EmebeddedResource.TryReadFile(fileName, ref fileContent, String.Empty);
        }

        /// <summary>
        /// Returns an empty string when no source has the file, so callers cannot tell a missing
        /// file from an empty one.
        /// </summary>
        public static string ReadFile(string fileName)
        {
            string value = string.Empty;
            if (!ConfigFileReader.TryReadFile(fileName, ref value, "ic"))
                value = string.Empty;
            return value;
        }

        private static ConfigFileReaderPolicy ReaderPolicy
        {
            get
            {
                if (EnvironmentFlag.PreferEmbeddedConfigFiles)
                {
                    return ConfigFileReaderPolicy.PreferEmbedded;
                }

                return ConfigFileReaderPolicy.Default;
            }
        }

        
        /// <summary>
        /// Gets the config base directory from the ICS_CONFIG_BASE user environment variable. Value is cached.
        /// </summary>
        private static string _configBaseDirectory = Environment.GetEnvironmentVariable("ICS_CONFIG_BASE", EnvironmentVariableTarget.User);

        private static readonly Assembly _generalAssembly = Assembly.GetExecutingAssembly();
    }
}
