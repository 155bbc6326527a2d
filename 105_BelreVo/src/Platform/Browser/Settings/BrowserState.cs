using System.Collections;
using System.Collections.Generic;

namespace BelreVo.Platform.Browser.Settings
{
    /// <summary>
    /// Exposes state as key/value pairs and raises StateChanged so listeners can react when values
    /// change.
    /// </summary>
    public interface BrowserState : IEnumerable<KeyValuePair<string, object>>
    {
        // if there is an item in the appState, but not in the BrowserState, it should be ignored
        // if there is an item in the browserstate, but not in the appstate, it should be added
        void UpdateState(IDictionary<string, object> appState);

        // populates the provided dictionary with the current state
        void Serialize(IDictionary<string, object> appState);

        /// <summary>
        /// Callers should check ContainsKey before GetValue, because what GetValue does for a
        /// missing key is left to each implementation.
        /// </summary>
        bool ContainsKey(string key);
        object GetValue(string key);
        void SetValue(string key, object value);
        event System.Action StateChanged;
    }
}
