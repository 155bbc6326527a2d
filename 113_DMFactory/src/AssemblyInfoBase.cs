using EvtaTra.Utilities;

using System;
using System.Reflection;

namespace DMFactory
{
    /// <summary>
    /// Describes one strong-named assembly by name, public key token and culture, and loads it
    /// through Assembly.Load.
    /// </summary>
    public class AssemblyInfoBase
    {
        private readonly string _assemblyName = "";
        private readonly string _publicKeyToken = "";
        private readonly string _assemblyCulture = "";

        /// <summary>
        /// Class to provide uniform way to get an assembly info.
        /// </summary>
        /// <param name="assemblyName">Name of the assembly.</param>
        /// <param name="publicKeyToken">Public key token of the assembly.</param>
        /// <param name="assemblyCulture">Culture of the assembly.</param>
        public AssemblyInfoBase(string assemblyName, string publicKeyToken, string assemblyCulture)
        {
            _assemblyName = assemblyName;
            _publicKeyToken = publicKeyToken;
            _assemblyCulture = assemblyCulture;
        }

        /// <summary>
        /// Class to provide uniform way to get an assembly info, using the neutral culture.
        /// </summary>
        /// <param name="assemblyName">Name of the assembly.</param>
        /// <param name="publicKeyToken">Public key token of the assembly.</param>
        public AssemblyInfoBase(string assemblyName, string publicKeyToken) : this(assemblyName, publicKeyToken, "neutral")
        {
        }

        /// <summary>
        /// Load the assembly described by the assembly info string.
        /// </summary>
        /// <returns>The loaded assembly, or null on failure.</returns>
        public System.Reflection.Assembly GetAssembly()
        {
            // Null or empty means a required field was unset, and that case has already been
            // logged.
            string infoStr = GetAssemblyInfoString();
            if (string.IsNullOrEmpty(infoStr))
            {
                Logger.LogError("Failed to get assembly due to empty assembly info string.", callerMember: "GetAssembly");
                return null;
            }

            Assembly ret;
            try
            {
                // Assembly.Load throws on a missing file, a version or token mismatch, or a bad
                // format; every such failure is logged and reported as null.
                ret = Assembly.Load(infoStr);
            }
            catch (Exception ex)
            {
                Logger.LogError($"Failed to load assembly [{_assemblyName}] with info string: {infoStr}", ex, callerMember: "GetAssembly");
                return null;
            }
            return ret;
        }

        /// <summary>
        /// Return the assembly info string.
        /// </summary>
        /// <returns>The assembly info string.</returns>
        public string GetAssemblyInfoString()
        {
            // Each required field is checked separately so the log names exactly which one is
            // empty.
            if (string.IsNullOrEmpty(_assemblyName))
            {
                LogFieldMissingMessage(nameof(_assemblyName));
                return null;
            }
            if (string.IsNullOrEmpty(_publicKeyToken))
            {
                LogFieldMissingMessage(nameof(_publicKeyToken));
                return null;
            }
            if (string.IsNullOrEmpty(_assemblyCulture))
            {
                LogFieldMissingMessage(nameof(_assemblyCulture));
                return null;
            }
            Version ver = Assembly.GetExecutingAssembly().GetName().Version;
            return $"{_assemblyName}, Version={ver}, Culture={_assemblyCulture}, PublicKeyToken={_publicKeyToken}";
        }

        private void LogFieldMissingMessage(string fieldName)
        {
            Logger.LogError($"{fieldName} is empty when trying to get .net assembly info string.", callerMember: "LogFieldMissingMessage");
        }

    }
}
