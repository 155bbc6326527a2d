/*
 * A managed IArgsMap backed by a Dictionary, so a plain key/value map can be passed across the COM
 * interface and a COM-side map can be copied into managed memory. Every method returns 0 (S_OK)
 * except Read on a missing key, which returns E_INVALIDARG, the code ApplicationState.Read treats
 * as "not found". The four property get and set methods return success without touching their
 * argument.
 */
using System.Runtime.InteropServices;
using System.Linq;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Interop.MelsaTor;

namespace BelreVo.Platform.ApplicationInterface
{
    [ClassInterface(ClassInterfaceType.None)]
    public class ArgsMap : IArgsMap, IEnumerable
    {
        // ReSharper disable once InconsistentNaming
        private const int E_INVALIDARG = unchecked((int)0x80070057);
        Dictionary<string, object> _InternalMap = new Dictionary<string, object>();

        /// <summary>
        /// A one-time shallow copy of every entry; later changes to the source map are not seen
        /// here.
        /// </summary>
        public ArgsMap(IArgsMap map)
        {
            _InternalMap = new Dictionary<string, object>();
            map.EnumArgs(out var keys);
            foreach (string s in keys)
            {
                object value = null;
                map.Read(s,  ref value);
                _InternalMap.Add(s, value);
            }
        }

        /// <summary>
        /// Keeps the given dictionary itself, so the caller and this map share one store.
        /// </summary>
        public ArgsMap(Dictionary<string, object> map)
        {
            _InternalMap = map;
        }

        public ArgsMap() : this(new Dictionary<string, object>())
        {  }

        public int EnumArgs(out string[] keys)
        {
            keys = _InternalMap.Keys.ToArray();   
            return 0;
        }

        public int Write(string key, object value)
        {
            _InternalMap[key] = value;
            return 0;
        }

        public int Read(string key, ref object value)
        {
            // Cleared first so that a miss leaves null in the caller's variable.
            value = null;
            if (_InternalMap.ContainsKey(key))
            {
                value = _InternalMap[key];
                return 0;
            }
            return E_INVALIDARG;
        }

        /// <summary>
        /// Unlike Read, the getter throws KeyNotFoundException for a missing key, which
        /// CApplicationNative relies on when reading required entries.
        /// </summary>
        public object this[string key]
        {
            get { return _InternalMap[key]; }
            set { _InternalMap[key] = value; }
        }

        public int GetNavigationMatchProperties(ref object val)
        {
            return 0;
        }

        public int GetMutableProperties(ref object val)
        {
            return 0;
        }

        public int SetMutableProperties(object val)
        {
            return 0;
        }

        public int SetNavigationMatchProperties(object val)
        {
            return 0;
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>
        /// Yields boxed KeyValuePair&lt;string, object&gt; items in dictionary order.
        /// </summary>
        public IEnumerator GetEnumerator()
        {
            return _InternalMap.GetEnumerator();
        }
    }
}
