/*
 * Wraps a COM key/value map (IArgsMap) as a string-to-object dictionary, turning each HRESULT into
 * a false return or an exception. Every dictionary member goes through Read, Write or EnumArgs on
 * the wrapped map, so nothing is cached on the managed side and each Keys, Count or enumeration
 * call asks the map again. A nested map that is read back comes out wrapped in a new
 * ApplicationState. A nested state that is written goes in as its underlying map. Mutable and
 * navigation-match properties are exposed as descriptor nodes and turned back into nested
 * component states when assigned. After Dispose or Close the wrapped map is null, so any member
 * that touches it throws.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using BelreVo.Interop.MelsaTor;

namespace BelreVo.Platform.ApplicationInterface
{
    internal class ApplicationState : ITopLevelApplicationState, IApplicationStateEnumerable, IDictionary<string, object>, IApplicationState, IDisposable
    {
        /// <summary>
        /// HRESULT the map returns for a key it does not hold; Read treats it as "not found" and
        /// returns false instead of throwing.
        /// </summary>
        private const int E_INVALIDARG = unchecked((int)0x80070057);

        private IArgsMap _InternalMap;

        internal ApplicationState(IArgsMap map)
        {
            _InternalMap = map;
        }

        /// <summary>
        /// The pointer must be an IUnknown; GetObjectForIUnknown yields a managed wrapper, and the
        /// cast throws InvalidCastException if that object does not implement IArgsMap.
        /// </summary>
        internal ApplicationState(IntPtr map)
        {
            object args = Marshal.GetObjectForIUnknown(map); 
            _InternalMap = (IArgsMap)args;
        }

        /// <summary>
        /// A fresh key array from the map on every access; a failing HRESULT is rethrown as the
        /// matching .NET exception, so Count and CopyTo each cost one EnumArgs call.
        /// </summary>
        private string[] Keys
        {
            get
            {
                int hr = _InternalMap.EnumArgs(out var keys);
                if (HrFailed(hr))
                {
                    Marshal.ThrowExceptionForHR(hr);
                }
                return keys;
            }
        }

        ICollection<string> IDictionary<string, object>.Keys => Keys;

        /// <summary>
        /// Builds a snapshot array by enumerating this state, so each value costs a separate Read
        /// on the map.
        /// </summary>
        public ICollection<object> Values => this.Select(kv => kv.Value).ToArray();

        public int Count => Keys.Length;

        public bool IsReadOnly => false;

        /// <summary>
        /// The getter returns null both for a missing key and for a value that does not read back
        /// as object, so callers that need to tell these apart should use TryGetValue.
        /// </summary>
        public object this[string key]
        {
            get
            {
                if (key == null)
                {
                    throw new ArgumentNullException(nameof(key));
                }

                if (Read(key, out var value))
                {
                    return value;
                }

                return null;
            }

            // The setter writes or overwrites through Write, including the nested-state handling
            // there; there is no duplicate-key check.
            set
            {
                if (key == null)
                {
                    throw new ArgumentNullException(nameof(key));
                }

                Write(key, value);
            }
        }

        /// <summary>
        /// Only drops the reference to the map, the same as Close.
        /// </summary>
        public void Dispose()
        {
            _InternalMap = null;
        }

        public bool Read(string key, out object value)
        {
            return Read<object>(key, out value);
        }

        /// <summary>
        /// Pre-seeds a placeholder of type T, lets the map fill it by ref, then keeps the result
        /// only if it fits T. Example: T is int and the map holds a string, so the string is not an
        /// int and the result is false with value 0. Because the check is IsAssignableFrom, T equal
        /// to object also takes the nested-map branch, so Read&lt;object&gt; and the indexer return
        /// an ApplicationState wrapper rather than the raw IArgsMap.
        /// </summary>
        public bool Read<T>(string key, out T value)
        {
            value = default(T);
            // Boxed default of T, passed by ref so the map sees the requested type and writes the
            // stored value back into it.
            object valPlaceholder = default(T);
            if (typeof(T) == typeof(string))
            {
                //  in the case T=string, the plugin requires empty string to avoid 
                //  automatic type conversion to empty array of objects.
                valPlaceholder = "";
            }
            int hr = _InternalMap.Read(key, ref valPlaceholder);
            // Checked before HrFailed because this code also has the failure bit set and would
            // otherwise throw.
            if (hr == E_INVALIDARG)
            {
                // the key passed is not valid in this state instance
                return false;
            }
            if (HrFailed(hr))
            {
                Marshal.ThrowExceptionForHR(hr);
            }
            if (valPlaceholder is IArgsMap && typeof(T).IsAssignableFrom(typeof(IApplicationStateEnumerable)))
            {
                // in the special case where we are trying to convert to an application state
                value = (T)(object)new ApplicationState((IArgsMap)valPlaceholder);
                return true;
            }
            // A stored null never matches here, so a key holding null reads as absent and
            // ContainsKey is false for it even though Keys and Count still list it.
            if (valPlaceholder is T)
            {
                value = (T)valPlaceholder;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Stores a value under the key, overwriting any existing one. An ApplicationState is
        /// stored as its wrapped map, a ComponentApplicationState as its inner state's map, and
        /// anything else is passed as is.
        /// </summary>
        public void Write(string key, object value)
        {
            if (value is ApplicationState appState)
            {
                IArgsMap valMap = appState._InternalMap;
                int hr = _InternalMap.Write(key, valMap);
                if (HrFailed(hr)) 
                {
                    Marshal.ThrowExceptionForHR(hr);
                }
            }
            else if (value is ComponentApplicationState appCompState)
            {
                IArgsMap valMap = appCompState.InternalState._InternalMap; // get the internal value of subsection
                int hr = _InternalMap.Write(key, valMap); // write the internal value to the application state
                if (HrFailed(hr))
                {
                    Marshal.ThrowExceptionForHR(hr);
                }
                // Reads the stored entry back and points the component's inner state at it, so
                // later edits through that component reach the map now held under this key rather
                // than the one it held before.
                object placeholder = null;
                _InternalMap.Read(key, ref placeholder);
                if (HrFailed(hr))
                {
                    Marshal.ThrowExceptionForHR(hr);
                }
                appCompState.InternalState._InternalMap = (IArgsMap)placeholder;
            }
            else
            {
                int hr = _InternalMap.Write(key, value);
                if (HrFailed(hr))
                {
                    Marshal.ThrowExceptionForHR(hr);
                }
            }
        }

        /// <summary>
        /// The map has no delete, so removal writes null under the key. With ArgsMap the key then
        /// stays in Keys with a null value.
        /// </summary>
        public bool Remove(string key)
        {
            if (ContainsKey(key))
            {
                Write(key, null);
                return true;
            }
            return false;
        }

        public void Close()
        {
            _InternalMap = null;
        }

        /// <summary>
        /// Overwrites an existing key instead of throwing, unlike Dictionary.Add.
        /// </summary>
        public void Add(string key, object value)
        {
            Write(key, value);
        }

        public bool ContainsKey(string key)
        {
            return Read(key, out _);
        }

        public bool TryGetValue(string key, out object value)
        {
            return Read(key, out value);
        }

        public void Add(KeyValuePair<string, object> item)
        {
            Write(item.Key, item.Value);
        }

        public void Clear()
        {
            // Keys are copied before the loop, and each Remove writes null rather than deleting.
            foreach (var s in Keys.ToArray())
            {
                this.Remove(s);
            }
        }

        /// <summary>
        /// Compares with object.Equals against the value as read, so a nested map compares by the
        /// wrapper that Read creates.
        /// </summary>
        public bool Contains(KeyValuePair<string, object> item)
        {
            if (!Read(item.Key, out var value))
            {
                return false;
            }
            return object.Equals(value, item.Value);
        }

        /// <summary>
        /// Example: 3 keys, an array of length 5 and arrayIndex 2 gives 3 &gt; 3, false, so slots 2
        /// to 4 are filled. With arrayIndex 3 it is 3 &gt; 2 and the method throws.
        /// </summary>
        public void CopyTo(KeyValuePair<string, object>[] array, int arrayIndex)
        {
            if (array == null)
            {
                throw new ArgumentNullException(nameof(array));
            }
            if (arrayIndex < 0)
            {
                throw new ArgumentOutOfRangeException(nameof(arrayIndex));
            }
            var keys = Keys;
            if (keys.Length > array.Length - arrayIndex)
            {
                throw new ArgumentException("Array contains insufficient space");
            }

            for (int i = 0; i < keys.Length; i++)
            {
                array[i + arrayIndex] = new KeyValuePair<string, object>(keys[i], this[keys[i]]);
            }
        }

        /// <summary>
        /// Removes only when the key's current value equals the given value.
        /// </summary>
        public bool Remove(KeyValuePair<string, object> item)
        {
            return this.Contains(item) && this.Remove(item.Key);
        }

        /// <summary>
        /// The iterator is deferred, so the key snapshot is taken on the first MoveNext. Each value
        /// is then read through the indexer as it is yielded.
        /// </summary>
        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            int hr = _InternalMap.EnumArgs(out var keys);
            if (HrFailed(hr))
            {
                Marshal.ThrowExceptionForHR(hr);
            }
            foreach (var s in keys)
            {
                yield return new KeyValuePair<string, object>(s, this[s]);
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>
        /// Tests the HRESULT severity bit (bit 31). E_INVALIDARG has it set; S_OK (0) and S_FALSE
        /// (1) do not, so both count as success.
        /// </summary>
        private static bool HrFailed(int hr)
        {
            return (hr & (1 << 31)) != 0;
        }

        public ApplicationStateDescriptorNode MutableProperties
        {
            // If the host returns no mutable-property map, the component keeps its own freshly
            // created inner state.
            get {
                var argsMap = MutableArgsMap;
                var appState = new ComponentApplicationState();
                if (argsMap != null) appState.InternalState._InternalMap = argsMap;
                return new ApplicationStateDescriptorNode(appState);
            } 
            // Converts the node tree into nested component states and hands the top-level inner
            // map to the COM map.
            set {
                var appState = ConvertNodeToState(value);
                int hr = _InternalMap.SetMutableProperties(appState.InternalState._InternalMap);
                if (HrFailed(hr))
                {
                    Marshal.ThrowExceptionForHR(hr);
                }
            } 
        }

        public ApplicationStateDescriptorNode NavigationMatchProperties
        {
            get {
                var argsMap = NavigationMatchArgsMap;
                // Assigns the fetched map directly, including null, through a nested object
                // initializer on InternalState.
                return new ApplicationStateDescriptorNode(new ComponentApplicationState { InternalState = { _InternalMap = argsMap } });
            }
            set {
                var appState = ConvertNodeToState(value);
                int hr = _InternalMap.SetNavigationMatchProperties(appState.InternalState._InternalMap);
                if (HrFailed(hr))
                {
                    Marshal.ThrowExceptionForHR(hr);
                }
            } 
        }

        
        /// <summary>
        /// The map fills an object by ref; the cast throws InvalidCastException if it is neither
        /// null nor an IArgsMap.
        /// </summary>
        private IArgsMap MutableArgsMap
        {
            get {
                object mutableProps = null;
                int hr = _InternalMap.GetMutableProperties(ref mutableProps);
                if (HrFailed(hr))
                {
                    Marshal.ThrowExceptionForHR(hr);
                }
                return (IArgsMap)mutableProps;
            } 
        }

        private IArgsMap NavigationMatchArgsMap
        {
            get {
                object mutableProps = null;
                int hr = _InternalMap.GetNavigationMatchProperties(ref mutableProps);
                if (HrFailed(hr))
                {
                    Marshal.ThrowExceptionForHR(hr);
                }
                return (IArgsMap)mutableProps;
            } 
        }

        /// <summary>
        /// Recursively rebuilds only the key structure of a node tree. A node with children becomes
        /// a component state keyed by child name, whose values are the converted children; a leaf
        /// becomes an empty state. Example: {A:{B:{}}} becomes state{A: state{B: empty state}}.
        /// </summary>
        private ComponentApplicationState ConvertNodeToState(ApplicationStateDescriptorNode node)
        {
            if (node.Values.Any())
            {
                return new ComponentApplicationState(node.ToDictionary(kv => kv.Key, kv => (object)ConvertNodeToState(kv.Value)));
            }

            return new ComponentApplicationState();
        }
    }
}
