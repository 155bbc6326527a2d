/*
 * Wraps a browser control behind a small interface: it loads a settings dictionary, registers
 * async and synchronous JavaScript API functions and events, and raises events with a payload.
 * Every function and event is addressed by a name together with a namespace name.
 */
using System.Collections.Generic;

namespace BelreVo.OiRemote.Windows.Interfaces
{
    public interface IBrowserControlWrapper
    {
        void LoadSettings(IDictionary<string, object> configuration);
        void RegisterAsyncFunction(
            string functionName,
            string namespaceName,
            BelreVo.Platform.Browser.JavascriptRegistration.JSAPIFunction function);
        void RegisterFunction(
            string functionName,
            string namespaceName,
            BelreVo.Platform.Browser.JavascriptRegistration.JSAPIResultFunction function);
        void RegisterEvent(string eventName, string namespaceName);
        void ExecuteEvent(string eventName, string namespaceName, object payload);
    }
}
