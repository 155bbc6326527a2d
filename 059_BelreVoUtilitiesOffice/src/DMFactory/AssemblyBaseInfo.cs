/*
 * Builds a fully qualified assembly display name from a stored name, public key token and culture,
 * then loads the assembly by that name. GetAssembly calls GetAssemblyInfoString. If either step
 * fails, the failure is logged through OfficeLogger and the result is null rather than an
 * exception. The version in the name comes from the assembly containing this code, so the target
 * must carry the same version number. Subclasses fix the name and token, and the culture defaults
 * to "neutral".
 */
using System.Reflection;

namespace BelreVo.Utilities.Office.DMFactory
{
    /// <summary>
    /// This class provides basic .net assembly information
    /// </summary>
    public class AssemblyInfoBase
    {
        private readonly string _assemblyName = "";
        private readonly string _publicKeyToken = "";
        private readonly string _assemblyCulture = "";

        public AssemblyInfoBase(string assemblyName, string publicKeyToken, string assemblyCulture)
        {
            _assemblyName = assemblyName;
            _publicKeyToken = publicKeyToken;
            _assemblyCulture = assemblyCulture;
        }

        public AssemblyInfoBase(string assemblyName, string publicKeyToken)
            : this(assemblyName, publicKeyToken, "neutral")
        {
        }

        public Assembly GetAssembly()
        {
            string assemblyInfoString = GetAssemblyInfoString();

            if (string.IsNullOrEmpty(assemblyInfoString))
            {
                OfficeLogger.Error($"Failed to get assembly due to empty assembly info string.");
                return null;
            }

            Assembly assembly;

            try
            {
                // Assembly.Load throws, for example FileNotFoundException or FileLoadException,
                // when no matching assembly resolves; the catch below turns that into null.
                assembly = Assembly.Load(assemblyInfoString);
            }
            catch (System.Exception ex)
            {
                OfficeLogger.Error($"Failed to load assembly [{_assemblyName}] with info string: {assemblyInfoString}", ex);
                return null;
            }

            return assembly;
        }

        public string GetAssemblyInfoString()
        {
            // The fields are checked in the order name, token, culture. The first empty one is
            // logged and ends the method with null.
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

            System.Version version = Assembly.GetExecutingAssembly().GetName().Version;

            return $"{_assemblyName}, Version={version}, Culture={_assemblyCulture}, PublicKeyToken={_publicKeyToken}";
        }

        private void LogFieldMissingMessage(string fieldName)
        {
            OfficeLogger.Error($"{fieldName} is empty when trying to get .net assembly info string.");
        }
    }

    /// <summary>
    /// This class provides the .net assembly information of BelreVo.DocumentManager.Interop.DMXLLibB
    /// </summary>
    public class DMXLLibBAssemblyInfo : AssemblyInfoBase
    {
        public DMXLLibBAssemblyInfo() : base("DMXLLibB_NET", "8062ae140bb3f9a7")
        {
        }
    }
}
