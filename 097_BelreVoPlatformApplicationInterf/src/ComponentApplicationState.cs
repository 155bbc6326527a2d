/*
 * Exposes an ApplicationState as a dictionary of string keys to objects, forwarding every
 * dictionary, collection, enumeration, read, write, dispose and close call to the one wrapped
 * instance. The constructor that takes a dictionary copies its entries in and turns nested
 * dictionaries into nested instances of this class. InternalState lets code in the assembly reach
 * the wrapped state directly.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

using Dictionary = System.Collections.Generic.Dictionary<string, object>;
using BelreVo.Interop.MelsaTor;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// This class is the managed representation of the application state.
    /// It uses the interface controller's AppState and ArgsMap objects to store and retrieve values
    /// </summary>
    public class ComponentApplicationState : IApplicationStateEnumerable
    {
        /// <summary>
        /// Set once in a constructor and never replaced, so every forwarding member acts on the
        /// same state.
        /// </summary>
        private readonly ApplicationState _internalState;

        internal ApplicationState InternalState
        {
            get
            {
                return _internalState;
            }
        }

        public ComponentApplicationState()
        {
            _internalState = new ApplicationState(new ArgsMap(new Dictionary()));
        }

        /// <summary>
        /// Entries are copied one by one through Write; a null values argument throws
        /// NullReferenceException when the loop enumerates it.
        /// </summary>
        public ComponentApplicationState(IDictionary<string, object> values)
        {
            _internalState = new ApplicationState(new ArgsMap());
            foreach (var value in values)
            {
                // Nested dictionaries are wrapped recursively, so {"a": {"b": 1}} stores, under
                // "a", a ComponentApplicationState holding "b" = 1. Other values, including null,
                // are written as they are.
                if (value.Value is IDictionary<string, object>)
                    Write(value.Key, new ComponentApplicationState(value.Value as IDictionary<string, object>));
                else
                    Write(value.Key, value.Value);
            }
        }

        #region Enumerable Implementation
        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            return _internalState.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return _internalState.GetEnumerator();
        }
        #endregion

        #region ICollection<KeyValuePair<string,object>> Implementation
        public void Add(KeyValuePair<string, object> item)
        {
            _internalState.Add(item);
        }

        public void Clear()
        {
            _internalState.Clear();
        }

        public bool Contains(KeyValuePair<string, object> item)
        {
            return _internalState.Contains(item);
        }

        public void CopyTo(KeyValuePair<string, object>[] array, int arrayIndex)
        {
            _internalState.CopyTo(array, arrayIndex);
        }

        public bool Remove(KeyValuePair<string, object> item)
        {
            return _internalState.Remove(item);
        }

        public int Count
        {
            get
            {
                return _internalState.Count;
            }
        }

        public bool IsReadOnly
        {
            get
            {
                return _internalState.IsReadOnly;
            }
        }
        #endregion

        #region IDictionary<string,object> Implementation
        public bool ContainsKey(string key)
        {
            return _internalState.ContainsKey(key);
        }

        public void Add(string key, object value)
        {
            _internalState.Add(key, value);
        }

        public bool Remove(string key)
        {
            return _internalState.Remove(key);
        }

        public bool TryGetValue(string key, out object value)
        {
            return _internalState.TryGetValue(key, out value);
        }

        public object this[string key]
        {
            get
            {
                return _internalState[key];
            }
            set
            {
                _internalState[key] = value;
            }
        }

        /// <summary>
        /// Keys is implemented explicitly, so it can be reached only through an
        /// IDictionary&lt;string, object&gt; reference. The cast selects the wrapped state's
        /// interface Keys.
        /// </summary>
        ICollection<string> IDictionary<string, object>.Keys
        {
            get
            {
                return ((IDictionary<string, object>)_internalState).Keys;
            }
        }

        public ICollection<object> Values
        {
            get
            {
                return _internalState.Values;
            }
        }
        #endregion

        /// <summary>
        /// Disposing releases the wrapped state. It is the same object InternalState returns, so
        /// anyone holding that reference sees it disposed too.
        /// </summary>
        public void Dispose()
        {
            _internalState.Dispose();
        }

        public bool Read(string key, out object value)
        {
            return _internalState.Read(key, out value);
        }

        /// <summary>
        /// The type argument is passed through, so the wrapped state decides how a stored value
        /// becomes T and whether the read succeeds.
        /// </summary>
        public bool Read<T>(string key, out T value)
        {
            return _internalState.Read<T>(key, out value);
        }

        public void Write(string key, object value)
        {
            _internalState.Write(key, value);
        }

        public void Close()
        {
            _internalState.Close();
        }
    }

}
