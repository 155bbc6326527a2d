using System;
using System.Collections;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser.Settings
{
    /// <summary>
    /// Save the browser data structure in a specific structured way
    /// </summary>
    public class BrowserStructuredState : BrowserState
    {
        /// <summary>
        /// Stored under this key in appState, separately from the flat form's key, so both forms
        /// can sit in the same saved dictionary.
        /// </summary>
        private const string BROWSER_STRUCTURED_STATE_KEY = "BROWSER_STRUCTURED_STATE";

        /// <summary>
        /// Starts with an empty handler so raising it never needs a null check.
        /// </summary>
        public event Action StateChanged = () => { };

        /// <summary>
        /// State object was initialized the first time as an empty ComponentApplicationState
        /// </summary>
        private IDictionary<string, object> structuredState = new ComponentApplicationState(new Dictionary<string, object>());

        /// <summary>
        /// oldState is read only when appState has no structured entry yet; it seeds the structured
        /// state from the flat state.
        /// </summary>
        public BrowserStructuredState(IDictionary<string, object> appState, BrowserState oldState)
        {
            InitializeState(appState, oldState);
        }

        /// <summary>
        /// Retrieves previously saved state from the application. Stores the previous state.
        /// </summary>
        /// <param name="appState">
        /// A ComponentApplicationState object derived from FlatBrowserStateDecorator.
        /// Contains state from the most recent saved session.
        /// </param>
        /// <param name="oldState">
        /// The previous state object. Contains the most recent unsaved state of controller.
        /// </param>
        /// <remarks>
        /// appState parameter will be modified to contain the structured state if it didn't contain it already.
        /// </remarks>
        private void InitializeState(IDictionary<string, object> appState, BrowserState oldState)
        {
            // saveState may have failed or been disabled altogether
            if (appState == null)
            {
                // structuredState stays the empty ComponentApplicationState set by its
                // initializer, so later reads and writes still work.
                return;
            }

            // appState has content from the most recent saved application session
            if (appState.ContainsKey(BROWSER_STRUCTURED_STATE_KEY))
            {
                // The stored object itself is kept, not copied, so later writes here change what
                // appState holds. If the entry is not a dictionary, the cast yields null.
                structuredState = appState[BROWSER_STRUCTURED_STATE_KEY] as IDictionary<string, object>;
            }
            // appState doesn't have a value yet, initialize it and fill it with old controller state
            else
            {
                try
                {
                    // A fresh instance replaces the field so that a partial copy from a failed
                    // earlier step is not reused.
                    structuredState = new ComponentApplicationState();

                    // Copies every pair from the flat state; a duplicate key makes Add throw and
                    // sends control to the catch, leaving the copy partial and appState without
                    // the key.
                    foreach (var pair in oldState)
                    {
                        structuredState.Add(pair.Key, pair.Value);
                    }

                    // Written back so the next save carries the structured form even if Serialize
                    // is never called.
                    appState[BROWSER_STRUCTURED_STATE_KEY] = this.structuredState;
                }
                catch (Exception e)
                {
                    // possible reasons for this failing: dictionary has duplicate entry for same key
                    Log.Error("Error occurred while creating the structured browser state from the flat browser state", e);
                }
            }
        }

        /// <summary>
        /// This method copies the structured values held in appState into this state.
        /// </summary>
        /// <param name="appState">
        /// A ComponentApplicationState object derived from FlatBrowserStateDecorator.
        /// </param>
        public void UpdateState(IDictionary<string, object> appState)
        {
            // A null appState or one without the structured key leaves the current values as they
            // are.
            if(appState == null || !appState.ContainsKey(BROWSER_STRUCTURED_STATE_KEY))
            {
                return;
            }

            var state = appState[BROWSER_STRUCTURED_STATE_KEY] as IDictionary<string, object>;
            if(state == null)
            {
                return;
            }

            // Merges rather than replaces: keys missing from appState keep their current values,
            // and matching keys are overwritten.
            foreach(var pair in state)
            {
                structuredState[pair.Key] = pair.Value;
            }
        }

        /// <summary>
        /// This method writes everything back to appState before the controller saves it to the disk.
        /// </summary>
        /// <param name="appState">
        /// A IDictionary object that will be serialized and saved to the disk.
        /// </param>
        /// <remarks>
        /// appState is modified to contain structuredState.
        /// </remarks>
        public void Serialize(IDictionary<string, object> appState)
        {
            try
            {
                // Stores the live dictionary, not a snapshot, so changes made after this call
                // still show in appState until it is written out.
                appState[BROWSER_STRUCTURED_STATE_KEY] = structuredState;
            }
            catch (Exception e)
            {
                Log.Error("Error serializing the browser state", e);
            }
        }

        public bool ContainsKey(string key)
        {
            return this.structuredState.ContainsKey(key);
        }

        /// <summary>
        /// Returns the value associated with the specified key.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>The value associated to the specified key</returns>
        public object GetValue(string key)
        {
            object result;
            // Unlike ContainsKey checks elsewhere, a missing key throws here instead of returning
            // null.
            if (!this.structuredState.TryGetValue(key, out result))
            {
                throw new KeyNotFoundException("No value for key: " + key);
            }

            return result;
        }
        
        /// <summary>
        /// Sets the value associated with the specified key.
        /// If the key does not already exist, it is added.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="value">The value.</param>
        public void SetValue(string key, object value)
        {
            // Writes and notifies only when the key is new or the value differs by object.Equals,
            // so setting the same value twice raises StateChanged once.
            if (!this.ContainsKey(key) || !object.Equals(value, GetValue(key)))
            {
                try
                {
                    this.structuredState[key] = value;
                }
                catch (Exception e)
                {
                    Log.Error("Error writing to browser state key: " + key, e);
                }

                // Raised even when the write above failed and was logged.
                StateChanged();
            }
        }

        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            return this.structuredState.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
    }


    /// <summary>
    /// Data access decorator for BrowserState.
    /// This adaptor always saves data in the old flat structure, which is keyed off
    /// "BROWSER_STATE". It can only restore from in its own format.
    /// </summary>
    public class FlatBrowserStateDecorator : BrowserState
    {
        /// <summary>
        /// The flat form is a JSON string of Key/Value objects, for example
        /// [{"Key":"a","Value":1}], stored under this key.
        /// </summary>
        private const string BROWSER_STATE_KEY = "BROWSER_STATE";

        public event Action StateChanged = () => { };

        /// <summary>
        /// Adapts browser state to the flat form.
        /// </summary>
        private Dictionary<string, object> flatState = new Dictionary<string, object>();

        public FlatBrowserStateDecorator(IDictionary<string, object> appState)
        {
            // A null appState or one without the flat key leaves the state empty.
            UpdateState(appState);
        }

        public void UpdateState(IDictionary<string, object> appState)
        {
            if (appState == null || !appState.ContainsKey(BROWSER_STATE_KEY))
            {
                return;
            }

            var state = appState[BROWSER_STATE_KEY] as string;
            if (state != null)
            {
                // A malformed string makes JArray.Parse throw; the null check below does not catch
                // that case.
                var arr = JArray.Parse(state);

                if (arr == null)
                {
                    Log.Error("Failed to parse application state for BROWSER_STATE");
                    return;
                }

                foreach (var j in arr)
                {
                    // Entries missing Key or Value are skipped; a repeated key keeps the last
                    // value.
                    if (j["Key"] != null && j["Value"] != null)
                    {
                        // ToObject is not the Json.NET generic overload; it turns the token into a
                        // plain value through the utility extension.
                        this.flatState[(string)j["Key"]] = j["Value"].ToObject();
                    }
                }
            }
        }

        public void Serialize(IDictionary<string, object> appState)
        {
            var arr = new JArray();
            foreach (var pair in this.flatState)
            {
                var j = new JObject();
                j["Key"] = pair.Key.ToJToken();
                j["Value"] = pair.Value.ToJToken();

                arr.Add(j);
            }

            try
            {
                // Replaces the stored string with the whole current flat state, compact with no
                // whitespace.
                appState[BROWSER_STATE_KEY] = arr.ToString(Newtonsoft.Json.Formatting.None);
            }
            catch (Exception e)
            {
                Log.Error("Error serializing the flat browser state", e);
            }
        }

        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            return this.flatState.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }

        public bool ContainsKey(string key)
        {
            return this.flatState.ContainsKey(key);
        }

        public object GetValue(string key)
        {
            // Throws KeyNotFoundException for a missing key; callers check ContainsKey first.
            return this.flatState[key];
        }

        public void SetValue(string key, object value)
        {
            if (!this.ContainsKey(key) || !object.Equals(value, GetValue(key)))
            {
                this.flatState[key] = value;
                // Fires only on a real change, with the same rule as the structured state.
                StateChanged();
            }
        }
    }

    /// <summary>
    /// Combines all structured configuration and browser state into a single collection. Uniqueness of keys is not enforced.
    /// </summary>
    public class CombinedBrowserStateDecorator : BrowserState
    {
        public event Action StateChanged = () => { };

        private BrowserState structuredState;
        private BrowserState flatState;

        /// <summary>
        /// The flat state is built first because the structured state may be seeded from it.
        /// </summary>
        public CombinedBrowserStateDecorator(IDictionary<string, object> appState)
        {
            this.flatState = new FlatBrowserStateDecorator(appState);
            this.structuredState = new BrowserStructuredState(appState, this.flatState);

            // Only the structured state's change event is forwarded; the flat state's event is not
            // subscribed.
            this.structuredState.StateChanged += OnStateChanged;
        }

        private void OnStateChanged()
        {
            StateChanged();
        }

        public void UpdateState(IDictionary<string, object> appState)
        {
            this.structuredState.UpdateState(appState);
            this.flatState.UpdateState(appState);
        }

        public void Serialize(IDictionary<string, object> appState)
        {
            // Both forms are written to the same appState so a later load can use either one.
            this.structuredState.Serialize(appState);
            this.flatState.Serialize(appState);
        }


        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            // Reads, enumeration and lookups go to the structured state only; the flat state is
            // kept just so it is saved in the old format.
            return this.structuredState.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }


        public bool ContainsKey(string key)
        {
            return this.structuredState.ContainsKey(key);
        }

        public object GetValue(string key)
        {
            return this.structuredState.GetValue(key);
        }

        public void SetValue(string key, object value)
        {
            // Writes go to both forms so they stay in step. StateChanged can fire once from the
            // structured side.
            this.structuredState.SetValue(key, value);
            this.flatState.SetValue(key, value);
        }
    }

}
