/*
 * Stores configuration values keyed by ConfigurationKey objects and loads them from an app-state
 * dictionary by key name. A key must first be given a value through one of the typed SetKey
 * overloads; only then will UpdateFromAppState fill it and the matching GetValue overload read it.
 * The typed setters and each key's conversion keep string and bool entries of their own type,
 * which lets GetValue cast without checks.
 */
namespace Belrevo.Platform.Browser.Settings {
    using System;
    using System.Collections;
    using System.Collections.Generic;

    using BelreVo.Utilities.Atlas;

    public class KeyManager : IEnumerable<KeyValuePair<string, object>> {
        /// <summary>
        /// ConfigurationKey does not override equality, so entries are found by key instance, not
        /// by Name.
        /// </summary>
        private readonly Dictionary<ConfigurationKey, object> config = new Dictionary<ConfigurationKey, object>();

        public KeyManager() { }

        public KeyManager(KeyManager other) {
            this.config = new Dictionary<ConfigurationKey, object>(other.config);
        }

        #region Setters

        public void SetKey(StringKey key, string value) {
            this.config[key] = value;
        }

        public void SetKey(BoolKey key, bool value) {
            this.config[key] = value;
        }

        public void SetKey(ObjectKey key, object value) {
            this.config[key] = value;
        }

        public void Remove(ConfigurationKey key) {
            this.config.Remove(key);
        }

        public void UpdateFromAppState(IDictionary<string, object> appState) {
            // The keys are copied to a list first so the loop can write to the dictionary while
            // walking them. App-state entries whose names match no key are ignored.
            List<ConfigurationKey> configKeys = new List<ConfigurationKey>(this.config.Keys);

            // update configuration
            foreach (ConfigurationKey ckey in configKeys) {
                object value;
                if(appState.TryGetValue(ckey.Name, out value)) {
                    // A value that cannot be converted, such as "yes" for a BoolKey, is logged and
                    // the previous value stays.
                    try {
                        this.config[ckey] = ckey.ConvertValue(value);
                    } catch (InvalidCastException e) {
                        Log.Error("Failed to coerce AppState key=" + ckey.Name, e);
                    } catch (FormatException e) {
                        Log.Error("Failed to coerce AppState key=" + ckey.Name, e);
                    }
                }  
            }
        }
        #endregion

        #region Getters

        /// <summary>
        /// Throws KeyNotFoundException for a key that was never set.
        /// </summary>
        public string GetValue(StringKey key) {
            return this.config[key] as string;
        }

        public object GetValue(ObjectKey key) {
            return this.config[key];
        }

        public bool GetValue(BoolKey key) {
            return (bool)this.config[key];
        }
        #endregion

        #region IEnumerator overrides

        public IEnumerator<KeyValuePair<string, object>> GetEnumerator() {
            Dictionary<string, object> rtnDict = new Dictionary<string, object>();

            foreach (var pair in this.config) {
                rtnDict[pair.Key.Name] = pair.Value;
            }

            return rtnDict.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() {
            return this.GetEnumerator();
        }
        #endregion
    }
}
