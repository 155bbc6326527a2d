/*
 * Collects custom arguments from an application state dictionary, keeping only entries whose key
 * starts with an underscore. Keys are stored upper-cased with the underscore removed, so lookups
 * ignore case. The map can be merged into more than once, read by a single key, or handed out
 * whole.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Browser.Settings
{
    /// <summary>
    /// Represents custom configuration values
    /// </summary>
    public class CustomConfiguration : IEnumerable<KeyValuePair<string, object>>
    {
        private readonly Dictionary<string, object> customArgsMap = new Dictionary<string, object>();

        public CustomConfiguration() { }

        public CustomConfiguration(IDictionary<string, object> appState)
        {
            MergeFromAppState(appState);
        }

        public void MergeFromAppState(IDictionary<string, object> appState)
        {
            var customArgs = appState.Where(IsCustomArgument);
            foreach(var arg in customArgs)
            {
                // Strips the leading underscore and upper-cases the rest, so "_theme" becomes
                // "THEME". Later entries overwrite earlier ones that reduce to the same key. A
                // bare "_" is stored under the empty key, which GetCustomArgument cannot reach.
                this.customArgsMap[arg.Key.Substring(1).ToUpper()] = arg.Value;
            }
        }

        public object GetCustomArgument(string key)
        {
            object argument = null;

            if (!string.IsNullOrEmpty(key))
            {
                // Matches the upper-cased storage form. A null or empty key, a missing key and a
                // stored null all return null.
                key = key.ToUpper();
                this.customArgsMap.TryGetValue(key, out argument);
            }

            return argument;
        }

        public Dictionary<string, object> GetCustomArguments()
        {
            return this.customArgsMap;
        }

        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            return this.customArgsMap.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }

        /// <summary>
        /// Arguments starting with the underscore are considered custom arguments
        /// </summary>
        private static bool IsCustomArgument(KeyValuePair<string, object> argument)
        {
            if (string.IsNullOrEmpty(argument.Key))
            {
                return false;
            }

            return argument.Key[0] == '_';
        }
    }
}
