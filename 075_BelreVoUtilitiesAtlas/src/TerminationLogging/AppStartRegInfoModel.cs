using System;

namespace BelreVo.Utilities.Atlas.TerminationLogging
{
    /// <summary>
    /// Model used to store the pertinent information of an contenxt initialization registry subkey. It is usually an application name subkey under
    /// <code>HKCU\Software\BelreVo\ContextInitialization\[applicationName]\[version]</code>
    /// </summary>
    public class AppStartRegInfoModel
    {
        /// <summary>
        /// Registry Subkey name; it is usually the application name.
        /// </summary>
        public readonly string Name;

        /// <summary>
        /// The value for the "version" key in the registry subkey. Usually the built version of the application.
        /// </summary>
        public readonly string Version;

        /// <summary>
        /// The value for the "timestamp" key in the registry subkey. This value is a timestamp that can be converted to local or UTC time.
        /// </summary>
        public readonly DateTime Timestamp;

        /// <summary>
        /// The value for the "pid" key in the registry subkey. It is the process ID number for the application.
        /// </summary>
        public readonly int ProcessID;

        /// <summary>
        /// The value for the "bitness" key in the registry subkey. It is the bitness of the application (32bit or 64bit)
        /// </summary>
        public readonly string Bitness;

        /// <summary>
        /// The value for the "interruptedOperations" key in the registry subkey. It is the major operations in code that were being executed
        /// at the time an error was logged.
        /// </summary>
        public readonly string InterruptedOperations;

        /// <summary>
        /// The array representation of the <see cref="InterruptedOperations"/> string property.
        /// </summary>
        public readonly string[] InterruptedOperationsArray;

        /// <summary>
        /// Class constructor
        /// </summary>
        /// <param name="name">The subkey name; usually the application name. It should not be null.</param>
        /// <param name="version">The version string ("version" key in the registry). It should not be null or empty.</param>
        /// <param name="processId">The process ID number ("pid" key in the registry). It should be greater than 0.</param>
        /// <param name="bitness">The bitness string ("bitness" key in the registry). It should not be null or empty.</param>
        /// <param name="timestamp">The timestamp ("timestamp" key in the registry).</param>
        /// <param name="interruptedOperations">The interruptedOperations field value; if this model is used for parsing
        /// the new XML files under <code>C:\BelreVo\Data\export\crashData or C:\BelreVo\data.[initials]\export\crashData</code> then this
        /// value will be populated; older registry files had interruptedOperations saved into a registry value independent from this model.</param>
        /// <seealso cref="InterruptedOperations"/>        
        public AppStartRegInfoModel(string name, string version, int processId, string bitness, DateTime timestamp, string[] interruptedOperations = null)
        {
            // Stored as given, with no validation. The parameter notes on null, empty and positive
            // values are expectations on callers.
            Name = name;
            Version = version;
            ProcessID = processId;
            Bitness = bitness;
            Timestamp = timestamp;
            // A null or empty array leaves both InterruptedOperations and
            // InterruptedOperationsArray null, so readers must check for null and not expect an
            // empty string.
            if (interruptedOperations != null && interruptedOperations.Length > 0)
            {
                // Keeps the caller's array reference rather than a copy, so changes the caller
                // makes later show up here.
                InterruptedOperationsArray = interruptedOperations; // Representation as array of strings
                // Joined with single spaces, so {"Load", "Save"} becomes "Load Save". Items that
                // contain spaces cannot be split back apart.
                InterruptedOperations = string.Join(" ", interruptedOperations); // Representation as string
            }
        }
    }
    
}
