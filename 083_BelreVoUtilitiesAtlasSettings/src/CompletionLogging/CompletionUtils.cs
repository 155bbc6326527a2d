/*
 * Caches the current process's identification in a static field, building it from the running
 * process the first time CurrentProcessInfo is read and returning that same object afterwards.
 */
namespace BelreVo.Utilities.Atlas.Settings.CompletionLogging
{
    using System.Runtime.CompilerServices;
    using Newtonsoft.Json;

    /// <summary>
    /// General utilities shared for completion
    /// </summary>
    public class CompletionUtils
    {
        /// <summary>
        /// Gets the current process arguments
        /// </summary>
        private static ProcessHelper.ProcessIdentification _currentProcessInfo;
        public static ProcessHelper.ProcessIdentification CurrentProcessInfo
        {
            get
            {
                // Null means not yet built; nothing here ever clears the field once it is set.
                if (_currentProcessInfo == null)
                {
                    _currentProcessInfo = ProcessHelper.ProcessIdentification.FromCurrentProcess();
                }

                return _currentProcessInfo;
            }
        }
    }
}
