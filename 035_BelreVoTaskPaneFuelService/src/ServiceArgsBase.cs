/*
 * Base for service argument objects sent as JSON. It carries a version number plus environment
 * details: process bitness, standalone state, Office application name and version, and the
 * assembly version and file version. The assembly values are read once per process in the static
 * constructor and shared by every instance; the rest are captured per instance. ToJson serializes
 * all public properties, including those added by derived classes.
 */
using Newtonsoft.Json;
using System;
using System.Reflection;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.FuelService
{
    public class ServiceArgsBase
    {
        public ServiceArgsBase() : this(0) { }

        /// <summary>
        /// If any lookup throws, the error is logged at Info level and the properties not yet set
        /// keep their defaults, so construction itself doesn't fail.
        /// </summary>
        public ServiceArgsBase(int version)
        {
            try
            {
                Version = version;
                Is64BitProcess = Environment.Is64BitProcess;
                IsFendemexDisconnected = StandaloneUtilities.IsStandaloneOfficeUser();
                OfficeAppName = ServiceManager.OfficeAppName;
                OfficeAppVersion = ServiceManager.OfficeAppVersion;
            }
            catch (Exception error)
            {
                FuelServiceLogger.Info("Error generating service arg base", error);
            }

        }

        static ServiceArgsBase()
        {
            var exAssembly = Assembly.GetExecutingAssembly();
            ExecutingAssemblyVersion = exAssembly.GetName().Version.ToString();

            try
            {
                // The file version stays null when the attribute is absent or reading it fails; a
                // failure is logged at Info level.
                object[] fileVersionAttributes = exAssembly.GetCustomAttributes(typeof(AssemblyFileVersionAttribute), false);
                if (fileVersionAttributes.Length > 0)
                {
                    var versionAttribute = (AssemblyFileVersionAttribute)fileVersionAttributes[0];
                    ExecutingAssemblyFileVersion = versionAttribute.Version;
                }
            }
            catch (Exception error)
            {
                FuelServiceLogger.Info("Error when trying to get AssemblyFileVersionAttribute", error);
            }

        }

        public string AssemblyVersion { get { return ExecutingAssemblyVersion; } }
        public string AssemblyFileVersion { get { return ExecutingAssemblyFileVersion; } }

        private static string ExecutingAssemblyVersion { get; set; }
        private static string ExecutingAssemblyFileVersion { get; set; }

        /// <summary>
        /// Virtual, so a derived class can report its own version regardless of what the
        /// constructor set.
        /// </summary>
        public virtual int Version { get; private set; }

        public bool Is64BitProcess { get; private set; }

        public bool IsFendemexDisconnected { get; private set; }

        public string OfficeAppName { get; private set; }

        public string OfficeAppVersion { get; private set; }

        /// <summary>
        /// Includes AssemblyVersion and AssemblyFileVersion, which have only getters but are still
        /// serialized.
        /// </summary>
        public String ToJson()
        {
            return JsonConvert.SerializeObject(this);
        }

    }
}
