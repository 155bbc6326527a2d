namespace BelreVo.Interop.Browser
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;

    /// <summary>
    /// A script object passed between the browser and the host: named values, where a value may
    /// itself be an IJavaScriptObject or an array.
    /// </summary>
    [ComImport, Guid("970D8D0F-839E-44B8-A97C-DE4A97819C6C"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IJavaScriptObject
    {
        /// <summary>
        /// The names of the object's values, in the order they were first set.
        /// </summary>
        [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR)]
        Array GetKeys();

        /// <summary>
        /// The value stored under key, or null when there is none.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetValue([In, MarshalAs(UnmanagedType.BStr)] string key);

        void SetValue([In, MarshalAs(UnmanagedType.BStr)] string key, [In, MarshalAs(UnmanagedType.Struct)] ref object value);
    }

    /// <summary>
    /// Coclass interface of JavaScriptObjectClass.
    /// </summary>
    [ComImport, Guid("970D8D0F-839E-44B8-A97C-DE4A97819C6C"), CoClass(typeof(JavaScriptObjectClass))]
    public interface JavaScriptObject : IJavaScriptObject
    {
    }

    /// <summary>
    /// The script object the host builds to hand values to the browser.
    /// </summary>
    [Guid("9E4C468B-A88A-484F-AE24-2667922373CE"), ClassInterface(ClassInterfaceType.None), ComVisible(true)]
    public class JavaScriptObjectClass : JavaScriptObject
    {
        private readonly Dictionary<string, object> values = new Dictionary<string, object>();
        private readonly List<string> keys = new List<string>();

        public virtual Array GetKeys()
        {
            return keys.ToArray();
        }

        public virtual object GetValue(string key)
        {
            object value;
            return key != null && values.TryGetValue(key, out value) ? value : null;
        }

        public virtual void SetValue(string key, object value)
        {
            if (!values.ContainsKey(key))
            {
                keys.Add(key);
            }
            values[key] = value;
        }

        void IJavaScriptObject.SetValue(string key, ref object value)
        {
            SetValue(key, value);
        }
    }
}
