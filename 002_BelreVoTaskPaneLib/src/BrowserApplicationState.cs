using System.Collections.Generic;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Application states are used by the browser to transfer info between calling and
    /// child windows that it launches. This dictionary is designed to emulate that.
    /// </summary>
    internal class BrowserApplicationState : Dictionary<string, object>, IApplicationState
    {
        /// <summary>
        /// Default is one shared, writable instance. A Write through it changes what every later
        /// user of Default reads.
        /// </summary>
        static BrowserApplicationState()
        {
            // Set default mode to disabled javascript api & thin chrome
            Default = new BrowserApplicationState(new Dictionary<string, object> { { "HIDE_STATUS_BAR", true }, { "DISABLE_JAVASCRIPT_API", true } });
        }

        /// <summary>
        /// The entries of args are copied, so later changes to args do not affect this state.
        /// </summary>
        public BrowserApplicationState(Dictionary<string, object> args) : base(args)
        { }

        public static BrowserApplicationState Default { get; private set; }

        public void Dispose()
        { }

        public bool Read(string key, out object value) => TryGetValue(key, out value);

        /// <summary>
        /// Returns false with default(T) when the key is missing or when its value is not a T.
        /// </summary>
        public bool Read<T>(string key, out T value)
        {
            if (TryGetValue(key, out var obj) && obj is T t)
            {
                value = t;
                return true;
            }
            value = default(T);
            return false;
        }

        public void Write(string key, object value) => this[key] = value;

        public void Close()
        { }
    }
}
